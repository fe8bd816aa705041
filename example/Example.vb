''' <summary>
''' Does the script host's part: creates QuickSilver in the current folder, then reads standard
''' input, one tick a line, and prints what the game would show from each tick.
''' </summary>
Module Example
    ''' <summary>
    ''' Counts of native calls, forces and task clearings already printed, plus the model object
    ''' last printed, so each Show call prints only what changed since the previous one.
    ''' </summary>
    Private shown As Integer
    Private shownModel As Model
    Private shownForces As Integer
    Private shownClears As Integer

    Sub Main()
        Dim script As New QuickSilver()
        Dim ped As Ped = script.Player.Character
        ' Prints what the constructor did before any input is read, such as its model requests.
        Show(script)
        Dim held As New HashSet(Of Keys)
        Dim health As Integer
        Dim direction As Vector3
        Dim line As String = Console.ReadLine()
        ' Each input line is one tick, and the loop ends when ReadLine returns Nothing at the end
        ' of input.
        Do While line IsNot Nothing
            Dim keys As New HashSet(Of Keys)
            Game.GameKeysHeld.Clear()
            ' The flags and game keys hold only for the line that names them, but Health and
            ' Direction are never reset here, so they keep their last given value on later lines.
            ped.isInAir = False
            ped.isRagdoll = False
            ped.isDead = False
            For Each word As String In line.Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                ' This is the text after the first '=', split on commas; "Direction=0.6,0.8,0"
                ' gives three parts, and a word without '=' gives the whole word, which is then
                ' unused.
                Dim xyz As String() = word.Substring(word.IndexOf("="c) + 1).Split(","c)
                If word = "InAir" Then
                    ped.isInAir = True
                ElseIf word = "Ragdoll" Then
                    ped.isRagdoll = True
                ElseIf word = "Dead" Then
                    ped.isDead = True
                ElseIf word.StartsWith("Health=") AndAlso Integer.TryParse(xyz(0), health) Then
                    ped.Health = health
                ElseIf word.StartsWith("Direction=") AndAlso xyz.Length = 3 AndAlso
                        Single.TryParse(xyz(0), NumberStyles.Float, CultureInfo.InvariantCulture, direction.X) AndAlso
                        Single.TryParse(xyz(1), NumberStyles.Float, CultureInfo.InvariantCulture, direction.Y) AndAlso
                        Single.TryParse(xyz(2), NumberStyles.Float, CultureInfo.InvariantCulture, direction.Z) Then
                    ped.Direction = direction
                ElseIf [Enum].IsDefined(GetType(GameKey), word) Then
                    Game.GameKeysHeld.Add([Enum].Parse(GetType(GameKey), word))
                ElseIf [Enum].IsDefined(GetType(Keys), word) Then
                    keys.Add([Enum].Parse(GetType(Keys), word))
                Else
                    Console.Error.WriteLine("unknown word: " & word)
                End If
            Next
            ' The held set is replaced rather than added to, so isKeyPressed sees only the keys
            ' named on this line.
            Game.KeysHeld.Clear()
            Game.KeysHeld.UnionWith(keys)
            ' Only changes raise events, so a key named on three lines in a row gives one KeyDown,
            ' and one KeyUp on the first line without it.
            For Each key As Keys In held.Except(keys)
                script.RaiseKeyUp(key)
            Next
            For Each key As Keys In keys.Except(held)
                script.RaiseKeyDown(key)
            Next
            held = keys
            ' The tick comes after the key events, so a toggle on this line already affects this
            ' tick.
            script.RaiseTick()
            Show(script)
            Console.WriteLine("time scale: " & Game.TimeScale & ", health: " & ped.Health)
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>Prints what the script did since the last call.</summary>
    Private Sub Show(ByVal script As QuickSilver)
        Dim ped As Ped = script.Player.Character
        ' Item2 holds the argument values in call order; for a printed message, index 1 is the
        ' text and index 2 the duration in ms.
        For Each c In [Function].Calls.Skip(shown)
            If c.Item1 = "PRINT_STRING_WITH_LITERAL_STRING_NOW" Then
                Console.WriteLine("message: " & c.Item2(1) & " (" & c.Item2(2) & " ms)")
            ElseIf c.Item1 = "SET_CHAR_ALL_ANIMS_SPEED" Then
                Console.WriteLine("anims speed: " & c.Item2(1))
            Else
                Console.WriteLine(c.Item1 & " " & String.Join(" ", c.Item2))
            End If
        Next
        shown = [Function].Calls.Count
        ' Models are compared by reference, so the name is printed only when a different Model
        ' object is set.
        If script.Player.Model IsNot shownModel Then Console.WriteLine("model: " & script.Player.Model.Name)
        shownModel = script.Player.Model
        For Each force As Vector3 In ped.Forces.Skip(shownForces)
            Console.WriteLine("force: " & force.X & ", " & force.Y & ", " & force.Z)
        Next
        shownForces = ped.Forces.Count
        ' The loop runs once for each clearing since the last call; the range is empty when
        ' Cleared has not grown.
        For i As Integer = shownClears + 1 To ped.Task.Cleared
            Console.WriteLine("tasks cleared")
        Next
        shownClears = ped.Task.Cleared
    End Sub
End Module

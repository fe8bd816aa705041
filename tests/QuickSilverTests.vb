<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Each test creates QuickSilver in a fresh folder and drives it as the host does.</summary>
Public Class QuickSilverTests

    ''' <summary>Creates the script in a new folder, with the given ini text there first.</summary>
    Private Shared Function Start(Optional ByVal ini As String = Nothing) As QuickSilver
        ' Each test gets a new temporary folder as its current folder, and QuickSilver.ini is read
        ' and written there. Game and Function state is shared and static, so it is reset here and
        ' parallel runs are disabled.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' The file has to exist before construction, because the constructor reads the settings.
        If ini IsNot Nothing Then File.WriteAllText("QuickSilver.ini", ini)
        Game.KeysHeld.Clear()
        Game.GameKeysHeld.Clear()
        Game.TimeScale = 1
        ' Calls are cleared before construction, so the calls a test sees start with those the
        ' constructor makes.
        [Function].Calls.Clear()
        Return New QuickSilver()
    End Function

    ''' <summary>Starts the script and turns the mode on with its toggle key.</summary>
    Private Shared Function StartOn() As QuickSilver
        Dim script As QuickSilver = Start()
        ' M is the default toggle key; calls are then cleared so the toggle's own message is not
        ' counted in later checks.
        script.RaiseKeyDown(Keys.M)
        [Function].Calls.Clear()
        Return script
    End Function

    ''' <summary>
    ''' Returns the argument arrays of every call with this name, in call order.
    ''' </summary>
    Private Shared Function CallsOf(ByVal name As String) As List(Of Object())
        Return [Function].Calls.Where(Function(c) c.Item1 = name).Select(Function(c) c.Item2).ToList()
    End Function

    <Fact>
    Public Sub LoadFillsEmptyEntriesAndKeepsUserValues()
        Dim script As QuickSilver = Start()
        Assert.Equal(10, script.Interval)
        ' The constructor makes exactly two REQUEST_MODEL calls, with these values in this order.
        Assert.Equal({New Object() {&HDDCCAFF8}, New Object() {1862763509}}, CallsOf("REQUEST_MODEL"))
        Dim saved As New SettingsFile(Path.GetFullPath("QuickSilver.ini"))
        Assert.Equal("M", saved.GetValueString("QuickSilver", "Main"))
        ' When the ini is missing, the constructor writes the defaults: Speed 8, then keys R, E
        ' and Q.
        Assert.Equal({"8", "R", "E", "Q"}, {"Speed", "bTimeScale", "bTimeScaleIncrease", "bTimeScaleDecrease"}.Select(Function(n) saved.GetValueString(n, "General")))

        ' A user's toggle key K is kept, while the empty Speed value is refilled with 8; after
        ' that M no longer toggles and K does.
        script = Start("[Main]" & vbLf & "QuickSilver=K" & vbLf & "[General]" & vbLf & "Speed=" & vbLf)
        saved = New SettingsFile(Path.GetFullPath("QuickSilver.ini"))
        Assert.Equal("K", saved.GetValueString("QuickSilver", "Main"))
        Assert.Equal("8", saved.GetValueString("Speed", "General"))
        script.RaiseKeyDown(Keys.M)
        Assert.Null(script.Player.Model)
        script.RaiseKeyDown(Keys.K)
        Assert.Equal("m_y_cowboy_01", script.Player.Model.Name)
    End Sub

    <Fact>
    Public Sub ToggleSwapsModelAndShowsMessage()
        Dim script As QuickSilver = Start()
        Dim ped As Ped = script.Player.Character
        [Function].Calls.Clear()
        ' N is not the toggle key, so the mode stays off and a tick then leaves health, model and
        ' native calls untouched.
        script.RaiseKeyDown(Keys.N)
        ped.Health = 50
        script.RaiseTick()
        Assert.Null(script.Player.Model)
        Assert.Equal(50, ped.Health)
        Assert.Empty([Function].Calls)

        ' Turning the mode on swaps the model without clearing tasks. Turning it off restores the
        ' Player model, clears tasks once and shows a different message.
        script.RaiseKeyDown(Keys.M)
        Assert.Equal("m_y_cowboy_01", script.Player.Model.Name)
        Assert.Equal(0, ped.Task.Cleared)
        Assert.Equal({New Object() {"STRING", "Quicksilver!!!", 2000, 1}}, CallsOf("PRINT_STRING_WITH_LITERAL_STRING_NOW"))

        [Function].Calls.Clear()
        script.RaiseKeyDown(Keys.M)
        Assert.Equal("Player", script.Player.Model.Name)
        Assert.Equal(1, ped.Task.Cleared)
        Assert.Equal({New Object() {"STRING", "Niko!!!", 2000, 1}}, CallsOf("PRINT_STRING_WITH_LITERAL_STRING_NOW"))
    End Sub

    <Fact>
    Public Sub TickLocksHealthUntilThePedDies()
        Dim script As QuickSilver = StartOn()
        Dim ped As Ped = script.Player.Character
        ' While the mode is on, a tick raises both MaxHealth and Health to 100.
        ped.Health = 30
        Game.KeysHeld.Add(Keys.R)
        script.RaiseTick()
        Assert.Equal(100, ped.MaxHealth)
        Assert.Equal(100, ped.Health)

        ' Once the ped is dead, health is no longer restored, and the time scale stays 1 although
        ' R is still held.
        ped.isDead = True
        script.RaiseTick()
        ped.Health = 30
        script.RaiseTick()
        Assert.Equal(30, ped.Health)
        Assert.Equal(1.0F, Game.TimeScale)
    End Sub

    <Fact>
    Public Sub BurstPushesAlongTheDirection()
        Dim script As QuickSilver = StartOn()
        Dim ped As Ped = script.Player.Character
        ped.Direction = New Vector3 With {.X = 0.6F, .Y = 0.8F, .Z = 0}
        ' Direction (0.6, 0.8, 0) times the Speed of 8 gives a push of (4.8, 6.4, 0).
        Dim expected As New Vector3 With {.X = 0.6F * 8, .Y = 0.8F * 8, .Z = 0}
        script.RaiseTick()
        ' Aim alone gives no force; adding a move key gives one force, sets PreventRagdoll and
        ' sets the anims speed to 10.
        Game.GameKeysHeld.Add(GameKey.Aim)
        script.RaiseTick()
        Assert.Empty(ped.Forces)

        Game.GameKeysHeld.Add(GameKey.MoveLeft)
        [Function].Calls.Clear()
        script.RaiseTick()
        Assert.Equal({expected}, ped.Forces)
        Assert.True(ped.PreventRagdoll)
        Assert.Equal(New Object() {ped, 10.0}, CallsOf("SET_CHAR_ALL_ANIMS_SPEED").First())

        ' While the ped is in the air, tasks are cleared once; over these two ticks the list grows
        ' to four equal forces.
        ped.isInAir = True
        script.RaiseTick()
        Assert.Equal(1, ped.Task.Cleared)
        Game.GameKeysHeld.Add(GameKey.Jump)
        script.RaiseTick()
        Assert.Equal({expected, expected, expected, expected}, ped.Forces)
        Assert.Equal(1, ped.Task.Cleared)

        ' A ragdolled ped receives no further force.
        ped.isRagdoll = True
        script.RaiseTick()
        Assert.Equal(4, ped.Forces.Count)
    End Sub

    <Fact>
    Public Sub SlowMotionAppliesTheRateAndStepsItOnTheNextTick()
        Dim script As QuickSilver = StartOn()
        Dim ped As Ped = script.Player.Character
        Game.KeysHeld.Add(Keys.R)
        Game.KeysHeld.Add(Keys.E)
        ' Holding R with E gives a time scale of 0.2, an anims speed of 5 and a message. Each
        ' later tick adds 0.1, so 70 more ticks would pass 6, where the scale stops.
        script.RaiseTick()
        Assert.Equal(0.2F, Game.TimeScale)
        Assert.Equal({New Object() {ped, 5.0}}, CallsOf("SET_CHAR_ALL_ANIMS_SPEED"))
        Assert.Equal({New Object() {"STRING", "TimeScale: 0.2", 2000, 1}}, CallsOf("PRINT_STRING_WITH_LITERAL_STRING_NOW"))
        script.RaiseTick()
        ' The 5 is a precision in decimal places, because repeated Single additions do not land
        ' exactly on 0.3.
        Assert.Equal(0.3F, Game.TimeScale, 5)
        For i As Integer = 1 To 70
            script.RaiseTick()
        Next
        Assert.Equal(6.0F, Game.TimeScale)

        Game.KeysHeld.Remove(Keys.E)
        Game.KeysHeld.Add(Keys.Q)
        ' Holding Q instead lowers the scale, and 70 ticks bring it down to 0, where it stops.
        For i As Integer = 1 To 70
            script.RaiseTick()
        Next
        Assert.Equal(0.0F, Game.TimeScale)

        Game.KeysHeld.Clear()
        [Function].Calls.Clear()
        ' With no keys held, the scale returns to 1 and the anims speed to 1.
        script.RaiseTick()
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.Equal({New Object() {ped, 1.0}}, CallsOf("SET_CHAR_ALL_ANIMS_SPEED"))

        Game.KeysHeld.Add(Keys.R)
        script.RaiseTick()
        ' Turning the mode off right after a tick with R held leaves the time scale at 1.
        script.RaiseKeyDown(Keys.M)
        Assert.Equal(1.0F, Game.TimeScale)
    End Sub

End Class

' Stand-in for the game's script host: the base class of a script, its events and its ini file.
' A host raises the events through RaiseKeyDown, RaiseKeyUp and RaiseTick.
Namespace GTA

    Public Class Script
        Public Interval As Integer
        Public ReadOnly Player As New Player
        Public ReadOnly Settings As SettingsFile

        Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event Tick As EventHandler
        ''' <summary>
        ''' The stub never raises ConsoleCommand or PerFrameDrawing, although the game raises them
        ''' for real scripts.
        ''' </summary>
        Public Event ConsoleCommand(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)

        Public Sub New()
            Settings = New SettingsFile(Path.GetFullPath(Me.GetType().Name & ".ini"))
        End Sub

        Public Sub Wait(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        ''' <summary>
        ''' These Raise methods have no counterpart in the game's script class, whose events come
        ''' from the game itself; a host here must call them to drive a script.
        ''' </summary>
        Public Sub RaiseKeyDown(ByVal key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub

        Public Sub RaiseKeyUp(ByVal key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>The script's ini file: [category] sections of name=value lines.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String
        Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal file As String)
            Me.file = file
            If Not IO.File.Exists(file) Then Return
            Dim category As String = ""
            For Each line As String In IO.File.ReadAllLines(file)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") Then
                    Dim i As Integer = line.IndexOf("="c)
                    SetValue(line.Substring(0, i).Trim(), category, line.Substring(i + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, Optional ByVal defaultValue As String = "") As String
            Dim values As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            If sections.TryGetValue(category, values) AndAlso values.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueKey(ByVal name As String, ByVal category As String, ByVal defaultValue As Keys) As Keys
            Dim key As Keys
            If [Enum].TryParse(GetValueString(name, category), key) Then Return key
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As Object)
            If Not sections.ContainsKey(category) Then
                sections(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            End If
            sections(category)(name) = value.ToString()
        End Sub

        Public Sub Save()
            Dim text As New Text.StringBuilder
            For Each section In sections
                text.AppendLine("[" & section.Key & "]")
                For Each entry In section.Value
                    text.AppendLine(entry.Key & "=" & entry.Value)
                Next
                text.AppendLine()
            Next
            IO.File.WriteAllText(file, text.ToString())
        End Sub
    End Class

End Namespace

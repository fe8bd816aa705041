' Turns on a toggleable speed mode for the player character in a script that ticks every 10 ms.
' The constructor writes any missing key bindings to the script settings, saves them and loads
' them into fields. keyDown flips the shared QuickSilverOn flag and swaps the player model.
' general_tick reads that flag each tick to hold health at 100, push the player forward while
' aiming and moving, and apply slow motion while a key is held. The INI helpers wrap the Kernel32
' profile-string calls against the path in iniFile.
Imports System.Text
Imports System.IO
Imports GTA
Imports GTA.Native

Public Class QuickSilver
    Inherits Script

    ''' <summary>
    ''' Shared between keyDown, which toggles it, and general_tick, which reads it and clears it
    ''' when the player dies.
    ''' </summary>
    Private QuickSilverOn As Boolean = False
    Private iniFile As String

    Private QuickSilverKey As Integer
    Private Speed As Integer
    Private bTimeScale As Integer
    Private bTimeScaleIncrease As Integer
    Private bTimeScaleDecrease As Integer

    ''' <summary>
    ''' Slow-motion rate copied to Game.TimeScale while the bTimeScale key is held; general_tick
    ''' keeps it between 0 and 6, and toggling the mode does not reset it.
    ''' </summary>
    Private TimeScale As Double = 0.2

    Private AnimSetJump As AnimationSet
    ''' <summary>
    ''' Reused force vector: X and Y are the facing direction scaled by Speed, and Z is the facing Z
    ''' unscaled.
    ''' </summary>
    Private RunDir As Vector3

    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, _
            ByVal lpKeyName As String, _
            ByVal lpDefault As String, _
            ByVal lpReturnedString As StringBuilder, _
            ByVal nSize As Integer, _
            ByVal lpFileName As String) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, _
            ByVal lpKeyName As String, _
            ByVal lpString As String, _
            ByVal lpFileName As String) As Integer

    Public Sub New()
        ' Tick fires about every 10 ms, so per-tick steps such as the 0.1 rate change add up
        ' quickly while a key is held.
        Interval = 10

        Native.Function.Call("REQUEST_MODEL", New Parameter() {&HDDCCAFF8})
        Native.Function.Call("REQUEST_MODEL", New Parameter() {1862763509})

        ' Each default is written only when its key is missing or empty, so values a user has
        ' edited are kept; Save then persists the filled-in settings.
        If Settings.GetValueString("QuickSilver", "Main") = "" Then
            Settings.SetValue("QuickSilver", "Main", System.Windows.Forms.Keys.M)
        End If

        If Settings.GetValueString("Speed", "General", "") = "" Then
            Settings.SetValue("Speed", "General", 8)
        End If

        If Settings.GetValueString("bTimeScale", "General", "") = "" Then
            Settings.SetValue("bTimeScale", "General", System.Windows.Forms.Keys.R)
        End If

        If Settings.GetValueString("bTimeScaleIncrease", "General", "") = "" Then
            Settings.SetValue("bTimeScaleIncrease", "General", System.Windows.Forms.Keys.E)
        End If

        If Settings.GetValueString("bTimeScaleDecrease", "General", "") = "" Then
            Settings.SetValue("bTimeScaleDecrease", "General", System.Windows.Forms.Keys.Q)
        End If

        Settings.Save()

        QuickSilverKey = Settings.GetValueKey("QuickSilver", "Main", System.Windows.Forms.Keys.M)
        Speed = Settings.GetValueKey("Speed", "General", 8)
        bTimeScale = Settings.GetValueKey("bTimeScale", "General", System.Windows.Forms.Keys.R)
        bTimeScaleIncrease = Settings.GetValueKey("bTimeScaleIncrease", "General", System.Windows.Forms.Keys.E)
        bTimeScaleDecrease = Settings.GetValueKey("bTimeScaleDecrease", "General", System.Windows.Forms.Keys.Q)

        TimeScale = 0.2
    End Sub

    Public Sub keyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = QuickSilverKey Then
            QuickSilverOn = Not QuickSilverOn
            ' Turning on returns early, so the restore steps below run only when turning off.
            If QuickSilverOn Then
                Player.Model = New Model("m_y_cowboy_01")
                msg("Quicksilver!!!", 2000)
                Return
            End If
            Player.Model = New Model("Player")
            ' Turning off resets the game rate to 1 in case slow motion was active, and clears any
            ' task left over from the forced movement.
            Game.TimeScale = 1
            Player.Character.Task.ClearAllImmediately()
            msg("Niko!!!", 2000)
        End If
    End Sub

    Public Sub keyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyUp
    End Sub

    Private Sub general_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If QuickSilverOn Then

            Player.Character.MaxHealth = 100 'VERY IMPORTANT: DO NOT REMOVE!
            Player.Character.Health = 100
            If Player.Character.Health < 100 Then
                Player.Character.Health += 1
            End If

            ' Clearing the flag here makes the time-scale block below take its restoring branch in
            ' this same tick.
            If Player.Character.isDead = True Then
                QuickSilverOn = False
            End If

            If Game.isGameKeyPressed(GameKey.Aim) = True AndAlso Player.Character.isRagdoll = False Then
                If Game.isGameKeyPressed(GameKey.MoveForward) = True OrElse Game.isGameKeyPressed(GameKey.MoveLeft) = True OrElse Game.isGameKeyPressed(GameKey.MoveRight) = True Then
                    Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", New Parameter() {Player.Character, 10.0})

                    ' With Speed 8 and a facing direction of (0.6, 0.8, 0), the force is (4.8,
                    ' 6.4, 0), so only horizontal motion grows with Speed.
                    RunDir.X = Player.Character.Direction.X * Speed
                    RunDir.Y = Player.Character.Direction.Y * Speed
                    RunDir.Z = Player.Character.Direction.Z
                    Player.Character.ApplyForce(RunDir)
                    Player.Character.PreventRagdoll = True

                    ' In the air with Jump held, a second identical push is applied in the same
                    ' tick, doubling the forward force; releasing Jump in mid-air clears all tasks
                    ' at once.
                    If Game.isGameKeyPressed(GameKey.Jump) = True AndAlso Player.Character.isInAir = True Then
                        RunDir.X = Player.Character.Direction.X * Speed
                        RunDir.Y = Player.Character.Direction.Y * Speed
                        RunDir.Z = Player.Character.Direction.Z
                        Player.Character.ApplyForce(RunDir)
                        Player.Character.PreventRagdoll = True

                    ElseIf Game.isGameKeyPressed(GameKey.Jump) = False AndAlso Player.Character.isInAir = True Then
                        Player.Character.Task.ClearAllImmediately()
                    End If
                End If
            Else
                ' Without aim, or while ragdolled, Speed is lowered and clamped so it never goes
                ' below zero.
                Speed -= 0.5
                If Speed < 0 Then
                    Speed = 0
                End If
            End If

            ' Slow motion lasts only while this key is held. Releasing it, or the mode turning off on
            ' death, restores the rate and animation speed to 1.
            If QuickSilverOn AndAlso Game.isKeyPressed(bTimeScale) Then
                ' The rate is applied before the Increase and Decrease keys adjust it, so each
                ' change takes effect on the next tick. Holding Increase from 0.2 reaches the cap
                ' of 6 after about 58 ticks.
                Game.TimeScale = TimeScale
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", New Parameter() {Player.Character, 5.0}) 'DO NOT REMOVE!
                msg("TimeScale: " + TimeScale.ToString, 2000)

                If Game.isKeyPressed(bTimeScaleIncrease) Then
                    TimeScale += 0.1
                    If TimeScale > 6 Then
                        TimeScale = 6
                    End If
                ElseIf Game.isKeyPressed(bTimeScaleDecrease) Then
                    TimeScale -= 0.1
                    If TimeScale < 0 Then
                        TimeScale = 0
                    End If
                End If
            Else
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", New Parameter() {Player.Character, 1.0}) 'DO NOT REMOVE!
                Game.TimeScale = 1
            End If
        End If
    End Sub

    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles MyBase.ConsoleCommand
    End Sub

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs) Handles MyBase.PerFrameDrawing
    End Sub

    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        ' Shows sMsg at once as a literal text message for time milliseconds, passed through the
        ' generic STRING text label.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", New Parameter() {"STRING", sMsg, time, 1})
    End Sub

    Private Function ReadINI(ByVal key_name As String, _
            ByVal section_name As String, _
            ByVal default_value As String) As String
        ' The API copies at most 499 characters plus a terminator into this 500-character buffer,
        ' so longer values are cut off.
        Dim work As New StringBuilder(500)
        GetPrivateProfileString(section_name, key_name, default_value, work, 500, iniFile)
        Return work.ToString()
    End Function

    Private Sub WriteINI(ByVal key_name As String, _
            ByVal section_name As String, _
            ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    Private Sub checkIniExists()
        If Not File.Exists(iniFile) Then
            ' The writer is disposed right away so the file handle is released before the profile
            ' API opens the file.
            File.CreateText(iniFile).Dispose()
            Wait(100)
        End If
    End Sub

    Private Function Read_INI_String(ByVal opt As String, ByVal category As String, ByVal def As String) As String
        ' An empty stored value counts as missing, so def is written first and the second read
        ' then returns it.
        If ReadINI(opt, category, "") = "" Then
            WriteINI(opt, category, def)
        End If
        Return ReadINI(opt, category, def)
    End Function

End Class

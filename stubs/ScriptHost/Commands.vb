' Stand-in for the player at the game's keyboard and controller: the runner's commands, one a line,
' applied to ScriptHost.Host. Tests can call Run with the same lines.
Imports System.Globalization
Imports GTA
Imports GTA.Math

Namespace ScriptHost

''' <summary>
''' Turns one text line into calls on Host: blank and # lines are skipped, words are split on spaces
''' or tabs, and the first word is matched case-insensitively. Only quit or exit returns False; a
''' missing word, unparsable number or unknown key or control is caught and reported as a bad
''' command, and the line still counts as run. Numbers use the invariant culture, so 1.5 parses the
''' same in every locale. ParseControl takes a number, or else the first matching enum member name
''' (case-insensitive) found in the loaded non-System assemblies.
''' </summary>
Public NotInheritable Class Commands

    ' Applies one command; returns False for "quit". Unknown or malformed lines are reported.
    Public Shared Function Run(line As String) As Boolean
        Dim text As String = If(line, "").Trim()
        If text = "" OrElse text.StartsWith("#") Then Return True
        Dim w As String() = text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Try
            Select Case w(0).ToLowerInvariant()
                Case "quit", "exit"
                    Return False
                Case "press", "release", "tap"
                    If w.Length >= 3 AndAlso w(1).ToLowerInvariant() = "control" Then
                        Dim c As Integer = ParseControl(w(2))
                        Select Case w(0).ToLowerInvariant()
                            Case "press" : Host.PressControl(c)
                            Case "release" : Host.ReleaseControl(c)
                            Case Else : Host.TapControl(c)
                        End Select
                    Else
                        Dim k As Keys = ParseKey(w(1))
                        Select Case w(0).ToLowerInvariant()
                            Case "press" : Host.PressKey(k)
                            Case "release" : Host.ReleaseKey(k)
                            Case Else : Host.TapKey(k)
                        End Select
                    End If
                Case "pad"
                    ' pad on|off: play with a controller (the game's input mode) or with mouse and keyboard
                    Game.CurrentInputMode = If(w(1).ToLowerInvariant() = "on", InputMode.GamePad, InputMode.MouseAndKeyboard)
                Case "wait"
                    Host.RunFor(CInt(Num(w(1))))
                Case "ped", "vehicle", "prop"
                    ' ped|vehicle|prop <model> <x> <y> <z> [heading] [vehicle kind]
                    Dim kind As String = w(0).ToLowerInvariant()
                    If kind = "vehicle" AndAlso w.Length > 6 Then kind = w(6).ToLowerInvariant()
                    Host.CreateEntity(kind, ParseModel(w(1)), Vec(w, 2), If(w.Length > 5, Num(w(5)), 0))
                Case "player"
                    Host.PlayerPed.Position = Vec(w, 1)
                    If w.Length > 4 Then Host.PlayerPed.Heading = Num(w(4))
                Case "camera"
                    If w(1).ToLowerInvariant() = "none" Then Host.CameraTarget = Nothing Else Host.CameraTarget = Vec(w, 1)
                Case "ground"
                    Host.GroundZ = Num(w(1))
                Case "waypoint"
                    If w(1).ToLowerInvariant() = "none" Then Host.Waypoint = Nothing Else Host.Waypoint = Vec(w, 1)
                Case Else
                    Host.Say("? unknown command: " & text)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentException
            Host.Say("? bad command: " & text)
        End Try
        Return True
    End Function

    Private Shared Function Num(s As String) As Single
        Return Single.Parse(s, CultureInfo.InvariantCulture)
    End Function
    Private Shared Function Vec(w As String(), i As Integer) As Vector3
        Return New Vector3(Num(w(i)), Num(w(i + 1)), Num(w(i + 2)))
    End Function

    ' A model by number or by name.
    Private Shared Function ParseModel(s As String) As Model
        Dim n As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return New Model(n)
        Return New Model(s)
    End Function

    ' "F5", "ctrl+shift+K": a Keys name with modifiers.
    Public Shared Function ParseKey(s As String) As Keys
        Dim k As Keys = Keys.None
        For Each part As String In s.Split("+"c)
            Select Case part.ToLowerInvariant()
                Case "ctrl", "control" : k = k Or Keys.Control
                Case "shift" : k = k Or Keys.Shift
                Case "alt" : k = k Or Keys.Alt
                Case Else : k = k Or DirectCast([Enum].Parse(GetType(Keys), part, True), Keys)
            End Select
        Next
        Return k
    End Function

    ' A control by number, or by the name of a member of any enum loaded (the script's own list of
    ' controls, say).
    Public Shared Function ParseControl(s As String) As Integer
        Dim n As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        For Each a As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If a.IsDynamic OrElse a.GetName().Name = "mscorlib" OrElse a.GetName().Name.StartsWith("System") Then Continue For
            Dim types As Type()
            Try
                types = a.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t As Type In types
                If Not t.IsEnum Then Continue For
                For Each name As String In [Enum].GetNames(t)
                    If String.Equals(name, s, StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt32([Enum].Parse(t, name))
                Next
            Next
        Next
        Throw New ArgumentException("unknown control " & s)
    End Function

End Class

End Namespace

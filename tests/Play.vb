Imports System.IO
Imports ScriptHost

''' <summary>
''' Plays the script as the runner does: a fresh world, PortalScript created by the host, and the
''' runner's commands, one a line. A script that waits inside its Tick takes the next lines.
''' </summary>
Public Module Play

    Private ReadOnly _lines As New Queue(Of String)

    ''' <summary>The folder of App.dll, where the script keeps its files.</summary>
    Public ReadOnly Property Folder As String
        Get
            Return Path.GetDirectoryName(GetType(PortalScript).Assembly.Location)
        End Get
    End Property

    ''' <summary>Starts PortalScript in a fresh world and lets its one-time setup run. Without
    ''' keepFiles, the files that an earlier run wrote are removed first. A load as the host makes
    ''' it starts the script in a new domain, so the Shared state of the script's types (PortalScript,
    ''' THelper...) starts afresh: every Shared field back to its default, then their Shared
    ''' constructors run again.</summary>
    Public Function Start(Optional keepFiles As Boolean = False) As PortalScript
        Dim types As Type() = GetType(PortalScript).Assembly.GetTypes()
        For Each t As Type In types
            For Each f As Reflection.FieldInfo In t.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                If Not f.IsLiteral AndAlso Not t.ContainsGenericParameters Then f.SetValue(Nothing, If(f.FieldType.IsValueType, Activator.CreateInstance(f.FieldType), Nothing))
            Next
        Next
        For Each t As Type In types
            If t.TypeInitializer IsNot Nothing AndAlso Not t.ContainsGenericParameters Then t.TypeInitializer.Invoke(Nothing, Nothing)
        Next
        Directory.SetCurrentDirectory(Folder)
        If Not keepFiles Then
            For Each f As String In Directory.GetFiles(Folder)
                Select Case Path.GetExtension(f).ToLowerInvariant()
                    Case ".dll", ".pdb", ".config", ".json", ".exe"
                    Case Else
                        If Path.GetFileName(f) <> "ptDataFileSuffix" Then File.Delete(f)
                End Select
            Next
        End If
        _lines.Clear()
        Host.Reset()
        Host.Source = Function() If(_lines.Count > 0, _lines.Dequeue(), Nothing)
        Dim script As PortalScript = DirectCast(Host.StartScript(GetType(PortalScript)), PortalScript)
        Run("wait 1000")
        Return script
    End Function

    ''' <summary>Runs the commands; those a waiting script takes are run as it waits.</summary>
    Public Sub Run(ParamArray lines As String())
        For Each l As String In lines
            _lines.Enqueue(l)
        Next
        While _lines.Count > 0
            Commands.Run(_lines.Dequeue())
        End While
    End Sub

    ''' <summary>Ctrl and the first suit's key, then the key prompt accepted: the suit goes on in its
    ''' degraded form (the key check fails, as no key ships).</summary>
    Public Sub WearSuit()
        Run("tap ctrl+D1", "wait 300", "tap control INPUT_FRONTEND_ACCEPT", "wait 1500")
    End Sub

    ''' <summary>The context control picks the next power until the one named is shown.</summary>
    Public Sub ChoosePower(name As String)
        For i As Integer = 1 To 10
            Run("tap control INPUT_CONTEXT", "wait 50")
            If Said("subtitle: ").Last().EndsWith(name) Then Return
        Next
        Assert.Fail("power not offered: " & name)
    End Sub

    ''' <summary>The lines printed since the start that contain the text.</summary>
    Public Function Said(text As String) As List(Of String)
        Return Host.Output.Where(Function(l) l.Contains(text)).ToList()
    End Function

    ''' <summary>The menu text last drawn.</summary>
    Public Function Menu() As String
        Dim shown As String = Host.Output.LastOrDefault(Function(l) l.StartsWith("text drawn: "))
        Return If(shown, "")
    End Function

End Module

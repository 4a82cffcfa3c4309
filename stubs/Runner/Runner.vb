' Stand-in for the game's script host: loads the built script (App.dll), starts each GTA.Script in
' it, takes one command a line from standard input (see README.md) and prints what a player would
' see, one line each.
Imports System.IO
Imports System.Reflection
Imports ScriptHost

Module Runner

    Function Main(args As String()) As Integer
        Dim here As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        Dim appPath As String = If(args.Length > 0, args(0), Path.Combine(here, "App.dll"))
        If args.Length = 0 AndAlso Not File.Exists(appPath) Then
            appPath = Path.GetFullPath(Path.Combine(here, "..", "..", "..", "..", "..", "src", "bin", "Debug", "net48", "App.dll"))
        End If
        If Not File.Exists(appPath) Then
            Console.Error.WriteLine("App.dll not found: " & appPath)
            Return 2
        End If
        AddHandler Host.Line, Sub(text) Console.WriteLine(text)
        Host.Source = AddressOf Console.ReadLine
        appPath = Path.GetFullPath(appPath)
        ' The script finds its files beside it, as in the host's scripts folder.
        Directory.SetCurrentDirectory(Path.GetDirectoryName(appPath))
        Dim app As Assembly = Assembly.LoadFrom(appPath)
        Dim started = Host.StartScripts(app)
        For Each s In started
            Host.Say("started " & s.GetType().FullName)
        Next
        If started.Count = 0 Then Host.Say("no script started from " & appPath)
        Dim news As New NewsCaller(app)
        Host.AddScript(news)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso (news.Run(line) OrElse Commands.Run(line))
            line = Console.ReadLine()
        End While
        Return 0
    End Function

End Module

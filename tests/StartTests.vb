Imports System.IO
Imports ScriptHost

Public Class StartTests

    <Fact>
    Public Sub LoadReadsTheInisAndBuildsTheMenus()
        Play.Start()
        Assert.Empty(Play.Said("aborted"))
        Assert.True(File.Exists(Path.Combine(Play.Folder, "App.ini")))
        Play.Run("tap F9", "wait 100")
        Assert.Contains("EnabledItemText: True", Play.Menu())
    End Sub

End Class

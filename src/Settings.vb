''' <summary>
''' The language of the script's settings file: its name ends with this text.
''' </summary>
Public Module Settings
    Public Function GetLanguage() As String
        Return String.Empty
    End Function
End Module

''' <summary>
''' The folder the script is loaded from, where its settings file lives.
''' </summary>
Public Module ScriptSettings
    Public ReadOnly Property ActiveScriptsPath As String
        Get
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & System.IO.Path.DirectorySeparatorChar
        End Get
    End Property
End Module

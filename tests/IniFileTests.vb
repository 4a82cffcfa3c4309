Imports System.IO
Imports GTA.Math

Public Class IniFileTests

    ''' <summary>
    ''' Each test gets its own file from GetTempFileName, filled with the given text; the default
    ''' empty text leaves every key missing.
    ''' </summary>
    Private Function NewIni(Optional text As String = "") As String
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        Return path
    End Function

    <Fact>
    Public Sub MissingKeysWriteAndReturnTheirDefaults()
        Dim path As String = NewIni()
        Dim ini As New IniFile(path)
        ' Every key here is missing, so each read gives back its default; the second IniFile below
        ' shows that the default was also written to the file.
        Assert.Equal(7, ini.ReadInt("Count", "Main", 7))
        Assert.True(ini.ReadBool("On", "Main", True))
        Assert.Equal("abc", ini.ReadString("Name", "Main", "abc"))
        Assert.Equal(Keys.F5, ini.ReadKeys("Key", "Main", Keys.F5))
        Assert.Equal(2.5, ini.ReadDouble("Step", "Main", 2.5))
        ' A new instance on the same path with different defaults: getting 7, "abc" and F5 back
        ' proves the first reads stored their defaults rather than only returning them.
        Dim reread As New IniFile(path)
        Assert.Equal(7, reread.ReadInt("Count", "Main", 1))
        Assert.Equal("abc", reread.ReadString("Name", "Main", "x"))
        Assert.Equal(Keys.F5, reread.ReadKeys("Key", "Main", Keys.A))
        Assert.Contains("[Main]", File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub StoredValuesAreRead()
        ' Off=0 and Zero=0 check that a stored zero is a real value and not taken as missing:
        ' ReadBool gives False over True, ReadInt 0 over 3, ReadDouble 0.0 over 2.5.
        Dim ini As New IniFile(NewIni("[Main]" & vbCrLf & "Count=12" & vbCrLf & "On=1" & vbCrLf & "Key=F9" & vbCrLf & "Name=pole" & vbCrLf & "Off=0" & vbCrLf & "Zero=0"))
        Assert.Equal(12, ini.ReadInt("Count", "Main", 3))
        Assert.True(ini.ReadBool("On", "Main", False))
        Assert.Equal(Keys.F9, ini.ReadKeys("Key", "Main", Keys.A))
        Assert.Equal("pole", ini.ReadString("Name", "Main", "x"))
        Assert.False(ini.ReadBool("Off", "Main", True))
        Assert.Equal(0, ini.ReadInt("Zero", "Main", 3))
        Assert.Equal(0.0, ini.ReadDouble("Zero", "Main", 2.5))
    End Sub

    <Fact>
    Public Sub UnparsableValuesGiveTheDefault()
        ' One bad part is enough: "1;x;3" makes the whole vector fall back, and the three-part
        ' "1;2;3" is expected to be refused as a colour.
        Dim ini As New IniFile(NewIni("[Main]" & vbCrLf & "Count=many" & vbCrLf & "Key=NoSuchKey" & vbCrLf & "Step=a.b" & vbCrLf & "Vec=1;x;3" & vbCrLf & "Col=1;2;3"))
        Assert.Equal(3, ini.ReadInt("Count", "Main", 3))
        Assert.Equal(Keys.A, ini.ReadKeys("Key", "Main", Keys.A))
        Assert.Equal(4.0, ini.ReadDouble("Step", "Main", 4.0))
        Assert.Equal(New Vector3(1, 2, 3), ini.ReadVector3("Vec", "Main", New Vector3(1, 2, 3)))
        Assert.Equal(Color.FromArgb(255, 9, 9, 9), ini.ReadColor("Col", "Main", Color.FromArgb(255, 9, 9, 9)))
    End Sub

    <Fact>
    Public Sub DecimalsFollowTheStoredSeparator()
        ' The file uses the separator the current culture does not, e.g. "1,5" under a "."
        ' culture, so reading 1.5 shows the separator is taken from the stored text.
        Dim sep As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim other As String = If(sep = ".", ",", ".")
        Dim ini As New IniFile(NewIni("[Main]" & vbCrLf & "Step=1" & other & "5" & vbCrLf & "Vec=1" & other & "5;2;3"))
        Assert.Equal(1.5, ini.ReadDouble("Step", "Main", 0.0))
        Assert.Equal(New Vector3(1.5F, 2, 3), ini.ReadVector3("Vec", "Main", Vector3.Zero))
    End Sub

    <Fact>
    Public Sub VectorsAndColorsRoundTrip()
        Dim path As String = NewIni()
        Dim ini As New IniFile(path)
        ' Written and read back through the same instance; the negative Y and an alpha unlike the
        ' other channels would show a lost sign or swapped channel order.
        ini.WriteVector3("Vec", "Main", New Vector3(1, -2, 3))
        ini.WriteColor("Col", "Main", Color.FromArgb(10, 20, 30, 40))
        Assert.Equal(New Vector3(1, -2, 3), ini.ReadVector3("Vec", "Main", Vector3.Zero))
        Assert.Equal(Color.FromArgb(10, 20, 30, 40), ini.ReadColor("Col", "Main", Color.Black))
    End Sub

End Class

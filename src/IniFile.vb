' Wraps one INI file for typed settings. The constructor fixes the path and creates the file if it
' is absent, and every reader and writer then goes through the Windows profile-string calls on
' that path. When bWriteDefault is set and a key reads back as its sentinel (empty, "0" or
' "None"), each typed reader writes the default into the file and, except for colors and vectors,
' returns it directly. The vector and double readers first store 0.1 under aux/decimalseparator
' and read it back, which shows the decimal mark that the current culture's CStr produces. They
' then rewrite the stored text to that mark before converting.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports GTA.Math
Imports System.Reflection

Public Class IniFile

    Public Sub New(path As String)
        ' An empty path selects the default name. The file is created at once so that later
        ' profile reads and writes find it.
        _iniPath = If(path = "", GetDefaultIniPath(), path)
        EnsureFileExists()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Takes the running assembly's file name and drops its last four characters (for example
    ''' "Foo.dll" becomes "Foo"). It appends Settings.GetLanguage and ".ini" and places the result
    ''' under ScriptSettings.ActiveScriptsPath. If any step throws, it uses the ScriptSettings
    ''' folder beneath the current directory instead.
    ''' </summary>
    Private Function GetDefaultIniPath() As String
        Dim fileName As String
        Dim iniPath As String
        Try
            fileName = Path.GetFileName(Assembly.GetExecutingAssembly().Location)
            If fileName.Length > 4 Then fileName = fileName.Substring(0, fileName.Length - 4)
            fileName += Settings.GetLanguage & ".ini"
            iniPath = ScriptSettings.ActiveScriptsPath & fileName
        Catch
            iniPath = Directory.GetCurrentDirectory & "\ScriptHookVDotNet\ScriptSettings\" & fileName
        End Try

        Return iniPath

    End Function

#End Region

#Region "Methods"


    Public Function ReadVector3(ByVal sOption As String, sCategory As String, vDefault As Vector3, Optional ByVal bWriteDefault As Boolean = True) As Vector3
        Dim PosString As String = ReadRawValue(sOption, sCategory, CStr(0)).ToLower()
        Dim vRes As Vector3 = vDefault
        ' CStr(0.1) follows the current culture, so the value read back holds either "." or ",",
        ' whichever the conversions below expect.
        WriteRawValue("aux", "decimalseparator", CStr(0.1))
        ' "0" is the default passed in the call above, so it stands for a missing key.
        If Not PosString = CStr(0) Then
            If ReadRawValue("aux", "decimalseparator", "0").Contains(".") Then
                PosString = PosString.Replace(",", ".")
            ElseIf ReadRawValue("aux", "decimalseparator", "0").Contains(",") Then
                PosString = PosString.Replace(".", ",")
            End If

            ' The expected format is "x;y;z", as WriteVector3 writes it. A wrong part count or a
            ' failed CSng leaves vDefault.
            Dim parts As String() = PosString.Split(";"c)
            If parts.Count = 3 Then
                Try
                    vRes = New Vector3(CSng(parts(0)), CSng(parts(1)), CSng(parts(2)))
                Catch
                End Try
            End If
        Else
            If bWriteDefault Then
                WriteVector3(sOption, sCategory, vDefault)
            End If
        End If
        Return vRes
    End Function

    Public Sub WriteVector3(ByVal key_name As String, ByVal section_name As String, ByVal value As Vector3)
        WriteRawValue(key_name, section_name, CStr(value.X) & ";" & CStr(value.Y) & ";" & CStr(value.Z))
    End Sub

    Public Function ReadBool(ByVal sOption As String, sCategory As String, bDefault As Boolean, Optional ByVal bWriteDefault As Boolean = True) As Boolean
        Dim sVal As String = ReadRawValue(sOption, sCategory, String.Empty).ToLower()
        ' ToLower makes the match case-insensitive. "True", written by CStr(bDefault), and "1",
        ' written by WriteBool, read as True. Any other text reads as False.
        Dim bReturn As Boolean = (sVal = "true" OrElse sVal = "1")

        ' A missing key is written with the default, which is returned. A stored "0", which is
        ' what WriteBool writes for False, reads as False.
        If bWriteDefault AndAlso sVal = String.Empty Then
            WriteRawValue(sOption, sCategory, CStr(bDefault))
            Return bDefault
        Else
            Return bReturn
        End If
    End Function

    Public Function ReadString(ByVal sOption As String, sCategory As String, sDefault As String, Optional ByVal bWriteDefault As Boolean = True) As String
        Dim sVal As String = ReadRawValue(sOption, sCategory, String.Empty)
        If bWriteDefault AndAlso sVal = String.Empty Then
            WriteRawValue(sOption, sCategory, sDefault)
            Return sDefault
        Else
            Return sVal
        End If
    End Function

    Public Function ReadKeys(ByVal sOption As String, sCategory As String, kDefault As Keys, Optional ByVal bWriteDefault As Boolean = True) As Keys
        Dim oKey As Keys
        ' Passing the name of Keys.None as the default makes a missing key indistinguishable from
        ' a stored "None".
        Dim sVal As String = ReadRawValue(sOption, sCategory, Keys.None.ToString)
        ' Enum.Parse is case-sensitive here, so a name in the wrong case or an unknown name falls
        ' back to kDefault. A stored "None" is overwritten with the default when bWriteDefault is
        ' set.
        If Not bWriteDefault OrElse Not sVal = Keys.None.ToString Then
            Try
                oKey = CType([Enum].Parse(GetType(Keys), sVal, False), Keys)
            Catch ex As Exception
                oKey = kDefault
            End Try
        Else
            WriteRawValue(sOption, sCategory, kDefault.ToString)
            oKey = kDefault
        End If
        Return oKey
    End Function

    Public Function ReadDouble(ByVal sOption As String, sCategory As String, dDefault As Double, Optional ByVal bWriteDefault As Boolean = True) As Double
        Dim dRes As Double
        Dim sVal As String = ReadRawValue(sOption, sCategory, String.Empty)
        ' With bWriteDefault off, a missing key arrives here as empty text. All three parses then
        ' fail and dDefault is returned.
        If Not bWriteDefault OrElse Not sVal = String.Empty Then
            WriteRawValue("aux", "decimalseparator", CStr(0.1))
            Dim sDec As String = ReadRawValue("aux", "decimalseparator", "0")
            If sDec.Contains(".") Then
                sVal = sVal.Replace(",", ".")
            ElseIf sDec.Contains(",") Then
                sVal = sVal.Replace(".", ",")
            End If
            ' If the culture-adjusted text does not parse, the comma form is tried and then the
            ' dot form. For example, "1.5" on a comma culture becomes "1,5" in the first step.
            If Not Double.TryParse(sVal, dRes) Then
                sVal = sVal.Replace(".", ",")
                If Not Double.TryParse(sVal, dRes) Then
                    sVal = sVal.Replace(",", ".")
                    If Not Double.TryParse(sVal, dRes) Then
                        dRes = dDefault
                    End If
                End If
            End If
        Else
            WriteRawValue(sOption, sCategory, CStr(dDefault))
            Return dDefault
        End If
        Return dRes
    End Function

    Public Function ReadInt(ByVal sOption As String, sCategory As String, iDefault As Integer, Optional ByVal bWriteDefault As Boolean = True) As Integer
        Dim iRes As Double
        Dim sVal As String = ReadRawValue(sOption, sCategory, String.Empty)
        ' With bWriteDefault False, a missing key yields the default.
        If bWriteDefault AndAlso sVal = String.Empty Then
            WriteRawValue(sOption, sCategory, CStr(iDefault))
            Return iDefault
        End If
        Try
            ' Integer.TryParse accepts only whole numbers, so "2.5" yields iDefault.
            If Not Integer.TryParse(sVal, iRes) Then
                Throw New Exception("Invalid number")
            End If
        Catch
            iRes = iDefault
        End Try
        Return CInt(iRes)
    End Function

    Public Function ReadColor(ByVal sOption As String, sCategory As String, cDefault As System.Drawing.Color, Optional ByVal bWriteDefault As Boolean = True) As System.Drawing.Color
        Dim cRes As System.Drawing.Color
        Dim sVal As String = ReadRawValue(sOption, sCategory, CStr(0))
        ' A stored literal "0" is treated like a missing key and overwritten with the default.
        If bWriteDefault AndAlso sVal = CStr(0) Then
            WriteColor(sOption, sCategory, cDefault)
        End If
        cRes = cDefault
        ' The expected format is "A;R;G;B", as WriteColor writes it. FromArgb throws for
        ' components outside 0 to 255, and the catch then leaves cDefault.
        Dim parts As String() = sVal.Split(";"c)
        If parts.Count = 4 Then
            Try
                cRes = System.Drawing.Color.FromArgb(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)), CInt(parts(3)))
            Catch
            End Try
        End If
        Return cRes
    End Function

    Public Function ReadRawValue(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        ' The buffer holds 500 characters, so the profile call truncates longer stored values.
        Dim StrBuilder As New StringBuilder(500)
        StrBuilder.Clear()
        GetPrivateProfileString(section_name, key_name, default_value, StrBuilder, 500, _iniPath)
        Return StrBuilder.ToString()
    End Function

    Public Sub WriteRawValue(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, _iniPath)
    End Sub

    Public Sub WriteBool(ByVal key_name As String, ByVal section_name As String, ByVal value As Boolean)
        Dim sValue As String
        If value Then
            ' WriteBool stores "1" or "0", and ReadBool reads both correctly.
            sValue = "1"
            WritePrivateProfileString(section_name, key_name, sValue, _iniPath)
        Else
            sValue = "0"
            WritePrivateProfileString(section_name, key_name, sValue, _iniPath)
        End If
    End Sub


    Public Sub WriteColor(ByVal key_name As String, ByVal section_name As String, ByVal value As System.Drawing.Color)
        Dim sValue As String = CStr(value.A) & ";" & CStr(value.R) & ";" & CStr(value.G) & ";" & CStr(value.B)
        WritePrivateProfileString(section_name, key_name, sValue, _iniPath)
    End Sub

    ''' <summary>
    ''' Creates an empty file, so the first reads return their defaults and then write them.
    ''' </summary>
    Private Function EnsureFileExists() As Boolean
        If Not File.Exists(_iniPath) Then
            File.CreateText(_iniPath).Dispose()
        End If
        Return File.Exists(_iniPath)
    End Function

#End Region

#Region "Fields"

    ''' <summary>
    ''' Set once in the constructor and used by every read and write.
    ''' </summary>
    Private _iniPath As String

#End Region
End Class

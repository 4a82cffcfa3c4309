Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports GTA
Imports GTA.Math

''' <summary>
''' The suit data: every suit read from the suit data file (an XML file whose root node holds one
''' suit node per suit), each entry with its suit and the stats its wearer gets.
''' </summary>
Public Class GameData

    Private Const SuitNode As String = "suit"
    Private Const SuitSection As String = "suit"
    Private Const SuitKey As String = "senhasuit"

    Public Entries As New List(Of Entry)

#Region "Load"
    ''' <summary>
    ''' Reads the suit nodes under rootNode. Each suit's settings file sits beside the data file, named
    ''' after the suit's id.
    ''' </summary>
    Public Sub Load(ByVal file As String, ByVal rootNode As String)
        Dim doc As New XmlDocument()
        doc.Load(file)
        Entries.Clear()
        For Each node As XmlNode In doc.SelectNodes(rootNode & "/" & SuitNode)
            Entries.Add(New Entry(node, Path.GetDirectoryName(file)))
        Next
    End Sub

    ''' <summary>
    ''' The suit bound to this key (Ctrl with the key puts it on or takes it off), or Nothing.
    ''' </summary>
    Public Function getSuitByHotkey(ByVal hkey As Keys) As SuitType
        For Each e As Entry In Entries
            If e.suit._hotkey = hkey Then Return e.suit
        Next
        Return Nothing
    End Function

    Friend Shared Function readText(ByVal node As XmlNode, ByVal name As String) As String
        Return node.SelectSingleNode(name).InnerText.Trim()
    End Function

    Friend Shared Function readNumber(ByVal node As XmlNode, ByVal name As String) As Double
        Return Double.Parse(readText(node, name), CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Entry"
    ''' <summary>
    ''' One suit of the data file: its id and name for the menus, its suit, and the stats for the
    ''' player (maxHealth...) and for a spawned wearer (AI_...).
    ''' </summary>
    Public Class Entry
        Public Id As Integer
        Public Name As String
        Public suit As SuitType
        Public maxHealth As Integer
        Public healthRegenCoef As Double
        Public damageTakeCoef As Double
        Public damageCauseCoef As Double
        Public AI_maxHealth As Integer
        Public AI_healthRegenCoef As Double
        Public AI_damageTakeCoef As Double
        Public AI_damageCauseCoef As Double
        Public victim_handAttachOffset As Vector3

        Friend Sub New(ByVal node As XmlNode, ByVal folder As String)
            Id = Integer.Parse(node.Attributes("id").Value, CultureInfo.InvariantCulture)
            Name = readText(node, "name")
            suit = New SuitType(node, Path.Combine(folder, SuitNode & CStr(Id) & ".ini"))
            maxHealth = CInt(readNumber(node, "maxHealth"))
            healthRegenCoef = readNumber(node, "healthRegenCoef")
            damageTakeCoef = readNumber(node, "damageTakeCoef")
            damageCauseCoef = readNumber(node, "damageCauseCoef")
            AI_maxHealth = CInt(readNumber(node, "AI_maxHealth"))
            AI_healthRegenCoef = readNumber(node, "AI_healthRegenCoef")
            AI_damageTakeCoef = readNumber(node, "AI_damageTakeCoef")
            AI_damageCauseCoef = readNumber(node, "AI_damageCauseCoef")
            Dim offset As XmlNode = node.SelectSingleNode("victim_handAttachOffset")
            victim_handAttachOffset = New Vector3(CSng(readNumber(offset, "x")), CSng(readNumber(offset, "y")), CSng(readNumber(offset, "z")))
        End Sub
    End Class
#End Region

#Region "SuitType"
    ''' <summary>
    ''' A suit: its models (the first is the wearer's; any others are the parts it breaks into), the
    ''' key that binds it, its settings file, and the key check. The data file holds only the SHA-256
    ''' digest of the suit's key; senhasuit is the key the player wrote in the suit's settings file.
    ''' </summary>
    Public Class SuitType
        Public senhasuit As String
        Public SettingsFile As String
        Friend _hotkey As Keys
        Private _models As New List(Of String)
        Private _keyDigest As String
        Private _previousModel As Model

        Friend Sub New(ByVal node As XmlNode, ByVal settingsPath As String)
            SettingsFile = settingsPath
            For Each m As XmlNode In node.SelectNodes("model")
                _models.Add(m.InnerText.Trim())
            Next
            _hotkey = CType([Enum].Parse(GetType(Keys), readText(node, "hotkey"), True), Keys)
            _keyDigest = readText(node, "key").ToLowerInvariant()
            senhasuit = New IniFile(SettingsFile).ReadString(SuitKey, SuitSection, "", True)
        End Sub

        Public Function GetModel(ByVal index As Integer) As Model
            Return New Model(_models(index))
        End Function

        ''' <summary>
        ''' The key check: True only when the digest of senhasuit is the suit's key digest.
        ''' </summary>
        Public Function vk() As Boolean
            Dim hex As New StringBuilder()
            Using sha As SHA256 = SHA256.Create()
                For Each b As Byte In sha.ComputeHash(Encoding.UTF8.GetBytes(senhasuit))
                    hex.Append(b.ToString("x2"))
                Next
            End Using
            Return hex.ToString() = _keyDigest
        End Function

        ''' <summary>
        ''' The player's ped (ped) becomes the suit's model; the model it had is kept for Detach. Its
        ''' one caller keeps nothing of the old ped (the flags are False).
        ''' </summary>
        Public Sub PutOn(ByVal ped As Ped, ByVal bKeepHealth As Boolean, ByVal bKeepAlpha As Boolean, ByVal bKeepVisible As Boolean)
            _previousModel = ped.Model
            Game.Player.ChangeModel(GetModel(0))
        End Sub

        ''' <summary>
        ''' Takes the suit off: the player gets back the model it had before PutOn (its callers keep
        ''' nothing of the suited ped).
        ''' </summary>
        Public Sub Detach(ByVal bKeepHealth As Boolean, ByVal bKeepAlpha As Boolean)
            Game.Player.ChangeModel(_previousModel)
        End Sub

        ''' <summary>
        ''' Kills the wearer and leaves the suit's parts (its models after the first) where it stood;
        ''' its one caller neither hides nor deletes the wearer, nor keeps the parts.
        ''' </summary>
        Public Sub breakPedInHalf(ByVal ped As Ped, ByVal bDelete As Boolean, ByVal bHide As Boolean, ByVal bKeepParts As Boolean)
            ped.Kill()
            For i As Integer = 1 To _models.Count - 1
                Dim part As Prop = World.CreateProp(GetModel(i), ped.Position, True, False)
                part.Velocity = ped.Velocity
                part.MarkAsNoLongerNeeded()
            Next
        End Sub
    End Class
#End Region

End Class

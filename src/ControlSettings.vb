Imports GTA
Imports GTA.Native

''' <summary>
''' One menu: a title over a list of items (caption and value), one of them selected. It is moved
''' with the keys given to ProcessKey and drawn on screen with the host's text and rectangles.
''' </summary>
Public Class ControlSettings

#Region "Types"
    Public Enum MenuAction
        none
        moveUp
        moveDown
        selectItem
        back
    End Enum

    Public Class ListItem
        Public name As String
        Public caption As String
        Public value As String
        Public obj As Object
        ' Color.Empty draws in the default colour.
        Public textColor As Color

        Public Sub New(ByVal name As String, ByVal caption As String, ByVal value As String)
            Me.name = name
            Me.caption = caption
            Me.value = value
        End Sub
    End Class

    Public Class MenuData
        Public itens As New List(Of ListItem)
    End Class
#End Region

#Region "Fields"
    ' Keys that arrive within this many ms of LastInputTime are not taken (IsBusy).
    Private Const InputPauseMs As Double = 250
    Private Const RowHeight As Single = 0.03F
    Private Const TextPad As Single = 0.005F
    Private Const MaxRowsShown As Integer = 12

    Public Data As New MenuData
    Public ParentMenu As ControlSettings
    Public AccentColor As Color = Color.FromArgb(255, 154, 232, 255)
    ' Callers stamp it after a dialog, so the key that closed the dialog is not taken as a menu key.
    Public LastInputTime As DateTime

    Private _title As String
    Private _visible As Boolean
    Private _selected As Integer
    Private _adjusting As Boolean
    ' Set by the CameraController that holds this menu: the banner drawn over it, and the left
    ' edge, top and width in screen units.
    Friend _caption As String = ""
    Friend _subtitle As String = ""
    Friend _left As Single = 0.02F
    Friend _top As Single = 0.05F
    Friend _width As Single = 0.22F
#End Region

    Public Sub New(ByVal title As String, ByVal visible As Boolean)
        _title = title
        _visible = visible
    End Sub

#Region "Items"
    ''' <summary>Adds an item at the end (every caller passes index -1) and returns it.</summary>
    Public Function AddItem(ByVal name As String, ByVal caption As String, ByVal value As String, ByVal index As Integer) As ListItem
        Dim item As New ListItem(name, caption, value)
        Data.itens.Add(item)
        Return item
    End Function

    Public Function GetSelectedItem() As ListItem
        If Data.itens.Count = 0 Then Return Nothing
        Return Data.itens(_selected)
    End Function
#End Region

#Region "Showing"
    Friend ReadOnly Property IsShown As Boolean
        Get
            Return _visible
        End Get
    End Property

    Public Sub Show()
        _visible = True
    End Sub

    Public Sub Hide()
        _visible = False
    End Sub

    ''' <summary>Hides this menu (those closed have no menu above them).</summary>
    Public Sub Close()
        Hide()
    End Sub

    ''' <summary>Back to how it was built: hidden, the first item selected.</summary>
    Public Sub Reset()
        _visible = False
        _selected = 0
    End Sub

    ''' <summary>Opens the menu as it stands (after Reset: on its first item).</summary>
    Public Sub Apply()
        Show()
    End Sub

    ''' <summary>
    ''' The menu key. A menu on screen goes: a submenu hands over to its parent, and the parent,
    ''' released after its submenus, then closes, so the key closes the menu from any submenu. A
    ''' top menu that is not on screen opens.
    ''' </summary>
    Public Sub Release()
        If _visible Then
            GoBack()
        ElseIf ParentMenu Is Nothing Then
            Show()
        End If
    End Sub

    ' Hides this menu and shows its parent, if it has one.
    Private Sub GoBack()
        Hide()
        If ParentMenu IsNot Nothing Then ParentMenu.Show()
    End Sub

    ''' <summary>True while the number entry is open or keys are paused after LastInputTime.</summary>
    Public Function IsBusy() As Boolean
        Return _adjusting OrElse Now.Subtract(LastInputTime).TotalMilliseconds < InputPauseMs
    End Function
#End Region

#Region "Input"
    ''' <summary>
    ''' Up/NumPad8 and Down/NumPad2 move the selection (round the ends), Return/NumPad5 selects,
    ''' Back/Escape/NumPad0 goes back to the parent menu (or closes a top menu). A menu that is not
    ''' on screen takes no key.
    ''' </summary>
    Public Function ProcessKey(ByVal key As Keys) As MenuAction
        If Not _visible Then Return MenuAction.none
        Select Case key
            Case Keys.Up, Keys.NumPad8
                If Data.itens.Count = 0 Then Return MenuAction.none
                _selected = (_selected - 1 + Data.itens.Count) Mod Data.itens.Count
                Return MenuAction.moveUp
            Case Keys.Down, Keys.NumPad2
                If Data.itens.Count = 0 Then Return MenuAction.none
                _selected = (_selected + 1) Mod Data.itens.Count
                Return MenuAction.moveDown
            Case Keys.Return, Keys.NumPad5
                If Data.itens.Count = 0 Then Return MenuAction.none
                Return MenuAction.selectItem
            Case Keys.Back, Keys.Escape, Keys.NumPad0
                GoBack()
                Return MenuAction.back
        End Select
        Return MenuAction.none
    End Function

    ''' <summary>Each frame: draws the menu while it is on screen.</summary>
    Public Sub Update()
        If _visible Then Draw()
    End Sub

    ''' <summary>
    ''' The number entry: shows title and text over the menu until Return (the new value) or
    ''' Back/Escape (value unchanged); Right/NumPad6 adds stepSize, Left/NumPad4 takes it away.
    ''' The key that opened it must be let go first.
    ''' </summary>
    Public Function AdjustValue(ByVal value As Double, ByVal title As String, ByVal text As String, ByVal stepSize As Double) As Double
        Dim result As Double = value
        Dim held As Keys = PressedEntryKey()
        _adjusting = True
        Try
            Do
                Draw()
                DrawRect(0.5, 0.5, 0.3, 0.12, Color.FromArgb(220, 0, 0, 0))
                DrawText(title, 0.5, 0.455, Color.White, True, True, 0.45, 1, False)
                DrawText(text, 0.5, 0.5, AccentColor, True, False, 0.45, 0, False)
                Script.Wait(0)
                Dim key As Keys = PressedEntryKey()
                If key <> held Then
                    held = key
                    Select Case key
                        Case Keys.Right, Keys.NumPad6
                            result += stepSize
                            text = CStr(result)
                        Case Keys.Left, Keys.NumPad4
                            result -= stepSize
                            text = CStr(result)
                        Case Keys.Return
                            Exit Do
                        Case Keys.Back, Keys.Escape
                            result = value
                            Exit Do
                    End Select
                End If
            Loop
        Finally
            _adjusting = False
            LastInputTime = Now
        End Try
        Return result
    End Function

    Private Shared Function PressedEntryKey() As Keys
        For Each k As Keys In {Keys.Right, Keys.NumPad6, Keys.Left, Keys.NumPad4, Keys.Return, Keys.Back, Keys.Escape}
            If Game.IsKeyPressed(k) Then Return k
        Next
        Return Keys.None
    End Function
#End Region

#Region "Drawing"
    ''' <summary>
    ''' Draws the banner (when a CameraController holds the menu), the title and the items for
    ''' this frame; the selected item is marked "> " on a light bar. Long lists show the rows
    ''' around the selection.
    ''' </summary>
    Public Sub Draw()
        Dim y As Single = _top
        If _caption <> "" Then
            DrawRect(_left + _width / 2, y + RowHeight, _width, RowHeight * 2, AccentColor)
            DrawText(_caption, _left + TextPad, y, Color.Black, False, False, 0.55, 1, False)
            y += RowHeight * 2
            If _subtitle <> "" Then
                DrawRect(_left + _width / 2, y + RowHeight / 2, _width, RowHeight, Color.Black)
                DrawText(_subtitle, _left + TextPad, y, Color.White, False, False, 0.3, 0, False)
                y += RowHeight
            End If
        End If
        DrawRect(_left + _width / 2, y + RowHeight / 2, _width, RowHeight, Color.FromArgb(230, 20, 20, 20))
        DrawText(_title, _left + TextPad, y, Color.White, False, True, 0.4, 1, False)
        y += RowHeight
        Dim first As Integer = System.Math.Max(0, System.Math.Min(_selected - MaxRowsShown \ 2, Data.itens.Count - MaxRowsShown))
        Dim last As Integer = System.Math.Min(Data.itens.Count - 1, first + MaxRowsShown - 1)
        For i As Integer = first To last
            Dim item As ListItem = Data.itens(i)
            Dim line As String = item.caption
            If item.value <> "" Then line &= ": " & item.value
            If i = _selected Then
                DrawRect(_left + _width / 2, y + RowHeight / 2, _width, RowHeight, Color.FromArgb(200, 230, 230, 230))
                line = "> " & line
            Else
                DrawRect(_left + _width / 2, y + RowHeight / 2, _width, RowHeight, Color.FromArgb(160, 0, 0, 0))
            End If
            DrawText(line, _left + TextPad, y, item.textColor, False, False, 0.35, 0, True)
            y += RowHeight
        Next
    End Sub

    ''' <summary>
    ''' Text at x, y (screen units, 0 to 1; x is the centre when bCenter). Color.Empty draws
    ''' white.
    ''' </summary>
    Public Shared Sub DrawText(ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal color As Color, ByVal bCenter As Boolean, ByVal bOutline As Boolean, ByVal scale As Double, ByVal font As Integer, ByVal bShadow As Boolean)
        If color.IsEmpty Then color = Color.White
        [Function].Call(Hash.SET_TEXT_FONT, font)
        [Function].Call(Hash.SET_TEXT_SCALE, CSng(scale), CSng(scale))
        [Function].Call(Hash.SET_TEXT_COLOUR, CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
        [Function].Call(Hash.SET_TEXT_CENTRE, bCenter)
        If bOutline Then [Function].Call(Hash.SET_TEXT_OUTLINE)
        If bShadow Then [Function].Call(Hash.SET_TEXT_DROPSHADOW, 2, 0, 0, 0, 255)
        [Function].Call(Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT, "STRING")
        [Function].Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, text)
        [Function].Call(Hash.END_TEXT_COMMAND_DISPLAY_TEXT, CSng(x), CSng(y))
    End Sub

    ''' <summary>A rectangle centred on x, y, of width w and height h (screen units).</summary>
    Public Shared Sub DrawRect(ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal color As Color)
        [Function].Call(Hash.DRAW_RECT, CSng(x), CSng(y), CSng(w), CSng(h), CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
    End Sub
#End Region

End Class

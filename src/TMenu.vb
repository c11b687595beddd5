''' <summary>
''' A simple on-screen menu: a title bar and a list of items, one of them selected. It is drawn by
''' menuTick while it is on and driven by keyDown. Positions and sizes are screen fractions (0..1).
''' </summary>
Public Class TMenu
    Public Enum menuResult
        none = 0
        selectItem = 1
    End Enum

    ''' <summary>
    ''' A menu line, shown as text followed by value. name identifies the item to the caller, obj
    ''' carries whatever the caller attaches to it.
    ''' </summary>
    Public Class TMenuItem
        Public name As String
        Public text As String
        Public value As String
        Public obj As Object

        Public Sub New(pName As String, pText As String, pValue As String)
            name = pName
            text = pText
            value = pValue
        End Sub
    End Class

    ''' <summary>
    ''' Menu width as a fraction of the screen width.
    ''' </summary>
    Public width As Double = 0.25

    Private title As String
    Private items As New List(Of TMenuItem)
    Private selIndex As Integer = 0
    Private menuOn As Boolean = False

    ' layout: top-left corner, row heights and text sizes
    Private Const menuX As Double = 0.05
    Private Const menuY As Double = 0.1
    Private Const titleHeight As Double = 0.045
    Private Const itemHeight As Double = 0.032
    Private Const titleTextSize As Double = 0.45
    Private Const itemTextSize As Double = 0.35
    Private Const textMargin As Double = 0.006

    Public Sub New(pTitle As String)
        title = pTitle
    End Sub

    Public ReadOnly Property bMenuOn As Boolean
        Get
            Return menuOn
        End Get
    End Property

    ''' <summary>
    ''' iPosition is the index the item is inserted at; a negative or too large one appends it.
    ''' </summary>
    Public Function addItem(name As String, text As String, value As String, iPosition As Integer) As TMenuItem
        Dim item As New TMenuItem(name, text, value)
        If iPosition >= 0 AndAlso iPosition < items.Count Then
            items.Insert(iPosition, item)
        Else
            items.Add(item)
        End If
        Return item
    End Function

    ''' <summary>
    ''' The selection is kept between showings.
    ''' </summary>
    Public Sub showMenu()
        menuOn = True
    End Sub

    Public Sub closeMenu()
        menuOn = False
    End Sub

    ''' <summary>
    ''' The menu has no text entry, so no input is ever in progress.
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Nothing when the menu has no items.
    ''' </summary>
    Public Function selectedItem() As TMenuItem
        If selIndex < 0 OrElse selIndex >= items.Count Then
            Return Nothing
        End If
        Return items(selIndex)
    End Function

    ''' <summary>
    ''' A closed menu ignores every key. Up/Down (NumPad8/NumPad2) move the selection, wrapping
    ''' around at both ends; Enter reports the selected item.
    ''' </summary>
    Public Function keyDown(key As Keys) As menuResult
        If Not menuOn OrElse items.Count = 0 Then
            Return menuResult.none
        End If

        Select Case key
            Case Keys.Up, Keys.NumPad8
                selIndex -= 1
                If selIndex < 0 Then selIndex = items.Count - 1
            Case Keys.Down, Keys.NumPad2
                selIndex += 1
                If selIndex >= items.Count Then selIndex = 0
            Case Keys.Enter
                If selIndex >= items.Count Then selIndex = 0
                Return menuResult.selectItem
        End Select

        Return menuResult.none
    End Function

    ''' <summary>
    ''' Draws the menu for this frame: the title bar, then one row per item with the selected row
    ''' highlighted. Does nothing while the menu is off.
    ''' </summary>
    Public Sub menuTick()
        If Not menuOn Then
            Return
        End If

        drawRect(menuX, menuY, width, titleHeight, Color.FromArgb(230, 20, 60, 120))
        drawText(title, menuX + textMargin, menuY + 0.006, Color.White, False, False, titleTextSize, 1)

        Dim y As Double = menuY + titleHeight
        For i As Integer = 0 To items.Count - 1
            Dim item As TMenuItem = items(i)
            If i = selIndex Then
                drawRect(menuX, y, width, itemHeight, Color.FromArgb(220, 240, 240, 240))
                drawText(item.text & item.value, menuX + textMargin, y + 0.004, Color.Black, False, False, itemTextSize, 0)
            Else
                drawRect(menuX, y, width, itemHeight, Color.FromArgb(160, 0, 0, 0))
                drawText(item.text & item.value, menuX + textMargin, y + 0.004, Color.White, False, False, itemTextSize, 0)
            End If
            y += itemHeight
        Next
    End Sub

    ''' <summary>
    ''' Draws one text for this frame at (x, y), its top-left corner or, when centered, its top
    ''' centre. size is the text scale, font the game font number.
    ''' </summary>
    Public Shared Sub drawText(text As String, x As Double, y As Double, color As Color, centered As Boolean, bOutline As Boolean, size As Double, font As Integer)
        If text Is Nothing Then text = ""

        [Function].Call(Hash.SET_TEXT_FONT, font)
        [Function].Call(Hash.SET_TEXT_SCALE, CSng(size), CSng(size))
        [Function].Call(Hash.SET_TEXT_COLOUR, CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
        [Function].Call(Hash.SET_TEXT_CENTRE, centered)
        If bOutline Then
            [Function].Call(Hash.SET_TEXT_OUTLINE)
        End If
        [Function].Call(Hash._SET_TEXT_ENTRY, "STRING")
        [Function].Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, text)
        [Function].Call(Hash._DRAW_TEXT, CSng(x), CSng(y))
    End Sub

    ''' <summary>
    ''' A filled rectangle for this frame, given by its top-left corner (the native takes the centre).
    ''' </summary>
    Private Shared Sub drawRect(left As Double, top As Double, w As Double, h As Double, color As Color)
        [Function].Call(Hash.DRAW_RECT, CSng(left + w / 2), CSng(top + h / 2), CSng(w), CSng(h), CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
    End Sub
End Class

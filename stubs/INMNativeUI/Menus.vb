' Working replacement for the menu library that the shops build their menus with (namespace
' INMNativeUI), written from its callers: it draws the visible menu into the game stand-in's frame
' report and moves through it on the game's controls.
Imports GTA

Namespace INMNativeUI
    Public Class MenuPool
        Private ReadOnly Menus As New List(Of UIMenu)

        Public Sub Add(menu As UIMenu)
            Menus.Add(menu)
        End Sub

        ''' <summary>Once a frame: draws the visible menu and acts on the player's menu controls.</summary>
        Public Sub ProcessMenus()
            ' Only the first visible menu, in the order added, is drawn and steered here; NativeUI
            ' draws and handles every visible menu.
            Dim menu = Menus.Find(Function(m) m.Visible)
            If menu Is Nothing Then Return
            menu.Draw()
            If Game.IsControlJustPressed(0, Control.FrontendUp) Then
                menu.MoveHighlight(-1)
            ElseIf Game.IsControlJustPressed(0, Control.FrontendDown) Then
                menu.MoveHighlight(1)
            ElseIf Game.IsControlJustPressed(0, Control.FrontendAccept) Then
                menu.SelectItem()
            ElseIf Game.IsControlJustPressed(0, Control.FrontendCancel) Then
                menu.GoBack()
            End If
        End Sub
    End Class

    Public Class UIMenu
        Private ReadOnly Title As String, Subtitle As String
        Private ReadOnly Offset As Point
        Private Banner As String = "none"
        Private ReadOnly Buttons As New List(Of InstructionalButton)
        Private ReadOnly Children As New Dictionary(Of UIMenuItem, UIMenu)
        Private ParentMenu As UIMenu
        Public ReadOnly Property MenuItems As New List(Of UIMenuItem)
        Public Property Visible As Boolean
        Public Property CurrentSelection As Integer

        Public Event OnMenuClose(sender As UIMenu)
        Public Event OnItemSelect(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)
        Public Event OnIndexChange(sender As UIMenu, newIndex As Integer)

        Public Sub New(title As String, subtitle As String)
            Me.New(title, subtitle, New Point())
        End Sub

        Public Sub New(title As String, subtitle As String, offset As Point)
            Me.Title = title
            Me.Subtitle = subtitle
            Me.Offset = offset
        End Sub

        Public Sub SetBannerType(sprite As Sprite)
            Banner = "sprite " & sprite.TextureName
        End Sub

        Public Sub SetBannerType(rectangle As UIResRectangle)
            Banner = "rectangle " & rectangle.Color.Name
        End Sub

        Public Sub SetBannerType(pathToCustomSprite As String)
            Banner = "image " & pathToCustomSprite
        End Sub

        Public Sub AddItem(item As UIMenuItem)
            MenuItems.Add(item)
        End Sub

        Public Sub AddInstructionalButton(button As InstructionalButton)
            Buttons.Add(button)
        End Sub

        Public Sub RefreshIndex()
            CurrentSelection = 0
        End Sub

        ''' <summary>Selecting the item hides this menu and shows the submenu.</summary>
        Public Sub BindMenuToItem(menuToBind As UIMenu, itemToBindTo As UIMenuItem)
            menuToBind.ParentMenu = Me
            Children(itemToBindTo) = menuToBind
        End Sub

        ''' <summary>Hides this menu, shows the one it was reached from, if any, and raises OnMenuClose.</summary>
        Public Sub GoBack()
            Visible = False
            If ParentMenu IsNot Nothing Then ParentMenu.Visible = True
            RaiseEvent OnMenuClose(Me)
        End Sub

        Friend Sub MoveHighlight(direction As Integer)
            If MenuItems.Count = 0 Then Return
            CurrentSelection = (CurrentSelection + direction + MenuItems.Count) Mod MenuItems.Count
            RaiseEvent OnIndexChange(Me, CurrentSelection)
        End Sub

        Friend Sub SelectItem()
            If MenuItems.Count = 0 Then Return
            Dim item = MenuItems(CurrentSelection)
            RaiseEvent OnItemSelect(Me, item, CurrentSelection)
            If Children.ContainsKey(item) Then
                Visible = False
                Children(item).Visible = True
            End If
        End Sub

        Friend Sub Draw()
            ' Nothing is rendered here, only report lines, while NativeUI draws the banner, items
            ' and buttons on screen at the offset.
            Report.Add("menu """ & Title & """ / """ & Subtitle & """ (banner " & Banner & ", offset " & Offset.X & "," & Offset.Y & ")")
            For i = 0 To MenuItems.Count - 1
                Report.Add(If(i = CurrentSelection, "  > ", "    ") & MenuItems(i).Text & If(MenuItems(i).RightLabel = "", "", "   " & MenuItems(i).RightLabel))
            Next
            If CurrentSelection < MenuItems.Count AndAlso MenuItems(CurrentSelection).Description <> "" Then Report.Add("  description: " & MenuItems(CurrentSelection).Description)
            If Buttons.Count > 0 Then Report.Add("  buttons: " & String.Join(" | ", Buttons.Select(Function(b) b.Text & " [" & b.Control.ToString() & "]")))
        End Sub
    End Class

    Public Class UIMenuItem
        Public Property Text As String
        Public Property Description As String
        Public Property RightLabel As String = ""
        Public Property SubString1 As String
        Public Property SubString2 As String
        Public Property SubInteger1 As Integer

        Public Sub New(text As String)
            Me.New(text, "")
        End Sub

        Public Sub New(text As String, description As String)
            Me.Text = text
            Me.Description = description
        End Sub

        Public Sub SetRightLabel(text As String)
            RightLabel = text
        End Sub
    End Class

    Public Class InstructionalButton
        Public ReadOnly Property Control As Control
        Public ReadOnly Property Text As String

        Public Sub New(control As Control, text As String)
            Me.Control = control
            Me.Text = text
        End Sub
    End Class

    Public Class UIResRectangle
        Public ReadOnly Property Position As Point
        Public ReadOnly Property Size As Size
        Public ReadOnly Property Color As Color

        Public Sub New(position As Point, size As Size, color As Color)
            Me.Position = position
            Me.Size = size
            Me.Color = color
        End Sub
    End Class

    Public Class Sprite
        Public ReadOnly Property TextureDict As String
        Public ReadOnly Property TextureName As String

        ''' <summary>
        ''' The position and size are dropped here, while NativeUI's Sprite keeps them as where and
        ''' how large to draw.
        ''' </summary>
        Public Sub New(textureDict As String, textureName As String, position As Point, size As Size)
            Me.TextureDict = textureDict
            Me.TextureName = textureName
        End Sub

        ''' <summary>Writes an embedded resource to a file in the temporary folder and returns its path.</summary>
        Public Shared Function WriteFileFromResources(yourAssembly As Reflection.Assembly, fullResourceName As String) As String
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), fullResourceName)
            Using input = yourAssembly.GetManifestResourceStream(fullResourceName), output = IO.File.Create(path)
                input.CopyTo(output)
            End Using
            Return path
        End Function
    End Class

    Public Class BigMessageThread
        Public Shared ReadOnly MessageInstance As New BigMessageHandler
    End Class

    Public Class BigMessageHandler
        ''' <summary>
        ''' Only a report line here, with the weapon argument ignored, while NativeUI shows the
        ''' message on screen for the given time.
        ''' </summary>
        Public Sub ShowWeaponPurchasedMessage(bigMessage As String, weaponName As String, weapon As Integer, time As Integer)
            Report.Add("big message: " & bigMessage & " / " & weaponName & " (" & time & " ms)")
        End Sub
    End Class
End Namespace

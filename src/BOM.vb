' Runs a vehicle showroom for one dealer location inside the game's script loop. At construction
' it builds a tree of menus from config files; on each tick it draws those menus, the map blip and
' the door marker, and reacts to the player's keys. Highlighting a vehicle in a list spawns a
' locked preview car, and the colour, plate and customise menus change that car live through their
' index-change and select handlers. The Dealer object holds the state these parts share: the
' preview vehicle, its name and price, the camera, TaskScriptStatus (-1 outside the shop, 0
' inside) and the TestDrive counter that OnTick advances. A purchase or test drive from the order
' menu hands the preview car to the player, and closing the root menu puts the player back at the
' shop door and clears the preview.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports INMNativeUI

''' <summary>
''' Inherits Script, so the Tick and Aborted handlers at the end of the class are raised by the
''' script host.
''' </summary>
Public Class BOM
    Inherits Script

    ''' <summary>
    ''' Every handler below reads or writes this object: VehiclePreview, SelectedVehicle,
    ''' VehicleName, VehiclePrice, the camera settings, ChangeCamera, TestDrive and TaskScriptStatus
    ''' all live on it.
    ''' </summary>
    Public Dealer As Dealer

    ''' <summary>
    ''' Root of the menu tree. Each other menu is reached by binding it to an item on a parent menu,
    ''' so each parent has to be built before its children, which is why the constructor's call
    ''' order matters.
    ''' </summary>
    Public MainMenu As UIMenu
    Public ConfirmMenu As UIMenu
    Public CustomiseMenu As UIMenu

    Public ConfirmMenu2 As UIMenu
    Public StockMenu As UIMenu
    Public CustomMenu As UIMenu
    Public ColorCategoryMenu As UIMenu
    Public PriColorMenu As UIMenu
    Public ClassicColorMenu As UIMenu
    Public MetallicColorMenu As UIMenu
    Public PearlColorMenu As UIMenu
    Public MetalColorMenu As UIMenu
    Public MatteColorMenu As UIMenu
    Public ChromeColorMenu As UIMenu
    Public PeaColorMenu As UIMenu
    Public CPriColorMenu As UIMenu
    Public ColorMenu As UIMenu
    Public ColorCategoryMenu2 As UIMenu
    Public SecColorMenu As UIMenu
    Public ClassicColorMenu2 As UIMenu
    Public MetallicColorMenu2 As UIMenu
    Public PearlColorMenu2 As UIMenu
    Public MetalColorMenu2 As UIMenu
    Public MatteColorMenu2 As UIMenu
    Public ChromeColorMenu2 As UIMenu
    Public CSecColorMenu As UIMenu

    Public PlateMenu As UIMenu

    Public STOCK As String = Resources.GetLangEntry("BTN_STOCK")
    Public CUSTOM As String = Resources.GetLangEntry("BTN_BCUSTOM")

    ''' <summary>
    ''' These items are kept as fields because each one is both added to a parent menu and passed to
    ''' BindMenuToItem as the link to its child menu, so both calls must get the very same instance.
    ''' </summary>
    Public ItemStock As New UIMenuItem(Resources.GetLangEntry("BTN_STOCK"))
    Public ItemCustom As New UIMenuItem(Resources.GetLangEntry("BTN_BCUSTOM"))
    Public ItemCustomize As New UIMenuItem(Resources.GetLangEntry("BTN_CUSTOMIZE"))
    Public ItemConfirm As New UIMenuItem(Resources.GetLangEntry("BTN_CONFIRM"))

    Public ItemColor As New UIMenuItem(Resources.GetLangEntry("BTN_COLOR_NAME"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemClassicColor As New UIMenuItem(Resources.GetLangEntry("BTN_CLASSIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' The second copy of each paint item belongs to the secondary colour menu, so the primary and
    ''' secondary menus each link their own item to their own palette submenu.
    ''' </summary>
    Public ItemClassicColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_CLASSIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetallicColor As New UIMenuItem(Resources.GetLangEntry("BTN_METALLIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetallicColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_METALLIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPearlColor As New UIMenuItem(Resources.GetLangEntry("BTN_PEARL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPearlColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_PEARL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetalColor As New UIMenuItem(Resources.GetLangEntry("BTN_METAL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetalColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_METAL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMatteColor As New UIMenuItem(Resources.GetLangEntry("BTN_MATTE_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMatteColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_MATTE_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemChromeColor As New UIMenuItem(Resources.GetLangEntry("BTN_CHROME_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemChromeColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_CHROME_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemCPriColor As New UIMenuItem(Resources.GetLangEntry("BTN_CUSTOM_PRIMARY"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemCSecColor As New UIMenuItem(Resources.GetLangEntry("BTN_CUSTOM_SECONDARY"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPriColor As New UIMenuItem(Resources.GetLangEntry("BTN_PRIMARY_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemSecColor As New UIMenuItem(Resources.GetLangEntry("BTN_SECONDARY_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPeaColor As New UIMenuItem(Resources.GetLangEntry("BTN_PEARLESCENT_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPlate As New UIMenuItem(Resources.GetLangEntry("BTN_PLATE_STYLE"), Resources.GetLangEntry("BTN_COLOR_DESC"))

    ''' <summary>
    ''' Paths are rooted at the game's startup folder. Each palette file is read twice in the
    ''' constructor, once for the primary menu and once for the secondary menu, and custom_color.cfg
    ''' is read once for each of the two custom colour menus.
    ''' </summary>
    Public StockFile As String = Application.StartupPath & "\scripts\CarDealership\Vehicles\BennysOriginalMotorWorks\stock.cfg"
    Public CustomFile As String = Application.StartupPath & "\scripts\CarDealership\Vehicles\BennysOriginalMotorWorks\custom.cfg"
    Public CustomColour As String = Application.StartupPath & "\scripts\CarDealership\Customization\custom_color.cfg"
    Public ClassicColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\classic_color.cfg"
    Public MetallicColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\metallic_color.cfg"
    Public PearlColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\pearl_color.cfg"
    Public MetalColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\metal_color.cfg"
    Public MatteColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\matte_color.cfg"
    Public ChromeColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\chrome_color.cfg"
    Public PearlescentColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\pearlescent_color.cfg"
    Public Plate As String = Application.StartupPath & "\scripts\CarDealership\Customization\plate.cfg"

    ''' <summary>
    ''' Shared, so every menu built by this class goes into the one pool that OnTick processes each
    ''' frame. A menu left out of it would never draw or take input.
    ''' </summary>
    Public Shared _menuPool As MenuPool

    Public Sub New()

        ' The Dealer is created with a localised name, a first position, a blip sprite and colour,
        ' and a second position. The camera, player and test-drive positions are set on it just
        ' after.
        Me.Dealer = New Dealer(Resources.GetLangEntry("BENNYS_ORIGINAL_MOTORWORKS"), New Vector3(-210.481F, -1344.96F, 30.08988F), BlipSprite.PersonalVehicleCar, BlipColor.Yellow, New Vector3(-211.7965F, -1324.292F, 30.37405F))
        Me.Dealer.Blip.Scale = 1.2F
        Me.Dealer.CameraPos = New Vector3(-208.7327F, -1318.862F, 31.82229F)
        Me.Dealer.CameraRot = New Vector3(-12.98784F, 0.0F, 151.3585F)
        Me.Dealer.CameraFOV = 50.0F
        ' Position and heading the player is moved to when the showroom opens or a test drive
        ' ends. TestDrivePos is where the car is placed for both a test drive and a purchase.
        Me.Dealer.PlayerPos = New Vector3(-205.5433, -1309.726, 30.29437)
        Me.Dealer.PlayerHeading = 356.9068
        Me.Dealer.TestDrivePos = New Vector3(-220.9305, -1305.732, 30.83902)

        ' The pool must exist before any Read method runs, since each of them adds its menu to it.
        _menuPool = New MenuPool

        ' Call order is required. ReadMainMenu must run before ReadVehicles, because each list
        ' binds to MainMenu. ReadConfirm must run before ReadCustomize, which binds to
        ' ConfirmMenu. ReadCustomize must run before ReadColorCategory and ReadPlate,
        ' ReadColorCategory before the primary, secondary and custom colour menus, and those
        ' before their palette submenus. A child read before its parent exists would fail on a
        ' Nothing parent field.
        ReadMainMenu()
        ' StockMenu and CustomMenu are passed ByRef, so these fields end up holding the menus
        ' created inside ReadVehicles.
        ReadVehicles(StockFile, StockMenu, "~y~" & Resources.GetLangEntry("BTN_STOCK").ToUpper, ItemStock)
        ReadVehicles(CustomFile, CustomMenu, "~y~" & Resources.GetLangEntry("BTN_BCUSTOM").ToUpper, ItemCustom)

        ReadConfirm()
        ReadCustomize()
        ReadColorCategory()
        ReadPlate()
        ReadColorPrimary()
        ReadColorSecondary()

        ReadCustomPrimaryColor()
        ReadCustomSecondaryColor()

        ' Each of the six palette files becomes a submenu of PriColorMenu, linked through the item
        ' passed last. ReadPearlescentColor adds a seventh submenu that has no secondary twin.
        ReadColorsPrimary(ClassicColor, ClassicColorMenu, "~y~" & Resources.GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor)
        ReadColorsPrimary(MetallicColor, MetallicColorMenu, "~y~" & Resources.GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor)
        ReadColorsPrimary(PearlColor, PearlColorMenu, "~y~" & Resources.GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor)
        ReadColorsPrimary(MetalColor, MetalColorMenu, "~y~" & Resources.GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor)
        ReadColorsPrimary(MatteColor, MatteColorMenu, "~y~" & Resources.GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor)
        ReadColorsPrimary(ChromeColor, ChromeColorMenu, "~y~" & Resources.GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor)
        ReadPearlescentColor()

        ' The same six files again, this time placed under SecColorMenu with the second set of
        ' items and SecColorChangeHandler. No pearlescent list is built for the secondary paint.
        ReadColorsSecondary(ClassicColor, ClassicColorMenu2, "~y~" & Resources.GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor2)
        ReadColorsSecondary(MetallicColor, MetallicColorMenu2, "~y~" & Resources.GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor2)
        ReadColorsSecondary(PearlColor, PearlColorMenu2, "~y~" & Resources.GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor2)
        ReadColorsSecondary(MetalColor, MetalColorMenu2, "~y~" & Resources.GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor2)
        ReadColorsSecondary(MatteColor, MatteColorMenu2, "~y~" & Resources.GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor2)
        ReadColorsSecondary(ChromeColor, ChromeColorMenu2, "~y~" & Resources.GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor2)
    End Sub

    ''' <summary>
    ''' Builds the root category menu with the stock and custom entries. Closing it runs
    ''' MenuCloseHandler, which ends the shop visit.
    ''' </summary>
    Sub ReadMainMenu()

        ' When RemoveImg is True the banner is the shop title texture sprite. Otherwise the menu
        ' is created with a -107 vertical offset and gets the Rectangle banner. Every Read method
        ' repeats this same choice.
        If My.Settings.RemoveImg = True Then
            MainMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("CATEGORY"))
            MainMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            MainMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("CATEGORY"), New Point(0, -107))
            MainMenu.SetBannerType(Rectangle)
        End If


        _menuPool.Add(MainMenu)

        MainMenu.AddItem(ItemStock)
        MainMenu.AddItem(ItemCustom)

        ' Puts the selection back on the first item after the items have been added.
        MainMenu.RefreshIndex()
        AddHandler MainMenu.OnMenuClose, AddressOf MenuCloseHandler
    End Sub

    ''' <summary>
    ''' Builds one vehicle list from a config file, one item per entry. MenuCategory is passed
    ''' ByRef, so the menu built here is also the field passed in.
    ''' </summary>
    Sub ReadVehicles(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)
        ' Reader loads the rows of File using the Parameters column list. Each row is then indexed
        ' below by column name: price, make, gxt and model.
        Dim Reader As New Reader(File, Parameters)

        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            MenuCategory = New UIMenu("", Subtitle, New Point(0, -107))
            MenuCategory.SetBannerType(Rectangle)
        End If
        _menuPool.Add(MenuCategory)
        ' The five instructional buttons advertise the rotate, door and camera keys that OnTick
        ' handles while the player is in the shop.
        MenuCategory.AddInstructionalButton(BtnRotLeft)
        MenuCategory.AddInstructionalButton(BtnRotRight)
        MenuCategory.AddInstructionalButton(BtnOpenDoor)
        MenuCategory.AddInstructionalButton(BtnCloseDoor)
        MenuCategory.AddInstructionalButton(BtnChangeCam)

        ' An empty file gives a Count of 0, so the loop does not run and the list is still bound,
        ' with no items.
        For C As Integer = 0 To Reader.Count - 1
            ' Dealer.Price is overwritten on each row and used here only for the label, so after
            ' the loop it holds the last row's price.
            Me.Dealer.Price = CInt(Reader(C).Item("price"))
            Dim VehicleItem As New UIMenuItem(GTA.Game.GetGXTEntry(Reader(C).Item("make")) + " " + GTA.Game.GetGXTEntry(Reader(C).Item("gxt")))
            MenuCategory.AddItem(VehicleItem)
            With VehicleItem
                ' The format groups thousands, so a price of 1250000 shows as $1,250,000.
                .SetRightLabel("$" & Me.Dealer.Price.ToString("###,###"))
                ' The item carries its data in spare fields. SubString1 holds the model name
                ' passed to CreateVehicle, SubInteger1 the price copied into VehiclePrice, and
                ' SubString2 the display name stored as SelectedVehicle and shown in the purchase
                ' message.
                .SubString1 = Reader(C).Item("model")
                ' CInt throws on a non-numeric price. Nothing here catches it, so a bad row stops
                ' the constructor.
                .SubInteger1 = CInt(Reader(C).Item("price"))
                .SubString2 = GTA.Game.GetGXTEntry(Reader(C).Item("make")) + " " + GTA.Game.GetGXTEntry(Reader(C).Item("gxt"))

                ' When the looked-up make text contains NULL, both the item text and SubString2
                ' fall back to the model label alone instead of "make model".
                If .Text.Contains("NULL") = True Then
                    .Text = GTA.Game.GetGXTEntry(Reader(C).Item("gxt"))
                    .SubString2 = GTA.Game.GetGXTEntry(Reader(C).Item("gxt"))
                End If
            End With
        Next

        MenuCategory.RefreshIndex()
        ' Links the finished list to its entry in the root menu.
        MainMenu.BindMenuToItem(MenuCategory, MenuItem)
        ' A select goes to VehicleSelectHandler, and every cursor move goes to
        ' VehicleChangeHandler, which respawns the preview car.
        AddHandler MenuCategory.OnItemSelect, AddressOf VehicleSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf VehicleChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the customise menu reached from the order menu. It offers colours, a fixed upgrade
    ''' package, plate text and plate style.
    ''' </summary>
    Sub ReadCustomize()

        If My.Settings.RemoveImg = True Then
            CustomiseMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_CUSTOMIZE").ToUpper)
            CustomiseMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            CustomiseMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_CUSTOMIZE").ToUpper, New Point(0, -107))
            CustomiseMenu.SetBannerType(Rectangle)
        End If


        _menuPool.Add(CustomiseMenu)
        CustomiseMenu.AddInstructionalButton(BtnRotLeft)
        CustomiseMenu.AddInstructionalButton(BtnRotRight)
        CustomiseMenu.AddInstructionalButton(BtnOpenDoor)
        CustomiseMenu.AddInstructionalButton(BtnCloseDoor)
        CustomiseMenu.AddInstructionalButton(BtnChangeCam)


        CustomiseMenu.AddItem(ItemColor)
        ' The upgrade and plate-number items are created inline. ItemSelectHandler recognises them
        ' only by their localised text, not by reference.
        CustomiseMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_UPGRADE_NAME"), Resources.GetLangEntry("BTN_UPGRADE_DESC")))
        CustomiseMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_PLATE_NUMBER_NAME"), Resources.GetLangEntry("BTN_PLATE_NUMBER_DESC")))
        CustomiseMenu.AddItem(ItemPlate)
        CustomiseMenu.RefreshIndex()
        ' Binding to ConfirmMenu needs ReadConfirm to have run first.
        ConfirmMenu.BindMenuToItem(CustomiseMenu, ItemCustomize)

        ' Shares ItemSelectHandler with ConfirmMenu, and that handler tells the two menus' items
        ' apart only by their text.
        AddHandler CustomiseMenu.OnItemSelect, AddressOf ItemSelectHandler
    End Sub

    ''' <summary>
    ''' Colour hub under the customise menu, linking to the primary, secondary, custom primary and
    ''' custom secondary menus. It has no select or index handler of its own, so its items only open
    ''' their child menus.
    ''' </summary>
    Sub ReadColorCategory()

        If My.Settings.RemoveImg = True Then
            ColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_COLOR_NAME").ToUpper)
            ColorMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            ColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_COLOR_NAME").ToUpper, New Point(0, -107))
            ColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(ColorMenu)
        ColorMenu.AddInstructionalButton(BtnRotLeft)
        ColorMenu.AddInstructionalButton(BtnRotRight)
        ColorMenu.AddInstructionalButton(BtnOpenDoor)
        ColorMenu.AddInstructionalButton(BtnCloseDoor)
        ColorMenu.AddInstructionalButton(BtnChangeCam)

        ColorMenu.AddItem(ItemPriColor)
        ColorMenu.AddItem(ItemSecColor)
        ColorMenu.AddItem(ItemCPriColor)
        ColorMenu.AddItem(ItemCSecColor)
        ColorMenu.RefreshIndex()
        CustomiseMenu.BindMenuToItem(ColorMenu, ItemColor)
    End Sub

    ''' <summary>
    ''' Builds the RGB colour list for the custom primary paint from custom_color.cfg.
    ''' </summary>
    Sub ReadCustomPrimaryColor()

        ' ParaCColors is the column list for this file. Each row supplies name, red, green and
        ' blue.
        Dim Reader As New Reader(CustomColour, ParaCColors)

        If My.Settings.RemoveImg = True Then
            CPriColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper)
            CPriColorMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            CPriColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper, New Point(0, -107))
            CPriColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CPriColorMenu)
        CPriColorMenu.AddInstructionalButton(BtnRotLeft)
        CPriColorMenu.AddInstructionalButton(BtnRotRight)
        CPriColorMenu.AddInstructionalButton(BtnOpenDoor)
        CPriColorMenu.AddInstructionalButton(BtnCloseDoor)
        CPriColorMenu.AddInstructionalButton(BtnChangeCam)

        For C As Integer = 0 To Reader.Count - 1
            Dim ColorItem As New UIMenuItem(Reader(C).Item("name"))
            CPriColorMenu.AddItem(ColorItem)
            With ColorItem
                ' The three channels are spread over spare fields: red in SubInteger1, green as
                ' text in SubString2 and blue as text in SubString1. CPriColorChangeHandler turns
                ' them back into numbers, so a row with red 200, green 30 and blue 60 becomes
                ' Color.FromArgb(255, 200, 30, 60). Only red is converted at load, so a
                ' non-numeric red stops loading, while a bad green or blue fails later inside the
                ' handler's Try.
                .SubInteger1 = CInt(Reader(C).Item("red"))
                .SubString2 = Reader(C).Item("green")
                .SubString1 = Reader(C).Item("blue")
            End With
        Next

        CPriColorMenu.RefreshIndex()
        ColorMenu.BindMenuToItem(CPriColorMenu, ItemCPriColor)
        ' A select only goes back a level, through ColorSelectHandler. The paint was already
        ' applied when the cursor moved onto the row.
        AddHandler CPriColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler CPriColorMenu.OnIndexChange, AddressOf CPriColorChangeHandler
    End Sub

    Sub ReadCustomSecondaryColor()
        ' Reads the same file again to build a second, independent list with the same item layout
        ' for the secondary custom paint.
        Dim Reader As New Reader(CustomColour, ParaCColors)

        If My.Settings.RemoveImg = True Then
            CSecColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper)
            CSecColorMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            CSecColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper, New Point(0, -107))
            CSecColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CSecColorMenu)
        CSecColorMenu.AddInstructionalButton(BtnRotLeft)
        CSecColorMenu.AddInstructionalButton(BtnRotRight)
        CSecColorMenu.AddInstructionalButton(BtnOpenDoor)
        CSecColorMenu.AddInstructionalButton(BtnCloseDoor)
        CSecColorMenu.AddInstructionalButton(BtnChangeCam)

        For C As Integer = 0 To Reader.Count - 1
            Dim ColorItem As New UIMenuItem(Reader(C).Item("name"))
            CSecColorMenu.AddItem(ColorItem)
            With ColorItem
                .SubInteger1 = CInt(Reader(C).Item("red"))
                .SubString2 = Reader(C).Item("green")
                .SubString1 = Reader(C).Item("blue")
            End With
        Next

        CSecColorMenu.RefreshIndex()
        ' Needs ColorMenu, so ReadColorCategory must run before this.
        ColorMenu.BindMenuToItem(CSecColorMenu, ItemCSecColor)
        AddHandler CSecColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler CSecColorMenu.OnIndexChange, AddressOf CSecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the primary paint menu with one entry per palette type plus pearlescent. The palette
    ''' submenus are attached to these items later, by ReadColorsPrimary and ReadPearlescentColor.
    ''' </summary>
    Sub ReadColorPrimary()

        If My.Settings.RemoveImg = True Then
            PriColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_PRIMARY_COLOR").ToUpper)
            PriColorMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            PriColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_PRIMARY_COLOR").ToUpper, New Point(0, -107))
            PriColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PriColorMenu)
        PriColorMenu.AddInstructionalButton(BtnRotLeft)
        PriColorMenu.AddInstructionalButton(BtnRotRight)
        PriColorMenu.AddInstructionalButton(BtnOpenDoor)
        PriColorMenu.AddInstructionalButton(BtnCloseDoor)
        PriColorMenu.AddInstructionalButton(BtnChangeCam)

        PriColorMenu.AddItem(ItemClassicColor)
        PriColorMenu.AddItem(ItemMetallicColor)
        PriColorMenu.AddItem(ItemPearlColor)
        PriColorMenu.AddItem(ItemMatteColor)
        PriColorMenu.AddItem(ItemMetalColor)
        PriColorMenu.AddItem(ItemChromeColor)
        ' Only the primary menu carries a pearlescent entry.
        PriColorMenu.AddItem(ItemPeaColor)
        PriColorMenu.RefreshIndex()
        ColorMenu.BindMenuToItem(PriColorMenu, ItemPriColor)

    End Sub

    ''' <summary>
    ''' Builds the secondary paint menu from the second set of palette items, with no pearlescent
    ''' entry.
    ''' </summary>
    Sub ReadColorSecondary()

        If My.Settings.RemoveImg = True Then
            SecColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_SECONDARY_COLOR").ToUpper)
            SecColorMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            SecColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_SECONDARY_COLOR").ToUpper, New Point(0, -107))
            SecColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(SecColorMenu)
        SecColorMenu.AddInstructionalButton(BtnRotLeft)
        SecColorMenu.AddInstructionalButton(BtnRotRight)
        SecColorMenu.AddInstructionalButton(BtnOpenDoor)
        SecColorMenu.AddInstructionalButton(BtnCloseDoor)
        SecColorMenu.AddInstructionalButton(BtnChangeCam)

        SecColorMenu.AddItem(ItemClassicColor2)
        SecColorMenu.AddItem(ItemMetallicColor2)
        SecColorMenu.AddItem(ItemPearlColor2)
        SecColorMenu.AddItem(ItemMatteColor2)
        SecColorMenu.AddItem(ItemMetalColor2)
        SecColorMenu.AddItem(ItemChromeColor2)
        SecColorMenu.RefreshIndex()
        ColorMenu.BindMenuToItem(SecColorMenu, ItemSecColor)

    End Sub

    ''' <summary>
    ''' Builds one palette list for the primary paint from a colour file and binds it under
    ''' PriColorMenu to the given item. Like ReadVehicles, it assigns the field passed ByRef.
    ''' </summary>
    Sub ReadColorsPrimary(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)
        ' ParaColors is the column list here. Rows give name, code and type, and CInt throws on a
        ' non-numeric code.
        Dim Reader As New Reader(File, ParaColors)

        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            MenuCategory = New UIMenu("", Subtitle, New Point(0, -107))
            MenuCategory.SetBannerType(Rectangle)
        End If

        _menuPool.Add(MenuCategory)
        MenuCategory.AddInstructionalButton(BtnRotLeft)
        MenuCategory.AddInstructionalButton(BtnRotRight)
        MenuCategory.AddInstructionalButton(BtnOpenDoor)
        MenuCategory.AddInstructionalButton(BtnCloseDoor)
        MenuCategory.AddInstructionalButton(BtnChangeCam)

        For C As Integer = 0 To Reader.Count - 1
            Dim ColorItem As New UIMenuItem(Reader(C).Item("name"))
            MenuCategory.AddItem(ColorItem)
            With ColorItem
                ' SubInteger1 holds the paint code, used as the VehicleColor. SubString2
                ' holds the type, and "1" makes the pearlescent colour follow the primary.
                .SubInteger1 = CInt(Reader(C).Item("code"))
                .SubString2 = Reader(C).Item("type")
            End With
        Next

        MenuCategory.RefreshIndex()
        PriColorMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler
        ' Each cursor move repaints the preview at once, so the player sees a colour before
        ' choosing it.
        AddHandler MenuCategory.OnIndexChange, AddressOf PriColorChangeHandler
    End Sub

    ''' <summary>
    ''' Same layout as ReadColorsPrimary, but the list sits under SecColorMenu and a cursor move
    ''' changes only the secondary paint. The type column is stored but SecColorChangeHandler does
    ''' not read it.
    ''' </summary>
    Sub ReadColorsSecondary(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)
        Dim Reader As New Reader(File, ParaColors)

        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            MenuCategory = New UIMenu("", Subtitle, New Point(0, -107))
            MenuCategory.SetBannerType(Rectangle)
        End If

        _menuPool.Add(MenuCategory)
        MenuCategory.AddInstructionalButton(BtnRotLeft)
        MenuCategory.AddInstructionalButton(BtnRotRight)
        MenuCategory.AddInstructionalButton(BtnOpenDoor)
        MenuCategory.AddInstructionalButton(BtnCloseDoor)
        MenuCategory.AddInstructionalButton(BtnChangeCam)

        For C As Integer = 0 To Reader.Count - 1
            Dim ColorItem As New UIMenuItem(Reader(C).Item("name"))
            MenuCategory.AddItem(ColorItem)
            With ColorItem
                .SubInteger1 = CInt(Reader(C).Item("code"))
                .SubString2 = Reader(C).Item("type")
            End With
        Next

        MenuCategory.RefreshIndex()
        ' Needs SecColorMenu, so ReadColorSecondary must run first.
        SecColorMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf SecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the pearlescent palette under PriColorMenu. PeaColorChangeHandler sets only
    ''' PearlescentColor and ignores the type column.
    ''' </summary>
    Sub ReadPearlescentColor()
        Dim Reader As New Reader(PearlescentColor, ParaColors)

        If My.Settings.RemoveImg = True Then
            PeaColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper)
            PeaColorMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            PeaColorMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper, New Point(0, -107))
            PeaColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PeaColorMenu)
        PeaColorMenu.AddInstructionalButton(BtnRotLeft)
        PeaColorMenu.AddInstructionalButton(BtnRotRight)
        PeaColorMenu.AddInstructionalButton(BtnOpenDoor)
        PeaColorMenu.AddInstructionalButton(BtnCloseDoor)
        PeaColorMenu.AddInstructionalButton(BtnChangeCam)

        For C As Integer = 0 To Reader.Count - 1
            Dim ColorItem As New UIMenuItem(Reader(C).Item("name"))
            PeaColorMenu.AddItem(ColorItem)
            With ColorItem
                .SubInteger1 = CInt(Reader(C).Item("code"))
                .SubString2 = Reader(C).Item("type")
            End With
        Next

        PeaColorMenu.RefreshIndex()
        PriColorMenu.BindMenuToItem(PeaColorMenu, ItemPeaColor)
        AddHandler PeaColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler PeaColorMenu.OnIndexChange, AddressOf PeaColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the plate style list under the customise menu.
    ''' </summary>
    Sub ReadPlate()
        Dim Reader As New Reader(Plate, ParaPlates)

        If My.Settings.RemoveImg = True Then
            PlateMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_PLATE_STYLE").ToUpper)
            PlateMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            PlateMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("BTN_PLATE_STYLE").ToUpper, New Point(0, -107))
            PlateMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PlateMenu)

        PlateMenu.AddInstructionalButton(BtnRotLeft)
        PlateMenu.AddInstructionalButton(BtnRotRight)
        PlateMenu.AddInstructionalButton(BtnOpenDoor)
        PlateMenu.AddInstructionalButton(BtnCloseDoor)
        PlateMenu.AddInstructionalButton(BtnChangeCam)

        For C As Integer = 0 To Reader.Count - 1
            Dim PlateItem As New UIMenuItem(Reader(C).Item("name"))
            PlateMenu.AddItem(PlateItem)
            With PlateItem
                .SubString2 = Reader(C).Item("name")
                ' SubInteger1 keeps the index column, which PlateItemChangeHandler passes
                ' unchanged to SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX. SubString2 copies the name,
                ' but no handler in this class reads it.
                .SubInteger1 = CInt(Reader(C).Item("index"))
            End With
        Next

        PlateMenu.RefreshIndex()
        CustomiseMenu.BindMenuToItem(PlateMenu, ItemPlate)

        ' ColorSelectHandler is reused for plates, so selecting a style just returns to the
        ' customise menu with the style already applied.
        AddHandler PlateMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler PlateMenu.OnIndexChange, AddressOf PlateItemChangeHandler
    End Sub


    ''' <summary>
    ''' Builds the purchase-order menu that VehicleSelectHandler opens. Its items are customise,
    ''' test drive and confirm.
    ''' </summary>
    Sub ReadConfirm()

        If My.Settings.RemoveImg = True Then
            ConfirmMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("PURCHASE_ORDER"))
            ConfirmMenu.SetBannerType(New Sprite("shopui_title_supermod", "shopui_title_supermod", New Point(), New Size()))
        Else
            ConfirmMenu = New UIMenu("", "~y~" & Resources.GetLangEntry("PURCHASE_ORDER"), New Point(0, -107))
            ConfirmMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(ConfirmMenu)

        ConfirmMenu.AddInstructionalButton(BtnRotLeft)
        ConfirmMenu.AddInstructionalButton(BtnRotRight)
        ConfirmMenu.AddInstructionalButton(BtnOpenDoor)
        ConfirmMenu.AddInstructionalButton(BtnCloseDoor)
        ConfirmMenu.AddInstructionalButton(BtnChangeCam)

        ' ItemCustomize has to be in this menu before ReadCustomize binds CustomiseMenu to it.
        ConfirmMenu.AddItem(ItemCustomize)
        ConfirmMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_TEST_DRIVE")))
        ' A fresh item is added here rather than ItemConfirm. ItemSelectHandler matches on the
        ' BTN_CONFIRM text either way.
        ConfirmMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_CONFIRM")))
        ConfirmMenu.RefreshIndex()

        ' Closing the order menu goes back to the categories through ConfirmCloseHandler, not to
        ' the vehicle list it came from.
        AddHandler ConfirmMenu.OnMenuClose, AddressOf ConfirmCloseHandler
        AddHandler ConfirmMenu.OnItemSelect, AddressOf ItemSelectHandler

    End Sub

    ''' <summary>
    ''' Runs when the root menu closes and ends the visit: it moves the player out, saves the last
    ''' vehicle, clears the preview and cameras, and rewinds the menus.
    ''' </summary>
    Public Sub MenuCloseHandler(ByVal sender As UIMenu)
        Try
            Game.Player.Character.Position = Dealer.ShopDoorVector

            ' Writes the last previewed hash and name into config.cfg. The next entry in OnTick
            ' uses the matching My.Settings values to respawn that same car.
            CFGread.WriteCfgValue("bomLastVehHash", My.Settings.bom_LastVehHash, ".\Scripts\CarDealership\config.cfg")
            CFGread.WriteCfgValue("bomLastVehName", My.Settings.bom_LastVehName, ".\Scripts\CarDealership\config.cfg")

            ' -1 brings back the enter prompt and the Context key check in OnTick, and switches
            ' off the showroom controls, which all require 0.
            Me.Dealer.TaskScriptStatus = -1

            ' The preview is deleted only while SelectedVehicle is set. After a purchase both are
            ' cleared, so the car the player bought is left alone.
            If Not Me.Dealer.SelectedVehicle Is Nothing Then
                Me.Dealer.SelectedVehicle = Nothing
                Me.Dealer.VehiclePreview.Delete()
            End If

            ' Removes the showroom camera and returns rendering to the gameplay camera.
            World.DestroyAllCameras()
            World.RenderingCamera = Nothing
            HideHud = False
            Me.Dealer.VehicleName = Nothing
            Me.Dealer.ShowVehicleName = False

            ' Rewinds every list to its first item so the next visit starts at the top. If any
            ' step above throws, the remaining steps are skipped and the error is logged.
            StockMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            CustomMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            MainMenu.RefreshIndex()
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Reopens MainMenu as the order menu closes, so the player lands back at the categories
    ''' instead of leaving the shop. The preview car stays as it is.
    ''' </summary>
    Public Sub ConfirmCloseHandler(ByVal sender As UIMenu)
        Try

            MainMenu.Visible = True
            CustomiseMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            StockMenu.RefreshIndex()
            CustomMenu.RefreshIndex()
            MainMenu.RefreshIndex()
        Catch ex As Exception
            Logger.Log(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Selecting the row whose text already equals VehicleName opens the order menu at that price.
    ''' Because VehicleChangeHandler sets VehicleName on every cursor move, selecting a row reached
    ''' by moving the cursor goes straight to the order step, while any other select first previews
    ''' that row.
    ''' </summary>
    Public Sub VehicleSelectHandler(ByVal sender As UIMenu, ByVal selectedItem As UIMenuItem, ByVal index As Integer)
        If selectedItem.Text = Me.Dealer.VehicleName Then
            sender.Visible = False
            ConfirmMenu.Visible = True
            Me.Dealer.VehiclePrice = selectedItem.SubInteger1
            Me.Dealer.VehicleName = selectedItem.Text
            Me.Dealer.ShowVehicleName = True
        Else
            ' This preview branch spawns the car the same way VehicleChangeHandler does, except
            ' that primary and secondary each get their own random paint.
            Me.Dealer.SelectedVehicle = selectedItem.SubString2

            ' Any existing preview is deleted before the respawn, so only one preview car stands
            ' at the spot.
            If Me.Dealer.VehiclePreview = Nothing Then
                Me.Dealer.VehiclePreview = CreateVehicle(selectedItem.SubString1, Me.Dealer.VehiclePreviewPos, 6.122209)
            Else
                Me.Dealer.VehiclePreview.Delete()
                Me.Dealer.VehiclePreview = CreateVehicle(selectedItem.SubString1, Me.Dealer.VehiclePreviewPos, 6.122209)
            End If

            ' Random.Next(0, 160) yields 0 to 159, since the upper bound is excluded.
            Dim Rand As New Random

            Me.Dealer.VehiclePreview.PrimaryColor = Rand.Next(0, 160)
            Me.Dealer.VehiclePreview.SecondaryColor = Rand.Next(0, 160)
            Me.Dealer.VehiclePreview.PearlescentColor = Rand.Next(0, 160)
            Me.Dealer.VehicleName = sender.MenuItems(index).Text
            Me.Dealer.ShowVehicleName = True
            ' Radius holds the current heading shared with the spin and rotate code, so a new car
            ' keeps the showroom angle.
            Me.Dealer.VehiclePreview.Rotation = New Vector3(0.0, 0.0, Radius)
            Me.Dealer.VehiclePreview.IsDriveable = False
            Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Me.Dealer.VehiclePreview.DirtLevel = 0.0F
            Me.Dealer.VehiclePrice = selectedItem.SubInteger1
            ' Saved so the next shop entry can respawn this model. MenuCloseHandler also copies
            ' both values into config.cfg.
            My.Settings.bom_LastVehHash = Me.Dealer.VehiclePreview.Model.Hash
            My.Settings.bom_LastVehName = Me.Dealer.VehicleName
            My.Settings.Save()

        End If
    End Sub

    ''' <summary>
    ''' Runs on every cursor move in a vehicle list and replaces the preview with the highlighted
    ''' model.
    ''' </summary>
    Public Sub VehicleChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try

            Me.Dealer.SelectedVehicle = sender.MenuItems(index).SubString2

            If Me.Dealer.VehiclePreview = Nothing Then

                Me.Dealer.VehiclePreview = CreateVehicle(sender.MenuItems(index).SubString1, Me.Dealer.VehiclePreviewPos, 6.122209)
            Else
                Me.Dealer.VehiclePreview.Delete()
                Me.Dealer.VehiclePreview = CreateVehicle(sender.MenuItems(index).SubString1, Me.Dealer.VehiclePreviewPos, 6.122209)
            End If

            Dim Rand As New Random
            ' One random value is used for both primary and secondary, so the car gets a single
            ' body colour. Pearlescent, trim and dashboard each draw their own value.
            Dim RandInt As Integer = Rand.Next(0, 160)

            Me.Dealer.VehiclePreview.PrimaryColor = RandInt
            Me.Dealer.VehiclePreview.SecondaryColor = RandInt
            Me.Dealer.VehiclePreview.PearlescentColor = Rand.Next(0, 160)
            Me.Dealer.VehiclePreview.TrimColor = Rand.Next(0, 160)
            Me.Dealer.VehiclePreview.DashboardColor = Rand.Next(0, 160)
            Me.Dealer.VehicleName = sender.MenuItems(index).Text
            Me.Dealer.ShowVehicleName = True
            Me.Dealer.VehiclePreview.Rotation = New Vector3(0.0, 0.0, Radius)
            Me.Dealer.VehiclePreview.IsDriveable = False
            Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Me.Dealer.VehiclePreview.DirtLevel = 0.0F
            ' The price comes from the highlighted row, so the confirm step charges for the car on
            ' screen.
            Me.Dealer.VehiclePrice = sender.MenuItems(index).SubInteger1
            My.Settings.bom_LastVehHash = Me.Dealer.VehiclePreview.Model.Hash
            My.Settings.bom_LastVehName = Me.Dealer.VehicleName
            My.Settings.Save()
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the palette, custom colour and plate menus. The choice was already applied on the
    ''' cursor move, so select only goes back a level and stops the preview's engine.
    ''' </summary>
    Public Sub ColorSelectHandler(ByVal sender As UIMenu, ByVal selectedItem As UIMenuItem, ByVal index As Integer)
        sender.GoBack()
        Me.Dealer.VehiclePreview.EngineRunning = False
    End Sub

    ''' <summary>
    ''' Applies a palette code as the primary paint as the cursor moves.
    ''' </summary>
    Public Sub PriColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            ' With RemoveColor on, any custom RGB paint is cleared first so that the palette
            ' colour shows instead of an earlier custom one.
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR, Me.Dealer.VehiclePreview)
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR, Me.Dealer.VehiclePreview)
            End If

            If sender.MenuItems.Item(index).SubString2 = "1" Then
                Me.Dealer.VehiclePreview.PrimaryColor = sender.MenuItems.Item(index).SubInteger1
                Me.Dealer.VehiclePreview.PearlescentColor = sender.MenuItems.Item(index).SubInteger1
            Else
                Me.Dealer.VehiclePreview.PrimaryColor = sender.MenuItems.Item(index).SubInteger1
            End If
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a palette code to the secondary paint only, after the same optional clearing of
    ''' custom paint.
    ''' </summary>
    Public Sub SecColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR, Me.Dealer.VehiclePreview)
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR, Me.Dealer.VehiclePreview)
            End If

            Me.Dealer.VehiclePreview.SecondaryColor = sender.MenuItems.Item(index).SubInteger1
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    Public Sub PeaColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            ' Only the pearlescent layer changes. Primary and secondary keep whatever the other
            ' menus set.
            Me.Dealer.VehiclePreview.PearlescentColor = sender.MenuItems.Item(index).SubInteger1
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    Public Sub PlateItemChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            ' The row's index is passed straight to the game, so the plate file must hold indices
            ' the game accepts.
            Native.Function.Call(Hash.SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX, Dealer.VehiclePreview, sender.MenuItems.Item(index).SubInteger1)
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    Public Sub CPriColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            ' With RemoveColor on, both palette colours are reset to 0 before the custom RGB paint
            ' goes on.
            If My.Settings.RemoveColor = True Then Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Me.Dealer.VehiclePreview, 0, 0)
            ' Builds an opaque colour from the three stored channels. A non-numeric green or blue
            ' text makes CInt throw; the Catch logs it and the custom colour is not set.
            Me.Dealer.VehiclePreview.CustomPrimaryColor = System.Drawing.Color.FromArgb(255, sender.MenuItems.Item(index).SubInteger1, CInt(sender.MenuItems.Item(index).SubString2), CInt(sender.MenuItems.Item(index).SubString1))
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    Public Sub CSecColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            ' Same reset and RGB rebuild as the custom primary handler, applied to the secondary
            ' paint.
            If My.Settings.RemoveColor = True Then Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Me.Dealer.VehiclePreview, 0, 0)
            Me.Dealer.VehiclePreview.CustomSecondaryColor = System.Drawing.Color.FromArgb(255, sender.MenuItems.Item(index).SubInteger1, CInt(sender.MenuItems.Item(index).SubString2), CInt(sender.MenuItems.Item(index).SubString1))
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both ConfirmMenu and CustomiseMenu. Items are matched by their localised text, so
    ''' two items sharing the same text would run the same branch.
    ''' </summary>
    Public Sub ItemSelectHandler(ByVal sender As UIMenu, ByVal selectedItem As UIMenuItem, ByVal index As Integer)
        Try
            If selectedItem.Text = Resources.GetLangEntry("BTN_CONFIRM") Then
                ' Cash must cover the price. A player holding exactly the price can buy.
                If PlayerCash >= Me.Dealer.VehiclePrice Then
                    ' Fades out and waits 1000 ms so the screen is black before the car, camera
                    ' and player are moved.
                    Game.FadeScreenOut(500)
                    Script.Wait(1000)
                    ' Money is set from PlayerCash minus the price. For example, 100000 in cash
                    ' and a price of 80000 leaves 20000.
                    GamePlayer.Money = PlayerCash - Me.Dealer.VehiclePrice
                    ConfirmMenu.Visible = False
                    World.DestroyAllCameras()
                    World.RenderingCamera = Nothing
                    ' The preview becomes the player's car: it is made drivable, unlocked, has its
                    ' doors shut, is moved to TestDrivePos, and the player is warped into the
                    ' driver seat (-1).
                    Me.Dealer.VehiclePreview.IsDriveable = True
                    Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked
                    Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Me.Dealer.VehiclePreview, False)
                    Me.Dealer.VehiclePreview.Position = Me.Dealer.TestDrivePos
                    Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Me.Dealer.VehiclePreview, -1)
                    ' Hands the car to the game's normal cleanup and drops the reference. Delete
                    ' calls in this class only act through VehiclePreview, so the bought car is
                    ' kept and the next entry spawns a fresh preview.
                    Me.Dealer.VehiclePreview.MarkAsNoLongerNeeded()
                    Me.Dealer.VehiclePreview = Nothing
                    HideHud = False
                    Script.Wait(500)
                    Game.FadeScreenIn(500)
                    Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PROPERTY_PURCHASE", "HUD_AWARDS", False)
                    ' Uses SelectedVehicle, the display name, before it is cleared on the next
                    ' line.
                    BigMessageThread.MessageInstance.ShowWeaponPurchasedMessage("~y~" & Resources.GetLangEntry("VEHICLE_PURCHASED"), "~w~" & Me.Dealer.SelectedVehicle, 0, 5000)
                    Me.Dealer.SelectedVehicle = Nothing
                    Me.Dealer.VehicleName = Nothing
                    Me.Dealer.ShowVehicleName = False
                    ' Returns to the outside-shop state, so the enter prompt appears again when
                    ' the player is near the door.
                    Me.Dealer.TaskScriptStatus = -1
                Else
                    ' Picks the sender and icon of the insufficient-funds notification from
                    ' PlayerName. Any name other than the three checked falls back to the same
                    ' notification as the first case.
                    If PlayerName = "Michael" Then
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("MAZE_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, IconType.RightJumpingArrow)
                    ElseIf PlayerName = "Franklin" Then
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("FLEECA_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_FLEECA", True, IconType.RightJumpingArrow)
                    ElseIf PlayerName = "Trevor" Then
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("BOL_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_BOL", True, IconType.RightJumpingArrow)
                    Else
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("MAZE_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, IconType.RightJumpingArrow)
                    End If
                End If
            ElseIf selectedItem.Text = Resources.GetLangEntry("BTN_TEST_DRIVE") Then

                ' Same fade and wait as a purchase, but the car stays locked to this class as
                ' VehiclePreview so it can be brought back.
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Me.Dealer.VehiclePreview, -1)

                ConfirmMenu.Visible = False
                World.DestroyAllCameras()
                World.RenderingCamera = Nothing
                Me.Dealer.VehiclePreview.IsDriveable = True
                Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Me.Dealer.VehiclePreview, False)
                Resources.DisplayHelpTextThisFrame(Resources.GetLangEntry("HELP_TEST_DRIVE"))
                ' Advances TestDrive. OnTick moves 2 to 3 once the player is seated, and at 3
                ' returns everything to the showroom and sets the counter back to 1.
                Me.Dealer.TestDrive += 1
                HideHud = False
                Me.Dealer.VehiclePreview.Position = Me.Dealer.TestDrivePos
                Script.Wait(500)
                Game.FadeScreenIn(500)
                ' Hides the name overlay during the drive. The car keeps the paint, plate and
                ' upgrades chosen so far.
                Me.Dealer.ShowVehicleName = False

            End If


            ' A separate If from the chain above, because these items live in CustomiseMenu and
            ' never match the confirm or test-drive text.
            If selectedItem.Text = Resources.GetLangEntry("BTN_UPGRADE_NAME") Then
                ' Mod kit 0 is set first, because the game applies vehicle mods only after a mod
                ' kit has been chosen.
                Native.Function.Call(Hash.SET_VEHICLE_MOD_KIT, Me.Dealer.VehiclePreview.Handle, 0)
                ' Fixed levels are applied: suspension 3, engine 3, brakes 2, transmission 2 and
                ' armour 4, plus xenon lights and turbo.
                Me.Dealer.VehiclePreview.SetMod(VehicleMod.Suspension, 3, True)
                Me.Dealer.VehiclePreview.SetMod(VehicleMod.Engine, 3, True)
                Me.Dealer.VehiclePreview.SetMod(VehicleMod.Brakes, 2, True)
                Me.Dealer.VehiclePreview.SetMod(VehicleMod.Transmission, 2, True)
                Me.Dealer.VehiclePreview.SetMod(VehicleMod.Armor, 4, True)
                Me.Dealer.VehiclePreview.ToggleMod(VehicleToggleMod.XenonHeadlights, True)
                Me.Dealer.VehiclePreview.ToggleMod(VehicleToggleMod.Turbo, True)
                ' Tyres are made unable to burst as part of the same upgrade package.
                Native.Function.Call(Hash.SET_VEHICLE_TYRES_CAN_BURST, Me.Dealer.VehiclePreview, False)


            ElseIf selectedItem.Text = Resources.GetLangEntry("BTN_PLATE_NUMBER_NAME") Then

                ' The keyboard opens with the current plate text and accepts up to 9 characters.
                Dim Prompt As String = Game.GetUserInput(Me.Dealer.VehiclePreview.NumberPlate, 9)
                ' VB treats Nothing as equal to an empty string, so both an empty entry and a
                ' Nothing result keep the old plate.
                If Not Prompt = "" Then
                    Me.Dealer.VehiclePreview.NumberPlate = Prompt
                    ' After the keyboard, the view is restored to match ChangeCamera: at 0 only
                    ' the gameplay camera is used, and at 1 a fresh showroom camera with the same
                    ' hand shake as on entry.
                    If Me.Dealer.ChangeCamera = 0 Then
                        World.DestroyAllCameras()
                        World.RenderingCamera = Nothing
                    ElseIf Me.Dealer.ChangeCamera = 1 Then
                        Me.Dealer.Camera = World.CreateCamera(Me.Dealer.CameraPos, Me.Dealer.CameraRot, Me.Dealer.CameraFOV)
                        World.RenderingCamera = Me.Dealer.Camera
                        Me.Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                    End If
                End If

            End If
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Each stage runs in its own Try, so an exception in one stage (for example, with no preview
    ''' car present) is logged and the later stages still run this tick.
    ''' </summary>
    Public Sub OnTick(o As Object, e As EventArgs) Handles Me.Tick
        Try
            ' Draws, and handles input for, every menu in the pool.
            _menuPool.ProcessMenus()
        Catch ex As Exception
            Logger.Log("Error Menu Pool " & ex.Message & " " & ex.StackTrace)
        End Try

        Try
            ' The blip is hidden during missions or at wanted level 2 and above. At level 1 it
            ' stays visible, although the enter prompt is replaced by the lose-wanted help.
            If Game.MissionFlag Or GamePlayer.WantedLevel > 1 Then
                Me.Dealer.Blip.Alpha = 0
            Else
                Me.Dealer.Blip.Alpha = 255
                ' The yellow marker is drawn only within 100 units of the door, sized 2 by 2 by 1.
                If Me.Dealer.ShopDoorDist < 100.0 Then World.DrawMarker(MarkerType.VerticalCylinder, Me.Dealer.ShopDoorVector, New Vector3, New Vector3, New Vector3(2.0, 2.0, 1.0), Color.Yellow)
            End If
        Catch ex As Exception
            Logger.Log("Error Blip Visible " & ex.Message & " " & ex.StackTrace)
        End Try

        Try
            ' The enter prompt shows only when the player is on foot, alive, within 3 units of the
            ' door, not wanted, and outside the shop (status -1).
            If GamePlayerChar.IsInVehicle = False AndAlso GamePlayerChar.IsDead = False AndAlso Me.Dealer.ShopDoorDist < 3.0 AndAlso GamePlayer.WantedLevel = 0 AndAlso Me.Dealer.TaskScriptStatus = -1 Then
                Resources.DisplayHelpTextThisFrame(Resources.GetLangEntry("HELP_ENTER_SHOP") & Resources.GetLangEntry("BENNYS_ORIGINAL_MOTORWORKS") & ".")
            ElseIf GamePlayerChar.IsInVehicle = False AndAlso GamePlayerChar.IsDead = False AndAlso Me.Dealer.ShopDoorDist < 3.0 AndAlso GamePlayer.WantedLevel >= 1 Then
                Native.Function.Call(Hash.DISPLAY_HELP_TEXT_THIS_FRAME, "LOSE_WANTED", 0)
            End If

            ' A drive ends at state 3 in either of two ways: the player is out of the car, or the
            ' car is more than 450 units from the door. The on-foot check is tested first, and
            ' both run the same return sequence.
            If Me.Dealer.TestDrive = 3 AndAlso GamePlayerChar.IsInVehicle = False Then
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                ConfirmMenu.Visible = True
                Me.Dealer.Camera = World.CreateCamera(Me.Dealer.CameraPos, Me.Dealer.CameraRot, Me.Dealer.CameraFOV)
                World.RenderingCamera = Me.Dealer.Camera
                Me.Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                Me.Dealer.VehiclePreview.IsDriveable = False
                Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                GamePlayerChar.Position = Me.Dealer.PlayerPos
                GamePlayerChar.Heading = Me.Dealer.PlayerHeading
                ' The car goes back to the preview spot, its doors are shut and it is set on the
                ' ground properly.
                Me.Dealer.VehiclePreview.Position = Me.Dealer.VehiclePreviewPos
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Me.Dealer.VehiclePreview, False)
                Native.Function.Call(Hash.SET_VEHICLE_ON_GROUND_PROPERLY, Me.Dealer.VehiclePreview)
                ' Reset to 1, so the next test drive from the order menu again goes 1, 2, 3.
                Me.Dealer.TestDrive = 1
                ' HideHud goes back on, as it was in the showroom before the drive.
                HideHud = True
                Script.Wait(500)
                Game.FadeScreenIn(500)
                Me.Dealer.ShowVehicleName = True

            ElseIf Me.Dealer.TestDrive = 3 AndAlso Me.Dealer.ShopDoorDist > 450 Then
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                ConfirmMenu.Visible = True
                Me.Dealer.Camera = World.CreateCamera(Me.Dealer.CameraPos, Me.Dealer.CameraRot, Me.Dealer.CameraFOV)
                World.RenderingCamera = Me.Dealer.Camera
                Me.Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                Me.Dealer.VehiclePreview.IsDriveable = False
                Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                GamePlayerChar.Position = Me.Dealer.PlayerPos
                GamePlayerChar.Heading = Me.Dealer.PlayerHeading
                Me.Dealer.VehiclePreview.Position = Me.Dealer.VehiclePreviewPos
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Me.Dealer.VehiclePreview, False)
                Native.Function.Call(Hash.SET_VEHICLE_ON_GROUND_PROPERLY, Me.Dealer.VehiclePreview)
                Me.Dealer.TestDrive = 1
                HideHud = True
                Script.Wait(500)
                Game.FadeScreenIn(500)
                Me.Dealer.ShowVehicleName = True

            ElseIf Me.Dealer.TestDrive = 2 AndAlso GamePlayerChar.IsInVehicle = True Then
                Me.Dealer.TestDrive += 1
            End If
        Catch ex As Exception
            Logger.Log("Error Show Help " & ex.Message & " " & ex.StackTrace)
        End Try

        Try

            ' Entering uses the same conditions as the prompt. Setting status 0 switches on the
            ' showroom controls below and stops the prompt.
            If Game.IsControlJustPressed(0, Control.Context) AndAlso Me.Dealer.ShopDoorDist < 3.0 AndAlso GamePlayerChar.IsInVehicle = False AndAlso GamePlayer.WantedLevel = 0 AndAlso Me.Dealer.TaskScriptStatus = -1 Then
                Me.Dealer.TaskScriptStatus = 0
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                MainMenu.Visible = True
                ' ChangeCamera 1 marks the showroom camera as active; the NextCamera key toggles
                ' it below.
                Me.Dealer.ChangeCamera = 1
                Me.Dealer.Camera = World.CreateCamera(Me.Dealer.CameraPos, Me.Dealer.CameraRot, Me.Dealer.CameraFOV)
                World.RenderingCamera = Me.Dealer.Camera
                Me.Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                GamePlayerChar.Position = Me.Dealer.PlayerPos
                GamePlayerChar.Heading = Me.Dealer.PlayerHeading
                HideHud = True

                ' The preview is restored from the last saved hash and name, so the car shown on
                ' entry is the one last previewed, before the player picks from any list.
                Me.Dealer.SelectedVehicle = My.Settings.bom_LastVehName
                ' Any existing preview is deleted first, so only one preview car sits at the spot.
                If Me.Dealer.VehiclePreview = Nothing Then
                    Me.Dealer.VehiclePreview = CreateVehicleFromHash(My.Settings.bom_LastVehHash, Me.Dealer.VehiclePreviewPos, 6.122209)
                Else
                    Me.Dealer.VehiclePreview.Delete()
                    Me.Dealer.VehiclePreview = CreateVehicleFromHash(My.Settings.bom_LastVehHash, Me.Dealer.VehiclePreviewPos, 6.122209)
                End If

                Me.Dealer.VehicleName = Me.Dealer.SelectedVehicle
                Me.Dealer.ShowVehicleName = True
                Me.Dealer.VehiclePreview.Rotation = New Vector3(0.0, 0.0, Radius)
                Me.Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                Me.Dealer.VehiclePreview.DirtLevel = 0.0F
                Script.Wait(500)
                Game.FadeScreenIn(500)
            End If

            ' Showroom keys work only within 40 units, on foot and with status 0, and this ElseIf
            ' chain handles at most one key per tick. Holding left adds 2 degrees per tick and
            ' right takes 2 away, both pausing the auto spin. Releasing either key restarts the
            ' spin.
            If Game.IsControlPressed(0, Control.ParachuteBrakeLeft) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Me.Dealer.VehicleSpin = False
                Radius += 2.0F
                Me.Dealer.VehiclePreview.Rotation = New Vector3(0.0, 0.0, Radius)
            ElseIf Game.IsControlPressed(0, Control.ParachuteBrakeRight) AndAlso Me.Dealer.ShopDoorDist < 40.0 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Me.Dealer.VehicleSpin = False
                Radius -= 2.0F
                Me.Dealer.VehiclePreview.Rotation = New Vector3(0.0, 0.0, Radius)
            ElseIf Game.IsControlJustReleased(0, Control.ParachuteBrakeLeft) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Me.Dealer.VehicleSpin = True
            ElseIf Game.IsControlJustReleased(0, Control.ParachuteBrakeRight) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Me.Dealer.VehicleSpin = True
            ElseIf Game.IsControlJustPressed(0, Control.SelectWeaponUnarmed) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Me.Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackLeftDoor, False, False)
                Me.Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackRightDoor, False, False)
                Me.Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                Me.Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontRightDoor, False, False)
                Me.Dealer.VehiclePreview.OpenDoor(VehicleDoor.Hood, False, False)
                Me.Dealer.VehiclePreview.OpenDoor(VehicleDoor.Trunk, False, False)
            ElseIf Game.IsControlJustPressed(0, Control.SelectWeaponMelee) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Me.Dealer.VehiclePreview, False)
            ElseIf Game.IsControlJustPressed(0, Control.VehicleRoof) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                If Me.Dealer.VehiclePreview.RoofState = VehicleRoofState.Closed Then
                    Native.Function.Call(Hash.LOWER_CONVERTIBLE_ROOF, Me.Dealer.VehiclePreview, False)
                Else
                    Native.Function.Call(Hash.RAISE_CONVERTIBLE_ROOF, Me.Dealer.VehiclePreview, False)
                End If
            End If

            ' Each press flips ChangeCamera between 1 and 0. At 1 the scripted cameras are
            ' destroyed, and at 0 the showroom camera is recreated.
            If Game.IsControlJustPressed(0, Control.NextCamera) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso Me.Dealer.ChangeCamera = 1 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                World.DestroyAllCameras()
                World.RenderingCamera = Nothing
                Me.Dealer.ChangeCamera -= 1
            ElseIf Game.IsControlJustPressed(0, Control.NextCamera) AndAlso Me.Dealer.ShopDoorDist < 40 AndAlso Me.Dealer.ChangeCamera = 0 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Me.Dealer.Camera = World.CreateCamera(Me.Dealer.CameraPos, Me.Dealer.CameraRot, Me.Dealer.CameraFOV)
                World.RenderingCamera = Me.Dealer.Camera
                Me.Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                Me.Dealer.ChangeCamera += 1
            End If
        Catch ex As Exception
            Logger.Log("Error keypress " & ex.Message & " " & ex.StackTrace)
        End Try

        Try

            ' While spinning, the heading grows by 1 degree per tick. This needs a preview car,
            ' and it starts from the same Radius the manual keys change.
            If Me.Dealer.VehicleSpin = True AndAlso Me.Dealer.ShopDoorDist < 40.0 AndAlso GamePlayerChar.IsInVehicle = False AndAlso Not Me.Dealer.VehiclePreview = Nothing AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                Radius += 1.0F
                Me.Dealer.VehiclePreview.Rotation = New Vector3(0.0, 0.0, Radius)
            End If

            ' The name and class overlay is drawn right-aligned at heights 550 and 600, only
            ' inside the shop, within 40 units and while a name is set.
            If Me.Dealer.ShowVehicleName = True AndAlso Me.Dealer.VehicleName <> Nothing AndAlso Me.Dealer.ShopDoorDist < 40.0 AndAlso Me.Dealer.TaskScriptStatus = 0 Then
                ' Chinese, Korean and Japanese draw the name in the UIDefault font, and every
                ' other language uses the Title font. The class line uses the Script font in both
                ' cases.
                Select Case Game.Language.ToString
                    Case "Chinese", "Korean", "Japanese"
                        Resources.DrawText(Me.Dealer.VehicleName, New Point(0, 550), 2.0F, Color.White, Resources.GTAFont.UIDefault, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                        Resources.DrawText(Resources.GetVehicleClass(Me.Dealer.VehiclePreview), New Point(0, 600), 2.0F, Color.DodgerBlue, Resources.GTAFont.Script, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                    Case Else
                        Resources.DrawText(Me.Dealer.VehicleName, New Point(0, 550), 2.0F, Color.White, Resources.GTAFont.Title, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                        Resources.DrawText(Resources.GetVehicleClass(Me.Dealer.VehiclePreview), New Point(0, 600), 2.0F, Color.DodgerBlue, Resources.GTAFont.Script, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                End Select
            End If
        Catch ex As Exception
            Logger.Log("Error Spin Car Name " & ex.Message & " " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' When the script is aborted, its map blip is removed. The preview car and cameras are not
    ''' touched here.
    ''' </summary>
    Public Sub OnAborted() Handles Me.Aborted
        Try
            Me.Dealer.Blip.Remove()
        Catch ex As Exception
            Logger.Log(ex.Message & ex.StackTrace)
        End Try
    End Sub

End Class

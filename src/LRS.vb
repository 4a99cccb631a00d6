' Runs one vehicle dealership in the game world. At construction it builds a tree of pooled
' NativeUI menus from .cfg lists; after that, menu events and the per-frame Tick drive a browse,
' customise, test-drive and purchase flow. Category menus spawn a locked preview car at the
' dealer's preview position from their index-change and select handlers, and the colour, plate and
' upgrade menus then modify that same car. Handlers share state through the Dealer object, chiefly
' VehiclePreview, VehicleName, SelectedVehicle, VehiclePrice, TestDrive and TaskScriptStatus,
' which is -1 outside the shop and 0 while shopping. Menus must be built parents first, because
' each builder binds its new menu to an item of a parent that already exists.
Imports GTA.Native
Imports INMNativeUI
Imports GTA
Imports GTA.Math

''' <summary>
''' Inherits Script, so the script host creates the instance, raises Tick every frame and raises
''' Aborted when the script is unloaded.
''' </summary>
Public Class LRS
    Inherits Script

    ''' <summary>
    ''' Holds the shop's positions, blip and camera settings, plus the selection state that every
    ''' handler reads and writes. It is assigned in the constructor before any menu is built.
    ''' </summary>
    Public Dealer As Dealer

    'Menu
    Public MainMenu As UIMenu
    ''' <summary>
    ''' Purchase-order menu. No category menu is its parent: VehicleSelectHandler shows it by hand,
    ''' and ConfirmCloseHandler reopens MainMenu when it closes.
    ''' </summary>
    Public ConfirmMenu As UIMenu
    Public CustomiseMenu As UIMenu
    Public ConfirmMenu2 As UIMenu

    'Category Menu
    Public OffRoadMenu As UIMenu
    ''' <summary>
    ''' Assigned by ReadVehicles through its ByRef parameter. MenuCloseHandler and
    ''' ConfirmCloseHandler call RefreshIndex on this menu and on OffRoadMenu.
    ''' </summary>
    Public VanMenu As UIMenu

    'Secondary Menu
    Public ColorCategoryMenu As UIMenu

    ''' <summary>
    ''' Primary-paint parent menu. It holds one link per finish plus the pearlescent link, and each
    ''' finish link opens one of the palette lists below, filled from its own colour file.
    ''' </summary>
    Public PriColorMenu As UIMenu
    Public ClassicColorMenu As UIMenu
    Public MetallicColorMenu As UIMenu
    Public PearlColorMenu As UIMenu
    Public MetalColorMenu As UIMenu
    Public MatteColorMenu As UIMenu
    Public ChromeColorMenu As UIMenu

    Public PeaColorMenu As UIMenu

    Public CPriColorMenu As UIMenu

    ''' <summary>
    ''' Colour hub under CustomiseMenu. It opens the primary, secondary, custom primary and custom
    ''' secondary lists.
    ''' </summary>
    Public ColorMenu As UIMenu
    Public ColorCategoryMenu2 As UIMenu

    ''' <summary>
    ''' The secondary side reads the same palette files as the primary side, but its lists bind
    ''' under SecColorMenu and report to SecColorChangeHandler.
    ''' </summary>
    Public SecColorMenu As UIMenu
    Public ClassicColorMenu2 As UIMenu
    Public MetallicColorMenu2 As UIMenu
    Public PearlColorMenu2 As UIMenu
    Public MetalColorMenu2 As UIMenu
    Public MatteColorMenu2 As UIMenu
    Public ChromeColorMenu2 As UIMenu

    Public CSecColorMenu As UIMenu

    Public PlateMenu As UIMenu

    'Item Menu
    Public ItemVan As New UIMenuItem(GetLangEntry("VC_VAN"))
    ''' <summary>
    ''' Items get their localized captions at field initialisation. ReadMainMenu adds the two
    ''' category items, and ReadVehicles binds each one to its category menu.
    ''' </summary>
    Public ItemOffRoad As New UIMenuItem(GetLangEntry("VC_OFF_ROAD"))
    ''' <summary>
    ''' ReadConfirm adds this item to ConfirmMenu, and ReadCustomize then binds CustomiseMenu to it.
    ''' </summary>
    Public ItemCustomize As New UIMenuItem(GetLangEntry("BTN_CUSTOMIZE"))
    Public ItemConfirm As New UIMenuItem(GetLangEntry("BTN_CONFIRM"))

    'Color Category Menu
    Public ItemColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_COLOR_NAME"), GetLangEntry("BTN_COLOR_DESC"))

    'Primary Sub Menu
    Public ItemClassicColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_CLASSIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' The 2-suffixed items carry the same captions for the secondary side. They are separate
    ''' instances, so each parent menu holds and binds its own item.
    ''' </summary>
    Public ItemClassicColor2 As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_CLASSIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetallicColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_METALLIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetallicColor2 As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_METALLIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPearlColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_PEARL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPearlColor2 As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_PEARL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetalColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_METAL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetalColor2 As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_METAL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMatteColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_MATTE_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMatteColor2 As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_MATTE_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemChromeColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_CHROME_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemChromeColor2 As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_CHROME_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' Links from ColorMenu to the two RGB lists built by ReadCustomPrimaryColor and
    ''' ReadCustomSecondaryColor.
    ''' </summary>
    Public ItemCPriColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_CUSTOM_PRIMARY"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemCSecColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_CUSTOM_SECONDARY"), GetLangEntry("BTN_COLOR_DESC"))

    Public ItemPriColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_PRIMARY_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemSecColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_SECONDARY_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPeaColor As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_PEARLESCENT_COLOR"), GetLangEntry("BTN_COLOR_DESC"))

    Public ItemPlate As UIMenuItem = New UIMenuItem(GetLangEntry("BTN_PLATE_STYLE"), GetLangEntry("BTN_COLOR_DESC"))

    ''' <summary>
    ''' Vehicle lists, resolved against the application's startup folder. Each row is read by the
    ''' keys make, gxt, model and price in ReadVehicles.
    ''' </summary>
    Public OffRoadFile As String = Application.StartupPath & "\scripts\CarDealership\Vehicles\LarrysRVSales\offroad.cfg"
    Public VanFile As String = Application.StartupPath & "\scripts\CarDealership\Vehicles\LarrysRVSales\van.cfg"

    ''' <summary>
    ''' custom_color.cfg rows are read by name, red, green and blue. The palette files below are
    ''' read by name, code and type.
    ''' </summary>
    Public CustomColour As String = Application.StartupPath & "\scripts\CarDealership\Customization\custom_color.cfg"
    Public ClassicColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\classic_color.cfg"
    Public MetallicColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\metallic_color.cfg"
    Public PearlColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\pearl_color.cfg"
    Public MetalColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\metal_color.cfg"
    Public MatteColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\matte_color.cfg"
    Public ChromeColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\chrome_color.cfg"

    Public PearlescentColor As String = Application.StartupPath & "\scripts\CarDealership\Customization\pearlescent_color.cfg"

    ''' <summary>
    ''' Plate styles are read by name and index in ReadPlate.
    ''' </summary>
    Public Plate As String = Application.StartupPath & "\scripts\CarDealership\Customization\plate.cfg"

    ''' <summary>
    ''' Shared, so all instances would use one pool. OnTick calls ProcessMenus on it every frame,
    ''' which is what draws the pooled menus and feeds them input.
    ''' </summary>
    Public Shared _menuPool As MenuPool

    ''' <summary>
    ''' Sets up the dealer, then builds every menu in dependency order. None of these calls is
    ''' wrapped in Try, so an exception from any builder propagates out of the constructor.
    ''' </summary>
    Sub New()

        ' Stores the localized category names in VC_OFF_ROAD and VC_VAN before the menus are
        ' built.
        VC_OFF_ROAD = GetLangEntry("VC_OFF_ROAD")
        VC_VAN = GetLangEntry("VC_VAN")

        'Location
        Dealer = New Dealer(GetLangEntry("LARRYS_RV_SALES"), New Vector3(1224.857F, 2727.331F, 37.00448F), BlipSprite.PersonalVehicleCar, BlipColor.Purple, New Vector3(1210.802F, 2716.854F, 37.00414F))
        'Blip Location
        Dealer.Blip.Scale = 1.2F
        'Vehicle/Camera Location
        Dealer.CameraPos = New Vector3(1204.994F, 2710.996F, 39.24708F)
        Dealer.CameraRot = New Vector3(-10.93425F, 0.0F, -38.70066F)
        ' CameraPos, CameraRot and CameraFOV are reused every time a dealer camera is created: on
        ' entry, after a test drive, after plate input and on the camera toggle.
        Dealer.CameraFOV = 50.0F
        ' Where the player is placed on entering the shop and again when a test drive ends.
        Dealer.PlayerPos = New Vector3(1209.267F, 2705.932F, 37.0051F)
        Dealer.PlayerHeading = 352.2494F

        ' Test drives and purchases start from the preview spot, so the preview car is moved to
        ' where it already stands rather than to a separate lot.
        Dealer.TestDrivePos = Dealer.VehiclePreviewPos

        ' The pool must exist before the builders run, because each builder adds its menu to it.
        _menuPool = New MenuPool

        ' ReadMainMenu must run before ReadVehicles, because ReadVehicles binds each category menu
        ' to an item on MainMenu.
        ReadMainMenu()
        ' ~p~ is a text colour code that makes the subtitle purple, matching the purple blip and
        ' marker. Passing OffRoadMenu ByRef lets the builder assign the field itself.
        ReadVehicles(OffRoadFile, OffRoadMenu, "~p~" & GetLangEntry("VC_OFF_ROAD").ToUpper, ItemOffRoad)
        ReadVehicles(VanFile, VanMenu, "~p~" & GetLangEntry("VC_VAN").ToUpper, ItemVan)

        'This should be last
        ReadConfirm()
        ' ReadCustomize binds to ConfirmMenu, and ReadColorCategory and ReadPlate bind to
        ' CustomiseMenu, so ReadConfirm and ReadCustomize must come first.
        ReadCustomize()
        ReadColorCategory()
        ReadPlate()

        ' These four builders bind under ColorMenu. The per-finish lists below bind under
        ' PriColorMenu or SecColorMenu, so those parents must exist before them.
        ReadColorPrimary()
        ReadColorSecondary()
        ReadCustomPrimaryColor()
        ReadCustomSecondaryColor()

        ' Each call reads one palette file and binds its list to the matching finish item in
        ' PriColorMenu. The same six files are read again below for the secondary side.
        ReadColorsPrimary(ClassicColor, ClassicColorMenu, "~p~" & GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor)
        ReadColorsPrimary(MetallicColor, MetallicColorMenu, "~p~" & GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor)
        ReadColorsPrimary(PearlColor, PearlColorMenu, "~p~" & GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor)
        ReadColorsPrimary(MetalColor, MetalColorMenu, "~p~" & GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor)
        ReadColorsPrimary(MatteColor, MatteColorMenu, "~p~" & GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor)
        ReadColorsPrimary(ChromeColor, ChromeColorMenu, "~p~" & GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor)

        ' Binds under PriColorMenu through ItemPeaColor, so it has to follow ReadColorPrimary.
        ReadPearlescentColor()

        ReadColorsSecondary(ClassicColor, ClassicColorMenu2, "~p~" & GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor2)
        ReadColorsSecondary(MetallicColor, MetallicColorMenu2, "~p~" & GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor2)
        ReadColorsSecondary(PearlColor, PearlColorMenu2, "~p~" & GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor2)
        ReadColorsSecondary(MetalColor, MetalColorMenu2, "~p~" & GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor2)
        ReadColorsSecondary(MatteColor, MatteColorMenu2, "~p~" & GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor2)
        ReadColorsSecondary(ChromeColor, ChromeColorMenu2, "~p~" & GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor2)

    End Sub

    ''' <summary>
    ''' Builds the root category menu. When RemoveImg is True, the banner is the embedded
    ''' shopui_title_lrs.png resource written out as a sprite; otherwise the menu is offset by (0,
    ''' -107) and given the Rectangle banner. Every builder below makes the same choice.
    ''' </summary>
    Sub ReadMainMenu()

        'Create the main menu.
        If My.Settings.RemoveImg = True Then
            MainMenu = New UIMenu("", "~p~" & GetLangEntry("CATEGORY"))
            MainMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            MainMenu = New UIMenu("", "~p~" & GetLangEntry("CATEGORY"), New Point(0, -107))
            MainMenu.SetBannerType(Rectangle)
        End If

        ' Adding the menu to the pool is what lets ProcessMenus draw it and route input to it.
        _menuPool.Add(MainMenu)

        'Create menu items.
        MainMenu.AddItem(ItemOffRoad)
        MainMenu.AddItem(ItemVan)
        ' Called after the items are added, so the highlight starts on the first item.
        MainMenu.RefreshIndex()

        'Create events.
        AddHandler MainMenu.OnMenuClose, AddressOf MenuCloseHandler
    End Sub

    ''' <summary>
    ''' Builds one category menu from a vehicle file and assigns it to the caller's field through
    ''' ByRef. With ByVal, the field would keep its old value. Each item carries the model in
    ''' SubString1, the price in SubInteger1 and the display name in SubString2, and the vehicle
    ''' handlers read these back.
    ''' </summary>
    Sub ReadVehicles(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)

        ' Parameters supplies the keys the reader uses to split each row of the file.
        Dim VehicleReader As New Reader(File, Parameters)

        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            MenuCategory = New UIMenu("", Subtitle, New Point(0, -107))
            MenuCategory.SetBannerType(Rectangle)
        End If

        _menuPool.Add(MenuCategory)
        ' These hints describe the rotate, door and camera keys, which OnTick handles while
        ' TaskScriptStatus is 0.
        MenuCategory.AddInstructionalButton(BtnRotLeft)
        MenuCategory.AddInstructionalButton(BtnRotRight)
        MenuCategory.AddInstructionalButton(BtnOpenDoor)
        MenuCategory.AddInstructionalButton(BtnCloseDoor)
        MenuCategory.AddInstructionalButton(BtnChangeCam)

        ' If the reader reports a Count of 0, the loop bound is -1, the body never runs, and the
        ' category opens empty.
        For i As Integer = 0 To VehicleReader.Count - 1

            ' Each row overwrites Dealer.Price, so after the loop it holds the last row's price.
            ' Here it only feeds the right label.
            Dealer.Price = VehicleReader.Item(i)("price")

            ' Caption is the make's text entry, a space, then the model's text entry, each looked
            ' up through Game.GetGXTEntry.
            Dim VehicleItem = New UIMenuItem(Game.GetGXTEntry(VehicleReader.Item(i)("make")) & " " & Game.GetGXTEntry(VehicleReader.Item(i)("gxt")))
            MenuCategory.AddItem(VehicleItem)
            With VehicleItem
                ' The "###,###" format inserts group separators, so a price of 125000 shows as
                ' $125,000 under a culture that groups with commas.
                .SetRightLabel("$" & Dealer.Price.ToString("###,###"))
                .SubString1 = VehicleReader.Item(i)("model")
                .SubInteger1 = VehicleReader.Item(i)("price")
                .SubString2 = Game.GetGXTEntry(VehicleReader.Item(i)("make")) & " " & Game.GetGXTEntry(VehicleReader.Item(i)("gxt"))
                ' If the combined caption contains "NULL", both the visible text and SubString2
                ' are replaced with the model's gxt entry alone, which drops the make.
                If .Text.Contains("NULL") Then
                    .Text = Game.GetGXTEntry(VehicleReader.Item(i)("gxt"))
                    .SubString2 = Game.GetGXTEntry(VehicleReader.Item(i)("gxt"))
                End If
            End With
        Next
        MenuCategory.RefreshIndex()
        ' Selecting ItemOffRoad or ItemVan in MainMenu now opens this menu, and backing out of it
        ' returns to MainMenu.
        MainMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf VehicleSelectHandler
        ' OnIndexChange fires as the highlight moves, so merely scrolling respawns the preview
        ' through VehicleChangeHandler.
        AddHandler MenuCategory.OnIndexChange, AddressOf VehicleChangeHandler

    End Sub

    ''' <summary>
    ''' Builds the customisation menu reached from ConfirmMenu's ItemCustomize. The upgrade and
    ''' plate-number items are created inline here and are recognised later only by their captions,
    ''' in ItemSelectHandler.
    ''' </summary>
    Sub ReadCustomize()
        'Create the customize menu
        If My.Settings.RemoveImg = True Then
            CustomiseMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_CUSTOMIZE").ToUpper)
            CustomiseMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            CustomiseMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_CUSTOMIZE").ToUpper, New Point(0, -107))
            CustomiseMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CustomiseMenu)
        CustomiseMenu.AddInstructionalButton(BtnRotLeft)
        CustomiseMenu.AddInstructionalButton(BtnRotRight)
        CustomiseMenu.AddInstructionalButton(BtnOpenDoor)
        CustomiseMenu.AddInstructionalButton(BtnCloseDoor)
        CustomiseMenu.AddInstructionalButton(BtnChangeCam)

        CustomiseMenu.AddItem(ItemColor)
        ' The upgrade item has no submenu. Selecting it applies a fixed set of mods in
        ' ItemSelectHandler.
        CustomiseMenu.AddItem(New UIMenuItem(GetLangEntry("BTN_UPGRADE_NAME"), GetLangEntry("BTN_UPGRADE_DESC")))
        ' Opens the on-screen keyboard through ItemSelectHandler. The caption must keep matching
        ' BTN_PLATE_NUMBER_NAME for that to work.
        CustomiseMenu.AddItem(New UIMenuItem(GetLangEntry("BTN_PLATE_NUMBER_NAME"), GetLangEntry("BTN_PLATE_NUMBER_DESC")))
        CustomiseMenu.AddItem(ItemPlate)
        CustomiseMenu.RefreshIndex()

        'Make the confirm menu the parent of the customize menu
        ConfirmMenu.BindMenuToItem(CustomiseMenu, ItemCustomize)

        ' ItemSelectHandler is also attached to ConfirmMenu, and it tells the two menus apart only
        ' by item text.
        AddHandler CustomiseMenu.OnItemSelect, AddressOf ItemSelectHandler

    End Sub

    ''' <summary>
    ''' Builds the colour hub. Its four items are plain links that the later builders bind to
    ''' submenus, so this menu needs no select handler.
    ''' </summary>
    Sub ReadColorCategory()

        If My.Settings.RemoveImg = True Then
            ColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_COLOR_NAME").ToUpper)
            ColorMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            ColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_COLOR_NAME").ToUpper, New Point(0, -107))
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
    ''' Builds the RGB colour list. The three channels are stored in the item's spare fields: red in
    ''' SubInteger1, green in SubString2 and blue in SubString1. CPriColorChangeHandler reads them
    ''' back in that same order.
    ''' </summary>
    Sub ReadCustomPrimaryColor()

        ' The file is read here and again in ReadCustomSecondaryColor, so the two lists are filled
        ' independently from the same rows.
        Dim CustomColorReader As New Reader(CustomColour, ParaCColors)

        If My.Settings.RemoveImg = True Then
            CPriColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper)
            CPriColorMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            CPriColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper, New Point(0, -107))
            CPriColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CPriColorMenu)
        CPriColorMenu.AddInstructionalButton(BtnRotLeft)
        CPriColorMenu.AddInstructionalButton(BtnRotRight)
        CPriColorMenu.AddInstructionalButton(BtnOpenDoor)
        CPriColorMenu.AddInstructionalButton(BtnCloseDoor)
        CPriColorMenu.AddInstructionalButton(BtnChangeCam)

        For i As Integer = 0 To CustomColorReader.Count - 1
            Dim CustomColorItem = New UIMenuItem(CustomColorReader.Item(i)("name"))
            CPriColorMenu.AddItem(CustomColorItem)
            With CustomColorItem
                .SubInteger1 = CustomColorReader.Item(i)("red")
                ' Green and blue are stored as strings. The change handler converts them back to
                ' integers implicitly when it builds the colour.
                .SubString2 = CustomColorReader.Item(i)("green")
                .SubString1 = CustomColorReader.Item(i)("blue")
            End With
        Next
        CPriColorMenu.RefreshIndex()

        ColorMenu.BindMenuToItem(CPriColorMenu, ItemCPriColor)
        ' ColorSelectHandler only steps back to the parent menu. The colour is applied on
        ' highlight by CPriColorChangeHandler.
        AddHandler CPriColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler CPriColorMenu.OnIndexChange, AddressOf CPriColorChangeHandler

    End Sub

    ''' <summary>
    ''' Identical to ReadCustomPrimaryColor except that the list is CSecColorMenu, bound to
    ''' ItemCSecColor, and its change handler sets the custom secondary colour.
    ''' </summary>
    Sub ReadCustomSecondaryColor()

        Dim CustomColorReader As New Reader(CustomColour, ParaCColors)

        If My.Settings.RemoveImg = True Then
            CSecColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper)
            CSecColorMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            CSecColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper, New Point(0, -107))
            CSecColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CSecColorMenu)
        CSecColorMenu.AddInstructionalButton(BtnRotLeft)
        CSecColorMenu.AddInstructionalButton(BtnRotRight)
        CSecColorMenu.AddInstructionalButton(BtnOpenDoor)
        CSecColorMenu.AddInstructionalButton(BtnCloseDoor)
        CSecColorMenu.AddInstructionalButton(BtnChangeCam)

        For i As Integer = 0 To CustomColorReader.Count - 1
            Dim CustomColorItem = New UIMenuItem(CustomColorReader.Item(i)("name"))
            CSecColorMenu.AddItem(CustomColorItem)
            With CustomColorItem
                .SubInteger1 = CustomColorReader.Item(i)("red")
                .SubString2 = CustomColorReader.Item(i)("green")
                .SubString1 = CustomColorReader.Item(i)("blue")
            End With
        Next
        CSecColorMenu.RefreshIndex()

        ' Binds under ColorMenu, so ReadColorCategory must have run first.
        ColorMenu.BindMenuToItem(CSecColorMenu, ItemCSecColor)
        AddHandler CSecColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler CSecColorMenu.OnIndexChange, AddressOf CSecColorChangeHandler

    End Sub

    ''' <summary>
    ''' Builds the primary-paint parent with six finish links and the pearlescent link.
    ''' ReadColorsPrimary and ReadPearlescentColor fill the lists these links open.
    ''' </summary>
    Sub ReadColorPrimary()
        If My.Settings.RemoveImg = True Then
            PriColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_PRIMARY_COLOR").ToUpper)
            PriColorMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            PriColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_PRIMARY_COLOR").ToUpper, New Point(0, -107))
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
        PriColorMenu.AddItem(ItemPeaColor)
        PriColorMenu.RefreshIndex()

        ' Makes ItemPriColor in ColorMenu open this menu.
        ColorMenu.BindMenuToItem(PriColorMenu, ItemPriColor)
    End Sub

    ''' <summary>
    ''' Secondary-paint parent. It has the same six finish links but no pearlescent link.
    ''' </summary>
    Sub ReadColorSecondary()
        If My.Settings.RemoveImg = True Then
            SecColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_SECONDARY_COLOR").ToUpper)
            SecColorMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            SecColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_SECONDARY_COLOR").ToUpper, New Point(0, -107))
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
    ''' Generic builder for one primary palette list. Each row's code goes into SubInteger1 and its
    ''' type into SubString2, and PriColorChangeHandler treats a type of "1" specially.
    ''' </summary>
    Sub ReadColorsPrimary(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)

        Dim ColorReader As New Reader(File, ParaColors)

        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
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

        For i As Integer = 0 To ColorReader.Count - 1
            Dim ColorItem = New UIMenuItem(ColorReader.Item(i)("name"))
            MenuCategory.AddItem(ColorItem)
            With ColorItem
                ' The code is the game's palette index, applied directly as PrimaryColor when the
                ' item is highlighted.
                .SubInteger1 = ColorReader.Item(i)("code")
                .SubString2 = ColorReader.Item(i)("type")
            End With
        Next
        MenuCategory.RefreshIndex()

        ' Requires PriColorMenu to exist, which is why the constructor calls ReadColorPrimary
        ' first.
        PriColorMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf PriColorChangeHandler
    End Sub

    ''' <summary>
    ''' Same as ReadColorsPrimary, except the list binds under SecColorMenu and reports to
    ''' SecColorChangeHandler, which ignores the type column.
    ''' </summary>
    Sub ReadColorsSecondary(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)

        Dim ColorReader As New Reader(File, ParaColors)

        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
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

        For i As Integer = 0 To ColorReader.Count - 1
            Dim ColorItem = New UIMenuItem(ColorReader.Item(i)("name"))
            MenuCategory.AddItem(ColorItem)
            With ColorItem
                .SubInteger1 = ColorReader.Item(i)("code")
                .SubString2 = ColorReader.Item(i)("type")
            End With
        Next
        MenuCategory.RefreshIndex()

        ' Requires SecColorMenu to exist, which is why ReadColorSecondary runs earlier in the
        ' constructor.
        SecColorMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf SecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the pearlescent list from its own palette file. Highlighting an entry changes only
    ''' PearlescentColor, through PeaColorChangeHandler.
    ''' </summary>
    Sub ReadPearlescentColor()

        Dim ColorReader As New Reader(PearlescentColor, ParaColors)

        If My.Settings.RemoveImg = True Then
            PeaColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper)
            PeaColorMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            PeaColorMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper, New Point(0, -107))
            PeaColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PeaColorMenu)
        PeaColorMenu.AddInstructionalButton(BtnRotLeft)
        PeaColorMenu.AddInstructionalButton(BtnRotRight)
        PeaColorMenu.AddInstructionalButton(BtnOpenDoor)
        PeaColorMenu.AddInstructionalButton(BtnCloseDoor)
        PeaColorMenu.AddInstructionalButton(BtnChangeCam)

        For i As Integer = 0 To ColorReader.Count - 1
            Dim ColorItem = New UIMenuItem(ColorReader.Item(i)("name"))
            PeaColorMenu.AddItem(ColorItem)
            With ColorItem
                .SubInteger1 = ColorReader.Item(i)("code")
                .SubString2 = ColorReader.Item(i)("type")
            End With
        Next
        PeaColorMenu.RefreshIndex()

        PriColorMenu.BindMenuToItem(PeaColorMenu, ItemPeaColor)
        AddHandler PeaColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler PeaColorMenu.OnIndexChange, AddressOf PeaColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the plate-style list. Each row holds a display name and the index passed to
    ''' SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX, and the name is kept both as the caption and in
    ''' SubString2.
    ''' </summary>
    Sub ReadPlate()

        Dim PlateReader As New Reader(Plate, ParaPlates)

        If My.Settings.RemoveImg = True Then
            PlateMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_PLATE_STYLE").ToUpper)
            PlateMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            PlateMenu = New UIMenu("", "~p~" & GetLangEntry("BTN_PLATE_STYLE").ToUpper, New Point(0, -107))
            PlateMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PlateMenu)
        PlateMenu.AddInstructionalButton(BtnRotLeft)
        PlateMenu.AddInstructionalButton(BtnRotRight)
        PlateMenu.AddInstructionalButton(BtnOpenDoor)
        PlateMenu.AddInstructionalButton(BtnCloseDoor)
        PlateMenu.AddInstructionalButton(BtnChangeCam)

        For i As Integer = 0 To PlateReader.Count - 1
            Dim PlateItem = New UIMenuItem(PlateReader.Item(i)("name"))
            PlateMenu.AddItem(PlateItem)
            With PlateItem
                .SubString2 = PlateReader.Item(i)("name")
                .SubInteger1 = PlateReader.Item(i)("index")
            End With
        Next
        PlateMenu.RefreshIndex()

        CustomiseMenu.BindMenuToItem(PlateMenu, ItemPlate)
        ' Reuses ColorSelectHandler, so choosing a plate style steps back to CustomiseMenu with
        ' the style already applied on highlight.
        AddHandler PlateMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler PlateMenu.OnIndexChange, AddressOf PlateItemChangeHandler

    End Sub

    ''' <summary>
    ''' Builds the purchase-order menu with customise, test-drive and confirm items. The last two
    ''' are created inline and matched by caption in ItemSelectHandler.
    ''' </summary>
    Sub ReadConfirm()
        'Create the confirm menu
        If My.Settings.RemoveImg = True Then
            ConfirmMenu = New UIMenu("", "~p~" & GetLangEntry("PURCHASE_ORDER"))
            ConfirmMenu.SetBannerType(Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_lrs.png"))
        Else
            ConfirmMenu = New UIMenu("", "~p~" & GetLangEntry("PURCHASE_ORDER"), New Point(0, -107))
            ConfirmMenu.SetBannerType(Rectangle)
        End If


        _menuPool.Add(ConfirmMenu)
        ConfirmMenu.AddInstructionalButton(BtnRotLeft)
        ConfirmMenu.AddInstructionalButton(BtnRotRight)
        ConfirmMenu.AddInstructionalButton(BtnOpenDoor)
        ConfirmMenu.AddInstructionalButton(BtnCloseDoor)
        ConfirmMenu.AddInstructionalButton(BtnChangeCam)

        ConfirmMenu.AddItem(ItemCustomize)
        ConfirmMenu.AddItem(New UIMenuItem(GetLangEntry("BTN_TEST_DRIVE")))
        ConfirmMenu.AddItem(New UIMenuItem(GetLangEntry("BTN_CONFIRM")))
        ConfirmMenu.RefreshIndex()

        ' ConfirmMenu has no pool parent to fall back to, so ConfirmCloseHandler decides what
        ' opens after it closes.
        AddHandler ConfirmMenu.OnMenuClose, AddressOf ConfirmCloseHandler
        AddHandler ConfirmMenu.OnItemSelect, AddressOf ItemSelectHandler


    End Sub

    ''' <summary>
    ''' Runs when the root menu closes and ends the shopping session. The player returns to the
    ''' door, the last viewed vehicle is saved to config.cfg, cameras and HUD are restored, and
    ''' TaskScriptStatus returns to -1 so the door prompt and entry key work again.
    ''' </summary>
    Public Sub MenuCloseHandler(ByVal sender As UIMenu)
        Try
            ' The player was standing at PlayerPos during the session, so they are moved back
            ' outside to the shop door.
            Game.Player.Character.Position = Dealer.ShopDoorVector

            ' Copies the saved hash and name from My.Settings into the config file. The path is
            ' relative to the current directory, unlike the startup-folder paths above.
            CFGread.WriteCfgValue("lrsLastVehHash", My.Settings.lrs_LastVehHash, ".\Scripts\CarDealership\config.cfg")
            CFGread.WriteCfgValue("lrsLastVehName", My.Settings.lrs_LastVehName, ".\Scripts\CarDealership\config.cfg")

            ' Set early, so the door prompt reappears even if a later step throws and is logged.
            Dealer.TaskScriptStatus = -1

            If Dealer.SelectedVehicle IsNot Nothing Then
                Dealer.SelectedVehicle = Nothing
                ' The preview is deleted but the field is not cleared. The next shop entry sees a
                ' non-Nothing preview and replaces it.
                Dealer.VehiclePreview.Delete()
            End If

            ' Destroying the scripted cameras and clearing RenderingCamera hands the view back to
            ' the gameplay camera.
            World.DestroyAllCameras()
            World.RenderingCamera = Nothing
            HideHud = False
            Dealer.VehicleName = Nothing
            Dealer.ShowVehicleName = False
            ' Each RefreshIndex returns that menu's highlight to its first item, so the next visit
            ' starts at the top.
            OffRoadMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            VanMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            MainMenu.RefreshIndex()
        Catch e As Exception
            ' Any exception skips the remaining cleanup steps and is only logged.
            logger.Log(e.Message & " " & e.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' ConfirmMenu is opened by hand rather than as a bound child, so closing it would otherwise
    ''' leave no menu visible. This reopens MainMenu, not the category the vehicle came from.
    ''' </summary>
    Public Sub ConfirmCloseHandler(ByVal sender As UIMenu)
        Try
            MainMenu.Visible = True

            OffRoadMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            VanMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            MainMenu.RefreshIndex()
        Catch ex As Exception
            logger.Log(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting the item whose caption equals Dealer.VehicleName opens the purchase order; any
    ''' other item respawns the preview. Because VehicleChangeHandler sets VehicleName on every
    ''' highlight move, scrolling to an item and pressing select goes straight to ConfirmMenu. Only
    ''' a select without a prior highlight change, such as the first item on entry when the saved
    ''' name differs, takes the respawn branch.
    ''' </summary>
    Public Sub VehicleSelectHandler(ByVal sender As UIMenu, ByVal selectedItem As UIMenuItem, index As Integer)

        If selectedItem.Text = Dealer.VehicleName Then
            ' Hides the category list before showing ConfirmMenu, so only one menu is drawn.
            sender.Visible = False
            ConfirmMenu.Visible = True
            ' Records the price that the confirm branch of ItemSelectHandler charges against the
            ' player's cash.
            Dealer.VehiclePrice = selectedItem.SubInteger1
            Dealer.VehicleName = selectedItem.Text
            Dealer.ShowVehicleName = True
        Else
            ' SubString2 is the display name, which the purchase message shows later.
            Dealer.SelectedVehicle = selectedItem.SubString2

            ' An existing preview is deleted before the new one is created, so only one car stands
            ' at the preview spot.
            If Dealer.VehiclePreview Is Nothing Then
                Dealer.VehiclePreview = CreateVehicle(selectedItem.SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            Else
                Dealer.VehiclePreview.Delete()
                Dealer.VehiclePreview = CreateVehicle(selectedItem.SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            End If

            ' Random.Next(0, 160) excludes its upper bound, so each paint index falls between 0
            ' and 159.
            Dim RandomColor As New Random
            Dealer.VehiclePreview.PrimaryColor = RandomColor.Next(0, 160)
            Dealer.VehiclePreview.SecondaryColor = RandomColor.Next(0, 160)
            Dealer.VehiclePreview.PearlescentColor = RandomColor.Next(0, 160)
            Dealer.VehicleName = sender.MenuItems(index).Text
            Dealer.ShowVehicleName = True
            ' Uses the shared Radius, so the new car keeps the angle the previous one had reached
            ' while spinning.
            Dealer.VehiclePreview.Rotation = New Vector3(0.0F, 0.0F, Radius)
            Dealer.VehiclePreview.IsDriveable = False
            ' The preview can be neither driven nor entered until a test drive or purchase unlocks
            ' it.
            Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Dealer.VehiclePreview.DirtLevel = 0.0F
            Dealer.VehiclePrice = selectedItem.SubInteger1

            ' Saved immediately, so the next shop entry respawns this vehicle even if the game
            ' closes before the menu does.
            My.Settings.lrs_LastVehHash = Dealer.VehiclePreview.Model.Hash
            My.Settings.lrs_LastVehName = Dealer.VehicleName
            My.Settings.Save()

        End If
    End Sub

    ''' <summary>
    ''' Runs each time the highlight moves in a category list and respawns the preview for the
    ''' highlighted row. It mirrors the respawn branch of VehicleSelectHandler, but gives primary
    ''' and secondary the same random index and also randomises trim and dashboard colours.
    ''' </summary>
    Public Sub VehicleChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)

        Try
            Dealer.SelectedVehicle = sender.MenuItems(index).SubString2

            If Dealer.VehiclePreview Is Nothing Then
                Dealer.VehiclePreview = CreateVehicle(sender.MenuItems(index).SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            Else
                Dealer.VehiclePreview.Delete()
                Dealer.VehiclePreview = CreateVehicle(sender.MenuItems(index).SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            End If

            Dim Random As New Random
            ' One draw is shared by both body paints, so the car shows a single colour, for
            ' example index 27 on both primary and secondary.
            Dim Code As Int32 = Random.Next(0, 160)
            Dealer.VehiclePreview.PrimaryColor = Code
            Dealer.VehiclePreview.SecondaryColor = Code
            Dealer.VehiclePreview.PearlescentColor = Random.Next(0, 160)
            Dealer.VehiclePreview.TrimColor = Random.Next(0, 160)
            Dealer.VehiclePreview.DashboardColor = Random.Next(0, 160)

            ' Setting VehicleName here is what lets a following select on the same item open
            ' ConfirmMenu.
            Dealer.VehicleName = sender.MenuItems(index).Text
            Dealer.ShowVehicleName = True
            Dealer.VehiclePreview.Rotation = New Vector3(0.0F, 0.0F, Radius)
            Dealer.VehiclePreview.IsDriveable = False
            Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Dealer.VehiclePreview.DirtLevel = 0.0F
            ' The price tracks the highlighted row, so ConfirmMenu always charges for the car
            ' currently shown.
            Dealer.VehiclePrice = sender.MenuItems(index).SubInteger1

            My.Settings.lrs_LastVehHash = Dealer.VehiclePreview.Model.Hash
            My.Settings.lrs_LastVehName = Dealer.VehicleName
            My.Settings.Save()
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Shared by every colour and plate list. The selection was already applied by the list's
    ''' index-change handler, so selecting only steps back to the parent menu and switches the
    ''' preview's engine off.
    ''' </summary>
    Public Sub ColorSelectHandler(ByVal sender As UIMenu, ByVal selectedItem As UIMenuItem, index As Integer)

        sender.GoBack()
        Dealer.VehiclePreview.EngineRunning = False

    End Sub

    ''' <summary>
    ''' Applies the highlighted palette code to the preview's primary paint. When RemoveColor is
    ''' set, custom RGB colours are cleared first so the palette index takes effect. A row of type
    ''' "1" also copies the code to pearlescent: code 12 with type "1" sets both PrimaryColor and
    ''' PearlescentColor to 12, while any other type changes the primary only.
    ''' </summary>
    Public Sub PriColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        'Primary color only
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR, Dealer.VehiclePreview)
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR, Dealer.VehiclePreview)
            End If
            If sender.MenuItems(index).SubString2 = "1" Then
                Dealer.VehiclePreview.PrimaryColor = sender.MenuItems(index).SubInteger1
                Dealer.VehiclePreview.PearlescentColor = sender.MenuItems(index).SubInteger1
            Else
                Dealer.VehiclePreview.PrimaryColor = sender.MenuItems(index).SubInteger1
            End If
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Same clearing rule as the primary handler, then sets only the secondary palette index. The
    ''' row's type is not consulted here.
    ''' </summary>
    Public Sub SecColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR, Dealer.VehiclePreview)
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR, Dealer.VehiclePreview)
            End If
            Dealer.VehiclePreview.SecondaryColor = sender.MenuItems(index).SubInteger1
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Sets only the pearlescent index. Custom RGB colours are not cleared first, unlike the
    ''' primary and secondary handlers.
    ''' </summary>
    Public Sub PeaColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            Dealer.VehiclePreview.PearlescentColor = sender.MenuItems(index).SubInteger1

        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the row's index column straight to the native, so the plate style changes as soon as
    ''' the item is highlighted.
    ''' </summary>
    Public Sub PlateItemChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            Native.Function.Call(Hash.SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX, Dealer.VehiclePreview, sender.MenuItems(index).SubInteger1)

        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an opaque colour from the three stored channels. The two string channels convert
    ''' implicitly, so a non-numeric value or any channel outside 0 to 255 throws, is logged, and
    ''' leaves the paint unchanged.
    ''' </summary>
    Public Sub CPriColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                ' With RemoveColor set, both palette indices are reset to 0 before the custom
                ' colour is applied.
                Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Dealer.VehiclePreview, 0, 0)
            End If

            ' For a row with red 200, green 50 and blue 25, this yields Color.FromArgb(255, 200,
            ' 50, 25).
            Dealer.VehiclePreview.CustomPrimaryColor = Color.FromArgb(255, sender.MenuItems(index).SubInteger1, sender.MenuItems(index).SubString2, sender.MenuItems(index).SubString1)

        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Same as CPriColorChangeHandler, except the result goes to CustomSecondaryColor.
    ''' </summary>
    Public Sub CSecColorChangeHandler(ByVal sender As UIMenu, ByVal index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Dealer.VehiclePreview, 0, 0)
            End If

            Dealer.VehiclePreview.CustomSecondaryColor = Color.FromArgb(255, sender.MenuItems(index).SubInteger1, sender.MenuItems(index).SubString2, sender.MenuItems(index).SubString1)

        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Serves both ConfirmMenu and CustomiseMenu and dispatches by comparing the selected caption
    ''' with localized strings, so these captions must stay distinct from each other. The first
    ''' chain handles purchase and test drive; the second, independent If handles upgrades and plate
    ''' text.
    ''' </summary>
    Public Sub ItemSelectHandler(ByVal sender As UIMenu, ByVal selectedItem As UIMenuItem, ByVal index As Integer)
        Try
            If selectedItem.Text = GetLangEntry("BTN_CONFIRM") Then

                ' Cash must cover the price, so a player holding exactly the price can buy. For
                ' example, 49,999 in cash against a 50,000 vehicle falls through to the
                ' insufficient-funds notice.
                If PlayerCash >= Dealer.VehiclePrice Then

                    ' Fading out for 500 ms and then waiting 1000 ms lets the screen go fully
                    ' black before the car and player are moved.
                    Game.FadeScreenOut(500)
                    Script.Wait(1000)

                    ' Deducts the price from the player's cash. For example, 60,000 in cash
                    ' against a 50,000 vehicle leaves 10,000.
                    GamePlayer.Money = PlayerCash - Dealer.VehiclePrice
                    ConfirmMenu.Visible = False

                    World.DestroyAllCameras()
                    World.RenderingCamera = Nothing

                    Dealer.VehiclePreview.IsDriveable = True
                    Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked

                    ' Shuts any doors the player opened while browsing before the car is handed
                    ' over.
                    Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)

                    Dealer.VehiclePreview.Position = Dealer.TestDrivePos
                    ' Seat -1 is the driver's seat, so the player ends up driving the car they
                    ' bought.
                    Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Dealer.VehiclePreview, -1)

                    ' Hands the car to the game's normal entity management and clears the slot, so
                    ' the next preview spawn cannot delete the purchased vehicle.
                    Dealer.VehiclePreview.MarkAsNoLongerNeeded()
                    Dealer.VehiclePreview = Nothing

                    HideHud = False

                    Script.Wait(500)
                    Game.FadeScreenIn(500)

                    Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PROPERTY_PURCHASE", "HUD_AWARDS", False)
                    ' Shows the purchase banner for 5000 ms, naming the vehicle by SelectedVehicle
                    ' before that field is cleared below.
                    BigMessageThread.MessageInstance.ShowWeaponPurchasedMessage("~y~" & GetLangEntry("VEHICLE_PURCHASED"), "~w~" & Dealer.SelectedVehicle, 0, 5000)
                    ' Clearing SelectedVehicle also stops MenuCloseHandler from deleting the
                    ' preview slot.
                    Dealer.SelectedVehicle = Nothing
                    Dealer.VehicleName = Nothing
                    Dealer.ShowVehicleName = False
                    ' Returns to the outside state, so the door prompt and entry key become active
                    ' again.
                    Dealer.TaskScriptStatus = -1

                Else

                    ' The bank shown in the notice depends on the character name. Any name other
                    ' than the three listed falls back to Maze Bank, the same as Michael.
                    If PlayerName = "Michael" Then
                        DisplayNotificationThisFrame(GetLangEntry("MAZE_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, IconType.RightJumpingArrow)
                    ElseIf PlayerName = "Franklin" Then
                        DisplayNotificationThisFrame(GetLangEntry("FLEECA_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_FLEECA", True, IconType.RightJumpingArrow)
                    ElseIf PlayerName = "Trevor" Then
                        DisplayNotificationThisFrame(GetLangEntry("BOL_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_BOL", True, IconType.RightJumpingArrow)
                    Else
                        DisplayNotificationThisFrame(GetLangEntry("MAZE_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, IconType.RightJumpingArrow)
                    End If

                End If

            ElseIf selectedItem.Text = GetLangEntry("BTN_TEST_DRIVE") Then

                ' Same fade timing as a purchase. Here the player is warped into the unlocked
                ' preview car, which is not released and stays in VehiclePreview.
                Game.FadeScreenOut(500)
                Script.Wait(1000)

                Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Dealer.VehiclePreview, -1)

                ConfirmMenu.Visible = False

                World.DestroyAllCameras()
                World.RenderingCamera = Nothing

                Dealer.VehiclePreview.IsDriveable = True
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)

                DisplayHelpTextThisFrame(GetLangEntry("HELP_TEST_DRIVE"))
                ' OnTick acts on TestDrive values 2 and 3. A finished test drive resets it to 1,
                ' so the next press starts the cycle at 2.
                Dealer.TestDrive += 1

                HideHud = False

                ' Moves the car after the warp, so the player is carried to TestDrivePos with it.
                Dealer.VehiclePreview.Position = Dealer.TestDrivePos

                Script.Wait(500)
                Game.FadeScreenIn(500)

                ' Hides the on-screen name while driving. OnTick turns it back on when the test
                ' drive ends.
                Dealer.ShowVehicleName = False

            End If

            If selectedItem.Text = GetLangEntry("BTN_UPGRADE_NAME") Then
                ' Mod kit 0 must be set on the car before SetMod can apply any of the mods below.
                Native.Function.Call(Hash.SET_VEHICLE_MOD_KIT, Dealer.VehiclePreview.Handle, 0)
                ' Fixed levels are applied regardless of which mods the model offers: suspension
                ' 3, engine 3, brakes 2, transmission 2 and armor 4.
                Dealer.VehiclePreview.SetMod(VehicleMod.Suspension, 3, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Engine, 3, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Brakes, 2, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Transmission, 2, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Armor, 4, True)
                Dealer.VehiclePreview.ToggleMod(VehicleToggleMod.XenonHeadlights, True)
                Dealer.VehiclePreview.ToggleMod(VehicleToggleMod.Turbo, True)
                ' Also makes the tyres unable to burst, as part of the same upgrade.
                Native.Function.Call(Hash.SET_VEHICLE_TYRES_CAN_BURST, Dealer.VehiclePreview, False)
            ElseIf selectedItem.Text = GetLangEntry("BTN_PLATE_NUMBER_NAME") Then
                ' Opens the keyboard pre-filled with the current plate text, allowing up to 9
                ' characters.
                Dim plateinput As String = Game.GetUserInput(Dealer.VehiclePreview.NumberPlate, 9)
                ' An empty result keeps the current plate and skips the camera step.
                If plateinput <> "" Then
                    Dealer.VehiclePreview.NumberPlate = plateinput
                    ' Re-establishes the view that ChangeCamera records: 0 means the gameplay
                    ' camera, 1 means the dealer camera.
                    If Dealer.ChangeCamera = 0 Then
                        World.DestroyAllCameras()
                        World.RenderingCamera = Nothing
                    ElseIf Dealer.ChangeCamera = 1 Then
                        Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                        World.RenderingCamera = Dealer.Camera
                        Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                    End If
                End If
            End If
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Runs every frame. It is split into five independent Try blocks, so an error in one, such as
    ''' a Nothing preview, is logged without stopping menu drawing, blip updates, prompts or key
    ''' handling in the others.
    ''' </summary>
    Sub OnTick(ByVal o As Object, ByVal e As EventArgs) Handles Me.Tick
        Try
            ' Draws and updates whichever pooled menu is visible. No menu responds to input
            ' without this call.
            _menuPool.ProcessMenus()

        Catch ex As Exception
            logger.Log("Error Menu Pool " & ex.Message & " " & ex.StackTrace)
        End Try

        Try
            ' Hides the blip during missions or at wanted level 2 and above. At level 1 the blip
            ' stays visible.
            If Game.MissionFlag Or GamePlayer.WantedLevel > 1 Then
                Dealer.Blip.Alpha = 0
            Else

                Dealer.Blip.Alpha = 255

                ' The marker is drawn only within 100 units of the door. The 2 by 2 by 1 size
                ' gives a flat purple cylinder at the entrance.
                If Dealer.ShopDoorDist < 100 Then

                    World.DrawMarker(MarkerType.VerticalCylinder, Dealer.ShopDoorVector, Nothing, Nothing, New Vector3(2.0F, 2.0F, 1.0F), Color.Purple)

                End If

            End If

        Catch ex As Exception
            logger.Log("Error Blip Visible " & ex.Message & " " & ex.StackTrace)
        End Try

        Try
            ' The entry prompt appears only on foot, alive, within 3 units of the door, with no
            ' wanted level and no session in progress (TaskScriptStatus -1).
            If GamePlayerChar.IsInVehicle = False AndAlso GamePlayerChar.IsDead = False AndAlso Dealer.ShopDoorDist < 3 AndAlso GamePlayer.WantedLevel = 0 AndAlso Dealer.TaskScriptStatus = -1 Then
                DisplayHelpTextThisFrame(GetLangEntry("HELP_ENTER_SHOP") & GetLangEntry("LARRYS_RV_SALES") & ".")
            ElseIf GamePlayerChar.IsInVehicle = False AndAlso GamePlayerChar.IsDead = False AndAlso Dealer.ShopDoorDist < 3 AndAlso GamePlayer.WantedLevel >= 1 Then
                ' LOSE_WANTED is a game text label displayed directly instead of the shop prompt.
                Native.Function.Call(Hash.DISPLAY_HELP_TEXT_THIS_FRAME, "LOSE_WANTED", 0)
            End If

            ' When TestDrive is 3 and the player has left the car, the test drive ends: the player
            ' and car return to their showroom spots, the car is relocked and repaired, and
            ' ConfirmMenu reopens under the dealer camera.
            If Dealer.TestDrive = 3 AndAlso Not GamePlayerChar.IsInVehicle Then

                Game.FadeScreenOut(500)
                Script.Wait(1000)

                ConfirmMenu.Visible = True
                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                Dealer.VehiclePreview.IsDriveable = False
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                GamePlayerChar.Position = Dealer.PlayerPos
                GamePlayerChar.Heading = Dealer.PlayerHeading
                Dealer.VehiclePreview.Position = Dealer.VehiclePreviewPos

                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
                ' Repairs any damage from the drive before the car goes back on display.
                Native.Function.Call(Hash.SET_VEHICLE_FIXED, Dealer.VehiclePreview)
                ' Resetting to 1 means a second test drive steps through 2 and 3 again.
                Dealer.TestDrive = 1
                HideHud = True

                Script.Wait(500)
                Game.FadeScreenIn(500)

                Dealer.ShowVehicleName = True

            ElseIf Dealer.TestDrive = 3 AndAlso Dealer.ShopDoorDist > 450 Then

                Game.FadeScreenOut(500)
                Script.Wait(1000)

                ConfirmMenu.Visible = True
                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                Dealer.VehiclePreview.IsDriveable = False
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                GamePlayerChar.Position = Dealer.PlayerPos
                GamePlayerChar.Heading = Dealer.PlayerHeading
                Dealer.VehiclePreview.Position = Dealer.VehiclePreviewPos

                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
                Native.Function.Call(Hash.SET_VEHICLE_FIXED, Dealer.VehiclePreview)
                Dealer.TestDrive = 1
                HideHud = True

                Script.Wait(500)
                Game.FadeScreenIn(500)

                Dealer.ShowVehicleName = True

            ElseIf Dealer.TestDrive = 2 AndAlso GamePlayerChar.IsInVehicle Then

                Dealer.TestDrive += 1

            End If

        Catch ex As Exception
            logger.Log("Error Show Help " & ex.Message & " " & ex.StackTrace)
        End Try

        Try
            ' Opens the shop when the context key is pressed at the door, on foot, with no wanted
            ' level and no session in progress.
            If Game.IsControlJustPressed(0, Control.Context) AndAlso Dealer.ShopDoorDist < 3 AndAlso Not GamePlayerChar.IsInVehicle AndAlso GamePlayer.WantedLevel = 0 AndAlso Dealer.TaskScriptStatus = -1 Then

                ' Set before the waits below, so frames that run during the fade cannot trigger
                ' entry a second time.
                Dealer.TaskScriptStatus = 0

                Game.FadeScreenOut(500)
                Script.Wait(1000)

                MainMenu.Visible = True
                ' 1 marks the dealer camera as active, for the camera toggle and the plate-input
                ' handler.
                Dealer.ChangeCamera = 1
                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                GamePlayerChar.Position = Dealer.PlayerPos
                GamePlayerChar.Heading = Dealer.PlayerHeading
                HideHud = True
                ' Restores the last viewed vehicle from settings. Its name is used for the
                ' on-screen label and the purchase banner.
                Dealer.SelectedVehicle = My.Settings.lrs_LastVehName

                If Dealer.VehiclePreview Is Nothing Then
                    ' Spawned from the saved model hash rather than a menu row, so the price is
                    ' not set here.
                    Dealer.VehiclePreview = CreateVehicleFromHash(My.Settings.lrs_LastVehHash, Dealer.VehiclePreviewPos, 6.122209F)
                Else
                    Dealer.VehiclePreview.Delete()
                    Dealer.VehiclePreview = CreateVehicleFromHash(My.Settings.lrs_LastVehHash, Dealer.VehiclePreviewPos, 6.122209F)
                End If
                Dealer.VehicleName = Dealer.SelectedVehicle
                Dealer.ShowVehicleName = True
                Dealer.VehiclePreview.Rotation = New Vector3(0.0F, 0.0F, Radius)
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                Dealer.VehiclePreview.DirtLevel = 0.0F

                Script.Wait(500)
                Game.FadeScreenIn(500)

            End If

            ' Holding the left or right brake control turns the preview 2 degrees per frame and
            ' stops auto-spin. The ElseIf chain means left wins if both are held.
            If Game.IsControlPressed(0, Control.ParachuteBrakeLeft) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                Dealer.VehicleSpin = False
                Radius += 2
                Dealer.VehiclePreview.Rotation = New Vector3(0.0F, 0.0F, Radius)

            ElseIf Game.IsControlPressed(0, Control.ParachuteBrakeRight) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                Dealer.VehicleSpin = False
                Radius -= 2
                Dealer.VehiclePreview.Rotation = New Vector3(0.0F, 0.0F, Radius)

            ElseIf Game.IsControlJustReleased(0, Control.ParachuteBrakeLeft) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                ' Releasing either rotate control resumes the automatic spin.
                Dealer.VehicleSpin = True

            ElseIf Game.IsControlJustReleased(0, Control.ParachuteBrakeRight) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                Dealer.VehicleSpin = True

            ElseIf Game.IsControlJustPressed(0, Control.SelectWeaponUnarmed) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                ' Opens all four doors, the hood and the trunk. Doors the model lacks are simply
                ' requested anyway.
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackLeftDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackRightDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontRightDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.Hood, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.Trunk, False, False)

            ElseIf Game.IsControlJustPressed(0, Control.SelectWeaponMelee) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)

            ElseIf Game.IsControlJustPressed(0, Control.VehicleRoof) AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.TaskScriptStatus = 0 Then

                ' Toggles a convertible roof. Unlike the branches above, this one does not require
                ' the player to be on foot.
                If Dealer.VehiclePreview.RoofState = VehicleRoofState.Closed Then
                    Native.Function.Call(Hash.LOWER_CONVERTIBLE_ROOF, Dealer.VehiclePreview, False)
                Else
                    Native.Function.Call(Hash.RAISE_CONVERTIBLE_ROOF, Dealer.VehiclePreview, False)
                End If

            End If

            ' The camera key flips ChangeCamera between 1, the dealer camera, and 0, the gameplay
            ' camera. The ElseIf makes each press flip it only once.
            If Game.IsControlJustPressed(0, Control.NextCamera) AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.ChangeCamera = 1 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                World.DestroyAllCameras()
                World.RenderingCamera = Nothing
                Dealer.ChangeCamera -= 1

            ElseIf Game.IsControlJustPressed(0, Control.NextCamera) AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.ChangeCamera = 0 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then

                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4F)
                Dealer.ChangeCamera += 1

            End If

        Catch ex As Exception
            logger.Log("Error keypress " & ex.Message & " " & ex.StackTrace)
        End Try

        Try

            ' Auto-spin adds 1 degree per frame to Radius, the same angle that manual rotation and
            ' every respawn use.
            If Dealer.VehicleSpin AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Not Dealer.VehiclePreview Is Nothing AndAlso Dealer.TaskScriptStatus = 0 Then

                Radius += 1.0F
                Dealer.VehiclePreview.Rotation = New Vector3(0.0F, 0.0F, Radius)

            End If

            ' Draws the vehicle name and class near the right edge while shopping, within 40 units
            ' of the door.
            If Dealer.ShowVehicleName AndAlso Dealer.VehicleName <> Nothing AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.TaskScriptStatus = 0 Then

                Select Case Game.Language.ToString

                    ' Chinese, Korean and Japanese use the UIDefault font for the name; every
                    ' other language uses the Title font.
                    Case "Chinese", "Korean", "Japanese"

                        DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, GTAFont.UIDefault, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)
                        DrawText(GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, GTAFont.Script, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)

                    Case Else
                        DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, GTAFont.Title, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)
                        DrawText(GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, GTAFont.Script, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)

                End Select

            End If

        Catch ex As Exception
            logger.Log("Error Spin Car Name " & ex.Message & " " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the blip when the script is aborted, so it does not stay on the map after the script
    ''' stops.
    ''' </summary>
    Sub OnAborted() Handles Me.Aborted
        Try
            Dealer.Blip.Remove()
        Catch e As Exception
            logger.Log(e.Message & e.StackTrace)
        End Try
    End Sub
End Class

' Runs the dealership as a game script. The constructor creates the Dealer and builds a tree of
' menus from .cfg files, and OnTick processes those menus each frame and handles shop entry,
' camera, rotation and test drives. Highlighting a vehicle spawns a preview car. The colour, plate
' and upgrade menus change that same preview, and the purchase branch finally hands it to the
' player. State is shared through Dealer fields: TaskScriptStatus is -1 outside the shop and 0
' while shopping, TestDrive counts test-drive phases, and ChangeCamera records which camera is
' live. Menus must be built parent first, because each Read method binds into a menu that an
' earlier call created.
Imports GTA
Imports GTA.Math
Imports System.Drawing
Imports GTA.Native
Imports INMNativeUI
Imports System.Windows.Forms

''' <summary>
''' One script instance owns all the menus and the Dealer. The game runs New once, then raises Tick
''' every frame for OnTick and Aborted for OnAborted when the script unloads.
''' </summary>
Public Class PDM
    Inherits Script

    ''' <summary>
    ''' Holds the shop positions, the blip, the camera settings and the per-visit state that every
    ''' handler reads and writes: the preview vehicle, its name and price, and the phase counters.
    ''' </summary>
    Public Dealer As Dealer
    ''' <summary>
    ''' The menu fields are assigned by the Read methods. ReadVehicles, ReadColorsPrimary and
    ''' ReadColorsSecondary receive their menu ByRef, so they assign the field passed in.
    ''' </summary>
    Public MainMenu As UIMenu, ConfirmMenu As UIMenu, CustomiseMenu As UIMenu, ConfirmMenu2 As UIMenu
    ''' <summary>
    ''' Category and colour submenus. Each stays Nothing until its Read method runs, so a handler
    ''' that touched one before the constructor finished would fail.
    ''' </summary>
    Public CompactMenu As UIMenu, CoupeMenu As UIMenu, SedanMenu As UIMenu, SportMenu As UIMenu, ClassicMenu As UIMenu,
        ExoticMenu As UIMenu, MuscleMenu As UIMenu, SuvMenu As UIMenu, ColorCategoryMenu As UIMenu, PriColorMenu As UIMenu,
        ClassicColorMenu As UIMenu, MetallicColorMenu As UIMenu, PearlColorMenu As UIMenu, MetalColorMenu As UIMenu,
        MatteColorMenu As UIMenu, ChromeColorMenu As UIMenu, PeaColorMenu As UIMenu, CPriColorMenu As UIMenu, ColorMenu As UIMenu,
        ColorCategoryMenu2 As UIMenu, SecColorMenu As UIMenu, ClassicColorMenu2 As UIMenu, MetallicColorMenu2 As UIMenu, PearlColorMenu2 As UIMenu,
        MetalColorMenu2 As UIMenu, MatteColorMenu2 As UIMenu, ChromeColorMenu2 As UIMenu, CSecColorMenu As UIMenu, PlateMenu As UIMenu
    ''' <summary>
    ''' Entries that open submenus through BindMenuToItem. The primary and secondary colour menus
    ''' get separate items with the same labels (the "2" items), so each menu keeps its own item
    ''' instances.
    ''' </summary>
    Public ItemCompact As New UIMenuItem(Resources.GetLangEntry("VC_COMPACT")),
        ItemCoupe As New UIMenuItem(Resources.GetLangEntry("VC_COUPE")),
        ItemSedan As New UIMenuItem(Resources.GetLangEntry("VC_SEDAN")),
        ItemSport As New UIMenuItem(Resources.GetLangEntry("VC_SPORT")),
        ItemClassic As New UIMenuItem(Resources.GetLangEntry("VC_CLASSIC")),
        ItemExotic As New UIMenuItem(Resources.GetLangEntry("VC_SUPER")),
        ItemMuscle As New UIMenuItem(Resources.GetLangEntry("VC_MUSCLE")),
        ItemSUV As New UIMenuItem(Resources.GetLangEntry("VC_SUV")),
        ItemCustomize As New UIMenuItem(Resources.GetLangEntry("BTN_CUSTOMIZE")),
        ItemConfirm As New UIMenuItem(Resources.GetLangEntry("BTN_CONFIRM")),
        ItemColor As New UIMenuItem(Resources.GetLangEntry("BTN_COLOR_NAME"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemClassicColor As New UIMenuItem(Resources.GetLangEntry("BTN_CLASSIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemClassicColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_CLASSIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemMetallicColor As New UIMenuItem(Resources.GetLangEntry("BTN_METALLIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemMetallicColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_METALLIC_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemPearlColor As New UIMenuItem(Resources.GetLangEntry("BTN_PEARL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemPearlColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_PEARL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemMetalColor As New UIMenuItem(Resources.GetLangEntry("BTN_METAL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemMetalColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_METAL_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemMatteColor As New UIMenuItem(Resources.GetLangEntry("BTN_MATTE_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemMatteColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_MATTE_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemChromeColor As New UIMenuItem(Resources.GetLangEntry("BTN_CHROME_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemChromeColor2 As New UIMenuItem(Resources.GetLangEntry("BTN_CHROME_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemCPriColor As New UIMenuItem(Resources.GetLangEntry("BTN_CUSTOM_PRIMARY"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemCSecColor As New UIMenuItem(Resources.GetLangEntry("BTN_CUSTOM_SECONDARY"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemPriColor As New UIMenuItem(Resources.GetLangEntry("BTN_PRIMARY_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemSecColor As New UIMenuItem(Resources.GetLangEntry("BTN_SECONDARY_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemPeaColor As New UIMenuItem(Resources.GetLangEntry("BTN_PEARLESCENT_COLOR"), Resources.GetLangEntry("BTN_COLOR_DESC")),
        ItemPlate As New UIMenuItem(Resources.GetLangEntry("BTN_PLATE_STYLE"), Resources.GetLangEntry("BTN_COLOR_DESC"))

    ''' <summary>
    ''' Config paths are built from the game's startup folder.
    ''' </summary>
    Public CompactFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\compact.cfg",
        CoupeFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\coupe.cfg",
        SedanFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\sedan.cfg",
        SportFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\sport.cfg",
        ClassicFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\classic.cfg",
        ExoticFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\exotic.cfg",
        MuscleFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\muscle.cfg",
        SUVFile As String = Application.StartupPath + "\scripts\CarDealership\Vehicles\PremiumDeluxeMotorsport\suv.cfg",
        CustomColour As String = Application.StartupPath + "\scripts\CarDealership\Customization\custom_color.cfg",
        ClassicColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\classic_color.cfg",
        MetallicColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\metallic_color.cfg",
        PearlColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\pearl_color.cfg",
        MetalColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\metal_color.cfg",
        MatteColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\matte_color.cfg",
        ChromeColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\chrome_color.cfg",
        PearlescentColor As String = Application.StartupPath + "\scripts\CarDealership\Customization\pearlescent_color.cfg",
        Plate As String = Application.StartupPath + "\scripts\CarDealership\Customization\plate.cfg"

    ''' <summary>
    ''' Shared pool that every Read method adds its menu to. OnTick calls ProcessMenus on it each
    ''' frame, and that call is what draws the menus and raises their events.
    ''' </summary>
    Public Shared _menuPool As MenuPool
    ''' <summary>
    ''' Caches the localized class names, sets up the Dealer and then builds the menus in dependency
    ''' order. Moving any Read call above the one that creates its parent menu would fail on a
    ''' Nothing parent.
    ''' </summary>
    Public Sub New()

        ' These cached class names are filled before any menu is built, so later readers see them
        ' in the game's current language.
        Resources.VC_COMPACT = Resources.GetLangEntry("VC_COMPACT")
        Resources.VC_COUPE = Resources.GetLangEntry("VC_COUPE")
        Resources.VC_SEDAN = Resources.GetLangEntry("VC_SEDAN")
        Resources.VC_SPORT = Resources.GetLangEntry("VC_SPORT")
        Resources.VC_CLASSIC = Resources.GetLangEntry("VC_CLASSIC")
        Resources.VC_SUPER = Resources.GetLangEntry("VC_SUPER")
        Resources.VC_MUSCLE = Resources.GetLangEntry("VC_MUSCLE")
        Resources.VC_SUV = Resources.GetLangEntry("VC_SUV")

        ' The Dealer receives its localized name, two positions and a red car blip. The remaining
        ' shop coordinates are assigned as properties below.
        Dealer = New Dealer(Resources.GetLangEntry("PREMIUM_DELUXE_MOTORSPORT"), New Vector3(-38.7736F, -1109.924F, 25.43802F),
                            BlipSprite.PersonalVehicleCar, BlipColor.Red, New Vector3(-44.45501F, -1096.976F, 26.42235F))
        Dealer.Blip.Scale = 1.2
        ' Camera, player and test-drive positions are fixed world coordinates. They are reused
        ' each time the player enters the shop or returns from a test drive.
        Dealer.CameraPos = New Vector3(-47.45673F, -1101.28F, 27.54757F)
        Dealer.CameraRot = New Vector3(-18.12634F, 0, -26.97177F)
        Dealer.CameraFOV = 50
        Dealer.PlayerPos = New Vector3(-51.56961F, -1102.29F, 26.42234F)
        Dealer.PlayerHeading = 250.6701
        Dealer.TestDrivePos = New Vector3(-56.79958F, -1110.868F, 26.43581F)
        ' The interior set and the missing props are loaded once here, so the showroom exists
        ' before any preview car is spawned in it.
        Resources.ToggleIPL("shr_int", "fakeint")
        Resources.LoadMissingProps()

        ' The pool must exist before ReadMainMenu, because every Read method adds its menu to it.
        _menuPool = New MenuPool()
        ' ReadMainMenu must come first, because each ReadVehicles call binds its category under
        ' MainMenu.
        ReadMainMenu()
        ' Each call fills the category field passed ByRef and links it to the matching main-menu
        ' item. The subtitle is the class name in red and upper case.
        ReadVehicles(CompactFile, CompactMenu, "~r~" & Resources.GetLangEntry("VC_COMPACT").ToUpper, ItemCompact)
        ReadVehicles(CoupeFile, CoupeMenu, "~r~" & Resources.GetLangEntry("VC_COUPE").ToUpper, ItemCoupe)
        ReadVehicles(SedanFile, SedanMenu, "~r~" & Resources.GetLangEntry("VC_SEDAN").ToUpper, ItemSedan)
        ReadVehicles(SportFile, SportMenu, "~r~" & Resources.GetLangEntry("VC_SPORT").ToUpper, ItemSport)
        ReadVehicles(ClassicFile, ClassicMenu, "~r~" & Resources.GetLangEntry("VC_CLASSIC").ToUpper, ItemClassic)
        ReadVehicles(ExoticFile, ExoticMenu, "~r~" & Resources.GetLangEntry("VC_SUPER").ToUpper, ItemExotic)
        ReadVehicles(MuscleFile, MuscleMenu, "~r~" & Resources.GetLangEntry("VC_MUSCLE").ToUpper, ItemMuscle)
        ReadVehicles(SUVFile, SuvMenu, "~r~" & Resources.GetLangEntry("VC_SUV").ToUpper, ItemSUV)
        ' ReadConfirm comes before ReadCustomize, which binds under ConfirmMenu. ReadCustomize in
        ' turn comes before ReadColorCategory and ReadPlate, which bind under CustomiseMenu.
        ReadConfirm()
        ReadCustomize()
        ReadColorCategory()
        ReadPlate()
        ' ColorMenu exists at this point, so the primary, secondary and both custom-colour menus
        ' can bind under it.
        ReadColorPrimary()
        ReadColorSecondary()
        ReadCustomPrimaryColor()
        ReadCustomSecondaryColor()
        ' These calls need PriColorMenu from ReadColorPrimary. The same six palette files are read
        ' again below for the secondary side, so editing one file changes both sides.
        ReadColorsPrimary(ClassicColor, ClassicColorMenu, "~r~" & Resources.GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor)
        ReadColorsPrimary(MetallicColor, MetallicColorMenu, "~r~" & Resources.GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor)
        ReadColorsPrimary(PearlColor, PearlColorMenu, "~r~" & Resources.GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor)
        ReadColorsPrimary(MetalColor, MetalColorMenu, "~r~" & Resources.GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor)
        ReadColorsPrimary(MatteColor, MatteColorMenu, "~r~" & Resources.GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor)
        ReadColorsPrimary(ChromeColor, ChromeColorMenu, "~r~" & Resources.GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor)
        ' Pearlescent options also hang under PriColorMenu, through ItemPeaColor, which
        ' ReadColorPrimary already added there.
        ReadPearlescentColor()

        ' These bind under SecColorMenu. The secondary side has no pearlescent submenu.
        ReadColorsSecondary(ClassicColor, ClassicColorMenu2, "~r~" & Resources.GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor2)
        ReadColorsSecondary(MetallicColor, MetallicColorMenu2, "~r~" & Resources.GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor2)
        ReadColorsSecondary(PearlColor, PearlColorMenu2, "~r~" & Resources.GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor2)
        ReadColorsSecondary(MetalColor, MetalColorMenu2, "~r~" & Resources.GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor2)
        ReadColorsSecondary(MatteColor, MatteColorMenu2, "~r~" & Resources.GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor2)
        ReadColorsSecondary(ChromeColor, ChromeColorMenu2, "~r~" & Resources.GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor2)

    End Sub

    ''' <summary>
    ''' Builds the root category list. With RemoveImg set, the banner is a sprite written out from
    ''' the embedded image. Otherwise the menu uses the Rectangle banner and an offset of (0, -107).
    ''' Every other Read method repeats this same banner choice.
    ''' </summary>
    Public Sub ReadMainMenu()
        If My.Settings.RemoveImg = True Then
            MainMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("CATEGORY"))
            MainMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            MainMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("CATEGORY"), New Point(0, -107))
            MainMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(MainMenu)
        MainMenu.AddItem(ItemCompact)
        MainMenu.AddItem(ItemCoupe)
        MainMenu.AddItem(ItemSedan)
        MainMenu.AddItem(ItemSport)
        MainMenu.AddItem(ItemClassic)
        MainMenu.AddItem(ItemExotic)
        MainMenu.AddItem(ItemMuscle)
        MainMenu.AddItem(ItemSUV)
        ' RefreshIndex puts the highlight on the first entry once all items are in.
        MainMenu.RefreshIndex()
        ' Closing the root menu is how the player leaves the shop, and MenuCloseHandler does the
        ' cleanup.
        AddHandler MainMenu.OnMenuClose, AddressOf MenuCloseHandler
    End Sub

    ''' <summary>
    ''' Turns each entry of one vehicle class file into an item. The model goes in SubString1, the
    ''' price in SubInteger1 and the display name in SubString2. Highlighting an item spawns a
    ''' preview, and selecting it leads on to ConfirmMenu.
    ''' </summary>
    Public Sub ReadVehicles(File As String, ByRef MenuCategory As UIMenu, Subtitle As String, MenuItem As UIMenuItem)
        ' Parameters tells Reader which keys to parse. The loop reads price, make, gxt and model
        ' from each entry.
        Dim CFGFile As New Reader(File, Parameters)
        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            MenuCategory = New UIMenu("", Subtitle, New Point(0, -107))
            MenuCategory.SetBannerType(Rectangle)
        End If
        _menuPool.Add(MenuCategory)
        ' The five instructional buttons advertise the rotate, door and camera keys that OnTick
        ' handles while TaskScriptStatus is 0.
        MenuCategory.AddInstructionalButton(BtnRotLeft)
        MenuCategory.AddInstructionalButton(BtnRotRight)
        MenuCategory.AddInstructionalButton(BtnOpenDoor)
        MenuCategory.AddInstructionalButton(BtnCloseDoor)
        MenuCategory.AddInstructionalButton(BtnChangeCam)
        ' Entries are added in file order, so menu positions follow the file. An empty file yields
        ' a category with no items.
        For Index = 0 To CFGFile.Count - 1
            ' Dealer.Price is reused only to format the label. The price that is later charged
            ' comes from SubInteger1. For example, a price entry of 50000 is shown on the right as
            ' $50,000.
            Dealer.Price = CFGFile.Entry(Index)("price")
            ' The label is the make and the model, each looked up as game text and joined by a
            ' space.
            Dim Item As New UIMenuItem(Game.GetGXTEntry(CFGFile.Entry(Index)("make")) & " " & Game.GetGXTEntry(CFGFile.Entry(Index)("gxt")))
            MenuCategory.AddItem(Item)
            With Item
                .SetRightLabel("$" & Dealer.Price.ToString("###,###"))
                ' This model name is what Resources.CreateVehicle later spawns for the preview.
                .SubString1 = CFGFile.Entry(Index)("model")
                .SubInteger1 = CFGFile.Entry(Index)("price")
                .SubString2 = Game.GetGXTEntry(CFGFile.Entry(Index)("make")) & " " & Game.GetGXTEntry(CFGFile.Entry(Index)("gxt"))
                ' When the composed text contains NULL, both the shown text and SubString2 fall
                ' back to the gxt entry alone, without the make.
                If .Text.Contains("NULL") Then
                    .Text = Game.GetGXTEntry(CFGFile.Entry(Index)("gxt"))
                    .SubString2 = Game.GetGXTEntry(CFGFile.Entry(Index)("gxt"))
                End If
            End With
        Next
        MenuCategory.RefreshIndex()
        ' This binding makes the category open from its main-menu item.
        MainMenu.BindMenuToItem(MenuCategory, MenuItem)
        ' OnIndexChange previews each car as the highlight moves. OnItemSelect either previews the
        ' car or, if it is the one already shown, opens the purchase menu.
        AddHandler MenuCategory.OnItemSelect, AddressOf VehicleSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf VehicleChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the options menu under the purchase menu. The upgrade and plate-number entries are
    ''' created inline and are recognized in ItemSelectHandler only by their text. The colour and
    ''' plate-style entries open submenus.
    ''' </summary>
    Public Sub ReadCustomize()
        If My.Settings.RemoveImg = True Then
            CustomiseMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_CUSTOMIZE").ToUpper)
            CustomiseMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            CustomiseMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_CUSTOMIZE").ToUpper, New Point(0, -107))
            CustomiseMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(CustomiseMenu)
        CustomiseMenu.AddInstructionalButton(BtnRotLeft)
        CustomiseMenu.AddInstructionalButton(BtnRotRight)
        CustomiseMenu.AddInstructionalButton(BtnOpenDoor)
        CustomiseMenu.AddInstructionalButton(BtnCloseDoor)
        CustomiseMenu.AddInstructionalButton(BtnChangeCam)
        CustomiseMenu.AddItem(ItemColor)
        CustomiseMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_UPGRADE_NAME"), Resources.GetLangEntry("BTN_UPGRADE_DESC")))
        CustomiseMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_PLATE_NUMBER_NAME"), Resources.GetLangEntry("BTN_PLATE_NUMBER_DESC")))
        CustomiseMenu.AddItem(ItemPlate)
        CustomiseMenu.RefreshIndex()
        ' Requires ReadConfirm to have run. After this, ItemCustomize on ConfirmMenu opens this
        ' menu.
        ConfirmMenu.BindMenuToItem(CustomiseMenu, ItemCustomize)
        AddHandler CustomiseMenu.OnItemSelect, AddressOf ItemSelectHandler
    End Sub

    ''' <summary>
    ''' Colour hub with four entries. It has no handlers of its own, because each entry opens a
    ''' submenu that a later Read method binds.
    ''' </summary>
    Public Sub ReadColorCategory()
        If My.Settings.RemoveImg = True Then
            ColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_COLOR_NAME").ToUpper)
            ColorMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            ColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_COLOR_NAME").ToUpper, New Point(0, -107))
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
        ' Requires CustomiseMenu from ReadCustomize. After this, ItemColor there opens the hub.
        CustomiseMenu.BindMenuToItem(ColorMenu, ItemColor)
    End Sub

    ''' <summary>
    ''' Reads RGB entries from the custom colour file. The channels are split across fields: red in
    ''' SubInteger1, green in SubString2 and blue in SubString1. CPriColorChangeHandler reads them
    ''' back in that same layout.
    ''' </summary>
    Public Sub ReadCustomPrimaryColor()
        Dim CFGFile As New Reader(CustomColour, ParaCColors)
        If My.Settings.RemoveImg = True Then
            CPriColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper)
            CPriColorMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            CPriColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper, New Point(0, -107))
            CPriColorMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(CPriColorMenu)
        CPriColorMenu.AddInstructionalButton(BtnRotLeft)
        CPriColorMenu.AddInstructionalButton(BtnRotRight)
        CPriColorMenu.AddInstructionalButton(BtnOpenDoor)
        CPriColorMenu.AddInstructionalButton(BtnCloseDoor)
        CPriColorMenu.AddInstructionalButton(BtnChangeCam)
        ' Each entry becomes one swatch, in file order.
        For Index = 0 To CFGFile.Count - 1
            Dim Item = New UIMenuItem(CFGFile.Entry(Index)("name"))
            CPriColorMenu.AddItem(Item)
            With Item
                .SubInteger1 = CFGFile.Entry(Index)("red")
                .SubString2 = CFGFile.Entry(Index)("green")
                .SubString1 = CFGFile.Entry(Index)("blue")
            End With
        Next
        CPriColorMenu.RefreshIndex()
        ColorMenu.BindMenuToItem(CPriColorMenu, ItemCPriColor)
        ' Selecting a swatch only returns to the colour hub. The colour itself is applied when the
        ' highlight moves.
        AddHandler CPriColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler CPriColorMenu.OnIndexChange, AddressOf CPriColorChangeHandler
    End Sub

    ''' <summary>
    ''' Uses the same file and field layout as ReadCustomPrimaryColor. The file is read again so
    ''' this menu gets its own items, and highlights go to CSecColorChangeHandler instead.
    ''' </summary>
    Public Sub ReadCustomSecondaryColor()
        Dim CFGFile As New Reader(CustomColour, ParaCColors)
        If My.Settings.RemoveImg = True Then
            CSecColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper)
            CSecColorMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            CSecColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper, New Point(0, -107))
            CSecColorMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(CSecColorMenu)
        CSecColorMenu.AddInstructionalButton(BtnRotLeft)
        CSecColorMenu.AddInstructionalButton(BtnRotRight)
        CSecColorMenu.AddInstructionalButton(BtnOpenDoor)
        CSecColorMenu.AddInstructionalButton(BtnCloseDoor)
        CSecColorMenu.AddInstructionalButton(BtnChangeCam)
        For Index = 0 To CFGFile.Count - 1
            Dim Item = New UIMenuItem(CFGFile.Entry(Index)("name"))
            CSecColorMenu.AddItem(Item)
            With Item
                .SubInteger1 = CFGFile.Entry(Index)("red")
                .SubString2 = CFGFile.Entry(Index)("green")
                .SubString1 = CFGFile.Entry(Index)("blue")
            End With
        Next
        CSecColorMenu.RefreshIndex()
        ColorMenu.BindMenuToItem(CSecColorMenu, ItemCSecColor)
        AddHandler CSecColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler CSecColorMenu.OnIndexChange, AddressOf CSecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Groups the palette families and pearlescent for the primary colour. The order of these
    ''' AddItem calls sets the on-screen order, whatever order the submenus are built in.
    ''' </summary>
    Public Sub ReadColorPrimary()
        If My.Settings.RemoveImg = True Then
            PriColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_PRIMARY_COLOR").ToUpper)
            PriColorMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            PriColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_PRIMARY_COLOR").ToUpper, New Point(0, -107))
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
        ' ReadColorCategory must run first so that ColorMenu exists for this binding.
        ColorMenu.BindMenuToItem(PriColorMenu, ItemPriColor)
    End Sub

    ''' <summary>
    ''' Secondary counterpart of ReadColorPrimary. It uses the "2" items and has no pearlescent
    ''' entry.
    ''' </summary>
    Public Sub ReadColorSecondary()
        If My.Settings.RemoveImg = True Then
            SecColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_SECONDARY_COLOR").ToUpper)
            SecColorMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            SecColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_SECONDARY_COLOR").ToUpper, New Point(0, -107))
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
    ''' Builds one palette family for the primary colour from a file with name, code and type keys.
    ''' The code goes to SubInteger1 and the type text to SubString2, where PriColorChangeHandler
    ''' treats the type 1 specially.
    ''' </summary>
    Public Sub ReadColorsPrimary(File As String, ByRef MenuCategory As UIMenu, Subtitle As String, MenuItem As UIMenuItem)
        Dim CFGFile As New Reader(File, ParaColors)
        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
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
        For Index = 0 To CFGFile.Count - 1
            Dim Item = New UIMenuItem(CFGFile.Entry(Index)("name"))
            MenuCategory.AddItem(Item)
            With Item
                .SubInteger1 = CFGFile.Entry(Index)("code")
                .SubString2 = CFGFile.Entry(Index)("type")
            End With
        Next
        MenuCategory.RefreshIndex()
        ' PriColorMenu must already exist here, which ReadColorPrimary ensures earlier in the
        ' constructor.
        PriColorMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf PriColorChangeHandler
    End Sub

    ''' <summary>
    ''' Mirrors ReadColorsPrimary, but binds under SecColorMenu and previews through
    ''' SecColorChangeHandler, which ignores the type field.
    ''' </summary>
    Public Sub ReadColorsSecondary(File As String, ByRef MenuCategory As UIMenu, Subtitle As String, MenuItem As UIMenuItem)
        Dim CFGFile As New Reader(File, ParaColors)
        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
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
        For Index = 0 To CFGFile.Count - 1
            Dim Item = New UIMenuItem(CFGFile.Entry(Index)("name"))
            MenuCategory.AddItem(Item)
            With Item
                .SubInteger1 = CFGFile.Entry(Index)("code")
                .SubString2 = CFGFile.Entry(Index)("type")
            End With
        Next
        MenuCategory.RefreshIndex()
        SecColorMenu.BindMenuToItem(MenuCategory, MenuItem)
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler MenuCategory.OnIndexChange, AddressOf SecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the pearlescent list from its own file. Each highlight sets only the pearlescent
    ''' colour, through PeaColorChangeHandler.
    ''' </summary>
    Public Sub ReadPearlescentColor()
        Dim CFGFile As New Reader(PearlescentColor, ParaColors)
        If My.Settings.RemoveImg = True Then
            PeaColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper)
            PeaColorMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            PeaColorMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper, New Point(0, -107))
            PeaColorMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(PeaColorMenu)
        PeaColorMenu.AddInstructionalButton(BtnRotLeft)
        PeaColorMenu.AddInstructionalButton(BtnRotRight)
        PeaColorMenu.AddInstructionalButton(BtnOpenDoor)
        PeaColorMenu.AddInstructionalButton(BtnCloseDoor)
        PeaColorMenu.AddInstructionalButton(BtnChangeCam)
        For Index = 0 To CFGFile.Count - 1
            Dim Item = New UIMenuItem(CFGFile.Entry(Index)("name"))
            PeaColorMenu.AddItem(Item)
            With Item
                .SubInteger1 = CFGFile.Entry(Index)("code")
                .SubString2 = CFGFile.Entry(Index)("type")
            End With
        Next
        PeaColorMenu.RefreshIndex()
        PriColorMenu.BindMenuToItem(PeaColorMenu, ItemPeaColor)
        AddHandler PeaColorMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler PeaColorMenu.OnIndexChange, AddressOf PeaColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the plate styles from the plate file. The name becomes both the item text and
    ''' SubString2, and the index key goes to SubInteger1 for the native plate call.
    ''' </summary>
    Public Sub ReadPlate()
        Dim CFGFile As New Reader(Plate, ParaPlates)
        If My.Settings.RemoveImg = True Then
            PlateMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_PLATE_STYLE").ToUpper)
            PlateMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            PlateMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("BTN_PLATE_STYLE").ToUpper, New Point(0, -107))
            PlateMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(PlateMenu)
        PlateMenu.AddInstructionalButton(BtnRotLeft)
        PlateMenu.AddInstructionalButton(BtnRotRight)
        PlateMenu.AddInstructionalButton(BtnOpenDoor)
        PlateMenu.AddInstructionalButton(BtnCloseDoor)
        PlateMenu.AddInstructionalButton(BtnChangeCam)
        For Index = 0 To CFGFile.Count - 1
            Dim Item = New UIMenuItem(CFGFile.Entry(Index)("name"))
            PlateMenu.AddItem(Item)
            With Item
                .SubString2 = CFGFile.Entry(Index)("name")
                .SubInteger1 = CFGFile.Entry(Index)("index")
            End With
        Next
        PlateMenu.RefreshIndex()
        CustomiseMenu.BindMenuToItem(PlateMenu, ItemPlate)
        ' As with the colours, selecting only steps back, because the style was already applied on
        ' highlight.
        AddHandler PlateMenu.OnItemSelect, AddressOf ColorSelectHandler
        AddHandler PlateMenu.OnIndexChange, AddressOf PlateItemChangeHandler
    End Sub

    ''' <summary>
    ''' Purchase menu with customise, test-drive and confirm entries. It is shown by setting Visible
    ''' from VehicleSelectHandler and OnTick, and closing it returns to the category list through
    ''' ConfirmCloseHandler.
    ''' </summary>
    Public Sub ReadConfirm()
        If My.Settings.RemoveImg = True Then
            ConfirmMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("PURCHASE_ORDER"))
            ConfirmMenu.SetBannerType(Sprite.WriteFileFromResources(Reflection.Assembly.GetExecutingAssembly, "Car_Dealership.shopui_title_pdm.png"))
        Else
            ConfirmMenu = New UIMenu("", "~r~" & Resources.GetLangEntry("PURCHASE_ORDER"), New Point(0, -107))
            ConfirmMenu.SetBannerType(Rectangle)
        End If
        _menuPool.Add(ConfirmMenu)
        ConfirmMenu.AddInstructionalButton(BtnRotLeft)
        ConfirmMenu.AddInstructionalButton(BtnRotRight)
        ConfirmMenu.AddInstructionalButton(BtnOpenDoor)
        ConfirmMenu.AddInstructionalButton(BtnCloseDoor)
        ConfirmMenu.AddInstructionalButton(BtnChangeCam)
        ConfirmMenu.AddItem(ItemCustomize)
        ConfirmMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_TEST_DRIVE")))
        ConfirmMenu.AddItem(New UIMenuItem(Resources.GetLangEntry("BTN_CONFIRM")))
        ConfirmMenu.RefreshIndex()
        AddHandler ConfirmMenu.OnMenuClose, AddressOf ConfirmCloseHandler
        ' ItemSelectHandler is shared with CustomiseMenu and tells the entries apart by their
        ' text.
        AddHandler ConfirmMenu.OnItemSelect, AddressOf ItemSelectHandler
    End Sub

    ''' <summary>
    ''' Runs when the root menu closes, that is, when the player leaves the shop. The last viewed
    ''' vehicle is written to config.cfg. TaskScriptStatus goes back to -1, so the entry prompt
    ''' shows again and the showroom controls in OnTick stop.
    ''' </summary>
    Public Sub MenuCloseHandler(sender As UIMenu)
        Try
            ' The player is moved to the door position wherever they stood in the showroom.
            Game.Player.Character.Position = Dealer.ShopDoorVector
            CFGread.WriteCfgValue("pdmLastVehHash", My.Settings.pdm_LastVehHash, ".\Scripts\CarDealership\config.cfg")
            CFGread.WriteCfgValue("pdmLastVehName", My.Settings.pdm_LastVehName, ".\Scripts\CarDealership\config.cfg")
            Dealer.TaskScriptStatus = -1
            ' The preview is deleted only when a vehicle name is recorded. Both are set together
            ' on entry and on each highlight.
            If Dealer.SelectedVehicle IsNot Nothing Then
                Dealer.SelectedVehicle = Nothing
                Dealer.VehiclePreview.Delete()
            End If
            ' Destroying the scripted cameras and clearing RenderingCamera hands the view back to
            ' the gameplay camera.
            World.DestroyAllCameras()
            World.RenderingCamera = Nothing
            HideHud = False
            Dealer.VehicleName = Nothing
            Dealer.ShowVehicleName = False
            ' Each list goes back to its first entry, so the next visit starts at the top.
            ClassicMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            CompactMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            CoupeMenu.RefreshIndex()
            ExoticMenu.RefreshIndex()
            MainMenu.RefreshIndex()
            MuscleMenu.RefreshIndex()
            SedanMenu.RefreshIndex()
            SportMenu.RefreshIndex()
            SuvMenu.RefreshIndex()
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Backing out of the purchase menu reopens the category list and resets the highlights. The
    ''' preview car stays where it is.
    ''' </summary>
    Public Sub ConfirmCloseHandler(sender As UIMenu)
        Try
            MainMenu.Visible = True
            ClassicMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            CompactMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            CoupeMenu.RefreshIndex()
            ExoticMenu.RefreshIndex()
            MainMenu.RefreshIndex()
            MuscleMenu.RefreshIndex()
            SedanMenu.RefreshIndex()
            SportMenu.RefreshIndex()
            SuvMenu.RefreshIndex()
        Catch ex As Exception
            logger.Log(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting the car that is already previewed opens ConfirmMenu and fixes the price. This is
    ''' the usual case, since highlighting already previews the car. Selecting any other car spawns
    ''' its preview the way VehicleChangeHandler does, and a second select is then needed to buy it.
    ''' </summary>
    Public Sub VehicleSelectHandler(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)
        If selectedItem.Text = Dealer.VehicleName Then
            sender.Visible = False
            ' The category menu is hidden and ConfirmMenu is shown directly by setting Visible,
            ' not through a binding.
            ConfirmMenu.Visible = True
            Dealer.VehiclePrice = selectedItem.SubInteger1
            Dealer.VehicleName = selectedItem.Text
            Dealer.ShowVehicleName = True
        Else
            Dealer.SelectedVehicle = selectedItem.SubString2
            ' The old preview is deleted before the new one is created, so at most one preview car
            ' stands in the showroom.
            If Dealer.VehiclePreview Is Nothing Then
                Dealer.VehiclePreview = Resources.CreateVehicle(selectedItem.SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            Else
                Dealer.VehiclePreview.Delete()
                Dealer.VehiclePreview = Resources.CreateVehicle(selectedItem.SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            End If
            ' Next(0, 160) gives colour indices 0 to 159. Primary, secondary and pearlescent are
            ' drawn independently on this path.
            Dim Rand As New Random
            Dealer.VehiclePreview.PrimaryColor = Rand.Next(0, 160)
            Dealer.VehiclePreview.SecondaryColor = Rand.Next(0, 160)
            Dealer.VehiclePreview.PearlescentColor = Rand.Next(0, 160)
            ' VehicleName comes from the item text, so selecting the same item again matches the
            ' first branch and goes on to the purchase.
            Dealer.VehicleName = sender.MenuItems(index).Text
            Dealer.ShowVehicleName = True
            ' Radius is the shared yaw angle, so the new car keeps the current turntable heading
            ' instead of resetting to a fixed one.
            Dealer.VehiclePreview.Rotation = New Vector3(0, 0, Radius)
            ' The preview cannot be driven or entered until a test drive or a purchase unlocks it.
            Dealer.VehiclePreview.IsDriveable = False
            Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Dealer.VehiclePreview.DirtLevel = 0
            Dealer.VehiclePrice = selectedItem.SubInteger1
            ' The hash and name are saved at once, so the next entry into the shop can respawn
            ' this car from the settings.
            My.Settings.pdm_LastVehHash = Dealer.VehiclePreview.Model.Hash
            My.Settings.pdm_LastVehName = Dealer.VehicleName
            My.Settings.Save()
        End If
    End Sub


    ''' <summary>
    ''' Runs on every highlight move, so scrolling through a category spawns, colours and prices
    ''' each car in turn. It leaves VehicleName equal to the highlighted text, which
    ''' VehicleSelectHandler then matches to move on to the purchase.
    ''' </summary>
    Public Sub VehicleChangeHandler(sender As UIMenu, index As Integer)
        Try
            Dealer.SelectedVehicle = sender.MenuItems(index).SubString2
            If Dealer.VehiclePreview Is Nothing Then
                Dealer.VehiclePreview = Resources.CreateVehicle(sender.MenuItems(index).SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            Else
                Dealer.VehiclePreview.Delete()
                Dealer.VehiclePreview = Resources.CreateVehicle(sender.MenuItems(index).SubString1, Dealer.VehiclePreviewPos, 6.122209F)
            End If
            Dim Rand As New Random
            ' One random index is used for both primary and secondary here, so a highlighted car
            ' shows a single body colour, unlike the select path. Trim and dashboard also get
            ' random values.
            Dim ColourVeh As Integer = Rand.Next(0, 160)
            Dealer.VehiclePreview.PrimaryColor = ColourVeh
            Dealer.VehiclePreview.SecondaryColor = ColourVeh
            Dealer.VehiclePreview.PearlescentColor = Rand.Next(0, 160)
            Dealer.VehiclePreview.TrimColor = Rand.Next(0, 160)
            Dealer.VehiclePreview.DashboardColor = Rand.Next(0, 160)
            Dealer.VehicleName = sender.MenuItems(index).Text
            Dealer.ShowVehicleName = True
            Dealer.VehiclePreview.Rotation = New Vector3(0, 0, Radius)
            Dealer.VehiclePreview.IsDriveable = False
            Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Dealer.VehiclePreview.DirtLevel = 0
            Dealer.VehiclePrice = sender.MenuItems(index).SubInteger1
            My.Settings.pdm_LastVehHash = Dealer.VehiclePreview.Model.Hash
            My.Settings.pdm_LastVehName = Dealer.VehicleName
            My.Settings.Save()
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all the colour and plate submenus. The choice is already on the car from the
    ''' highlight, so selecting just returns to the parent menu and stops the engine.
    ''' </summary>
    Public Sub ColorSelectHandler(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)
        sender.GoBack()
        Dealer.VehiclePreview.EngineRunning = False
    End Sub


    ''' <summary>
    ''' Shows a palette colour on the preview as the highlight moves. With RemoveColor on, both
    ''' custom RGB colours are cleared first, so the palette index is not left sitting alongside an
    ''' earlier custom colour.
    ''' </summary>
    Public Sub PriColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR, Dealer.VehiclePreview)
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR, Dealer.VehiclePreview)
            End If
            ' Entries whose type is the text 1 also set the pearlescent colour to the same code.
            ' For example, code 5 with type 1 sets both primary and pearlescent to 5.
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
    ''' Secondary colour preview. The type field is not read, so a type 1 entry changes only the
    ''' secondary colour.
    ''' </summary>
    Public Sub SecColorChangeHandler(sender As UIMenu, index As Integer)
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
    ''' There is no RemoveColor handling here; the pearlescent index is set directly.
    ''' </summary>
    Public Sub PeaColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            Dealer.VehiclePreview.PearlescentColor = sender.MenuItems(index).SubInteger1
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the highlighted plate style by its index through the native call.
    ''' </summary>
    Public Sub PlateItemChangeHandler(sender As UIMenu, index As Integer)
        Try
            Native.Function.Call(Hash.SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX, Dealer.VehiclePreview, sender.MenuItems(index).SubInteger1)
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Red comes from SubInteger1, and green and blue come from the text fields, which are
    ''' converted to integers when passed to Color.FromArgb. An entry of red 255, green 128 and blue
    ''' 0 gives the opaque colour (255, 255, 128, 0). Non-numeric text throws and is logged. With
    ''' RemoveColor on, both palette colours are first set to index 0.
    ''' </summary>
    Public Sub CPriColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Dealer.VehiclePreview, 0, 0)
            End If
            Dealer.VehiclePreview.CustomPrimaryColor = Color.FromArgb(255, sender.MenuItems(index).SubInteger1, sender.MenuItems(index).SubString2, sender.MenuItems(index).SubString1)
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same conversion as the primary handler but sets the custom secondary colour. The
    ''' RemoveColor reset still sets both palette colours to 0, not only the secondary.
    ''' </summary>
    Public Sub CSecColorChangeHandler(sender As UIMenu, index As Integer)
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
    ''' Serves both ConfirmMenu and CustomiseMenu and picks the action by comparing the item text
    ''' with localized entries, so changing a language entry changes which branch runs. The first
    ''' chain handles purchase and test drive. The second, separate chain handles upgrades and plate
    ''' text.
    ''' </summary>
    Public Sub ItemSelectHandler(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)
        Try
            If selectedItem.Text = Resources.GetLangEntry("BTN_CONFIRM") Then
                ' The purchase needs at least the price in cash. With 49,999 in cash, a 50,000
                ' car is refused, while 50,000 buys it and leaves 0.
                If PlayerCash >= Dealer.VehiclePrice Then
                    ' The fade-out and the one-second wait hide the camera switch and the
                    ' teleport. The screen fades back in once the car is placed.
                    Game.FadeScreenOut(500)
                    Script.Wait(1000)
                    ' Money becomes cash minus price. For example, 80,000 in cash minus a 50,000
                    ' car leaves 30,000.
                    GamePlayer.Money = PlayerCash - Dealer.VehiclePrice
                    ' The menu is hidden and the cameras dropped before the car moves, so the
                    ' gameplay view is in place when the fade ends.
                    ConfirmMenu.Visible = False
                    World.DestroyAllCameras()
                    World.RenderingCamera = Nothing
                    Dealer.VehiclePreview.IsDriveable = True
                    Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked
                    Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
                    Dealer.VehiclePreview.Position = Dealer.TestDrivePos
                    ' Seat -1 is the driver's seat, so the buyer ends up behind the wheel.
                    Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Dealer.VehiclePreview, -1)
                    ' After MarkAsNoLongerNeeded the game owns the car. Clearing VehiclePreview
                    ' makes the next visit spawn a fresh preview instead of deleting the bought
                    ' car.
                    Dealer.VehiclePreview.MarkAsNoLongerNeeded()
                    Dealer.VehiclePreview = Nothing
                    HideHud = False
                    Script.Wait(500)
                    Game.FadeScreenIn(500)
                    Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PROPERTY_PURCHASE", "HUD_AWARDS", False)
                    ' SelectedVehicle still holds the bought car's display name here and is
                    ' cleared only after the message uses it.
                    BigMessageThread.MessageInstance.ShowWeaponPurchasedMessage("~y~" & Resources.GetLangEntry("VEHICLE_PURCHASED"), "~w~" & Dealer.SelectedVehicle, 0, 5000)
                    Dealer.SelectedVehicle = Nothing
                    Dealer.VehicleName = Nothing
                    Dealer.ShowVehicleName = False
                    ' Resetting to -1 ends the shop session, so the entry prompt and the Context
                    ' key work again.
                    Dealer.TaskScriptStatus = -1
                Else
                    ' The refusal notice picks a bank sender by the current player character's
                    ' name. Any other name gets the same sender as the first case.
                    If Resources.PlayerName = "Michael" Then
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("MAZE_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, Resources.IconType.RightJumpingArrow)
                    ElseIf Resources.PlayerName = "Franklin" Then
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("FLEECA_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_FLEECA", True, Resources.IconType.RightJumpingArrow)
                    ElseIf Resources.PlayerName = "Trevor" Then
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("BOL_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_BOL", True, Resources.IconType.RightJumpingArrow)
                    Else
                        Resources.DisplayNotificationThisFrame(Resources.GetLangEntry("MAZE_BANK"), Resources.GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), Resources.GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, Resources.IconType.RightJumpingArrow)
                    End If
                End If
            ElseIf selectedItem.Text = Resources.GetLangEntry("BTN_TEST_DRIVE") Then
                ' Test drive: the player is warped in, the car is unlocked and moved to the
                ' test-drive spot, and TestDrive is stepped up. OnTick then watches the counter to
                ' bring the player back.
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Dealer.VehiclePreview, -1)
                ConfirmMenu.Visible = False
                World.DestroyAllCameras()
                World.RenderingCamera = Nothing
                Dealer.VehiclePreview.IsDriveable = True
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
                Resources.DisplayHelpTextThisFrame(Resources.GetLangEntry("HELP_TEST_DRIVE"))
                ' From 1 this makes 2. OnTick moves it to 3 once the player is in a vehicle and
                ' ends the drive while it is 3.
                Dealer.TestDrive += 1
                HideHud = False
                Dealer.VehiclePreview.Position = Dealer.TestDrivePos
                Script.Wait(500)
                Game.FadeScreenIn(500)
                ' Hiding the name stops the showroom text from drawing. OnTick shows it again when
                ' it brings the car back.
                Dealer.ShowVehicleName = False

            End If
            ' This chain is separate from the one above, so it is checked on every selection,
            ' including confirm and test drive.
            If selectedItem.Text = Resources.GetLangEntry("BTN_UPGRADE_NAME") Then
                ' Mod kit 0 is set first so that the following SetMod calls take effect on the
                ' preview.
                Native.Function.Call(Hash.SET_VEHICLE_MOD_KIT, Dealer.VehiclePreview.Handle, 0)
                ' Fixed upgrade levels are applied without adding anything to VehiclePrice.
                Dealer.VehiclePreview.SetMod(VehicleMod.Suspension, 3, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Engine, 3, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Brakes, 2, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Transmission, 2, True)
                Dealer.VehiclePreview.SetMod(VehicleMod.Armor, 4, True)
                Dealer.VehiclePreview.ToggleMod(VehicleToggleMod.XenonHeadlights, True)
                Dealer.VehiclePreview.ToggleMod(VehicleToggleMod.Turbo, True)
                ' Burst-proof tyres are part of the same upgrade package.
                Native.Function.Call(Hash.SET_VEHICLE_TYRES_CAN_BURST, Dealer.VehiclePreview, False)
            ElseIf selectedItem.Text = Resources.GetLangEntry("BTN_PLATE_NUMBER_NAME") Then
                ' The current plate is offered as the default text, and 9 is the input length
                ' limit. An empty result leaves the plate unchanged.
                Dim PlateText As String = Game.GetUserInput(Dealer.VehiclePreview.NumberPlate, 9)
                If PlateText <> "" Then
                    Dealer.VehiclePreview.NumberPlate = PlateText
                    ' After the input box, the camera mode recorded in ChangeCamera is set up
                    ' again: 0 means the gameplay camera, and 1 recreates the shop camera.
                    If Dealer.ChangeCamera = 0 Then
                        World.DestroyAllCameras()
                        World.RenderingCamera = Nothing
                    ElseIf Dealer.ChangeCamera = 1 Then
                        Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                        World.RenderingCamera = Dealer.Camera
                        Dealer.Camera.Shake(CameraShake.Hand, 0.4)
                    End If
                End If
            End If
        Catch ex As Exception
            logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every frame. Each stage has its own Try, so a failure in one is logged without skipping
    ''' menu processing or the stages after it.
    ''' </summary>
    Public Sub OnTick(o As Object, e As EventArgs) Handles MyBase.Tick
        Try
            ' Menus are drawn, and their events raised, only through this call.
            _menuPool.ProcessMenus()
        Catch ex As Exception
            logger.Log("Error Menu Pool " & ex.Message & " " & ex.StackTrace)
        End Try
        Try
            ' The blip is hidden during missions or at a wanted level above 1. The door marker is
            ' drawn only while ShopDoorDist is under 100.
            If Game.MissionFlag Or GamePlayer.WantedLevel > 1 Then
                Dealer.Blip.Alpha = 0
            Else
                Dealer.Blip.Alpha = 255

                If Dealer.ShopDoorDist < 100 Then
                    World.DrawMarker(MarkerType.VerticalCylinder, Dealer.ShopDoorVector, Vector3.Zero, Vector3.Zero, New Vector3(2, 2, 1), Color.Red)
                End If
            End If
        Catch ex As Exception
            logger.Log("Error Blip Visible " & ex.Message & " " & ex.StackTrace)
        End Try

        Try
            ' The entry prompt needs the player on foot, alive, with ShopDoorDist under 3, no
            ' wanted level and no session running. With a wanted level of 1 or more near the door,
            ' the game's lose-wanted text shows instead.
            If Not GamePlayerChar.IsInVehicle AndAlso Not GamePlayerChar.IsDead AndAlso Dealer.ShopDoorDist < 3 AndAlso GamePlayer.WantedLevel = 0 AndAlso Dealer.TaskScriptStatus = -1 Then
                Resources.DisplayHelpTextThisFrame(Resources.GetLangEntry("HELP_ENTER_SHOP") & Resources.GetLangEntry("PREMIUM_DELUXE_MOTORSPORT") & ".")
            ElseIf Not GamePlayerChar.IsInVehicle AndAlso Not GamePlayerChar.IsDead AndAlso Dealer.ShopDoorDist < 3 AndAlso GamePlayer.WantedLevel >= 1 Then
                Native.Function.Call(Hash.DISPLAY_HELP_TEXT_THIS_FRAME, "LOSE_WANTED", 0)
            End If

            ' Ends a test drive when TestDrive is 3 and either the player has left the car or
            ' ShopDoorDist is above 450. Both branches return the player, the car and the camera
            ' to the showroom, reopen ConfirmMenu and set the counter back to 1.
            If Dealer.TestDrive = 3 AndAlso Not GamePlayerChar.IsInVehicle Then
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                ConfirmMenu.Visible = True
                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4)
                Dealer.VehiclePreview.IsDriveable = False
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                GamePlayerChar.Position = Dealer.PlayerPos
                GamePlayerChar.Heading = Dealer.PlayerHeading
                Dealer.VehiclePreview.Position = Dealer.VehiclePreviewPos
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
                ' The car is repaired and its doors shut before it is shown in the showroom again.
                Native.Function.Call(Hash.SET_VEHICLE_FIXED, Dealer.VehiclePreview)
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
                Dealer.Camera.Shake(CameraShake.Hand, 0.4)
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

            ' Context near the door starts a session only when TaskScriptStatus is -1, so repeated
            ' presses during a visit do nothing.
            If Game.IsControlJustPressed(0, GTA.Control.Context) AndAlso Dealer.ShopDoorDist < 3 AndAlso Not GamePlayerChar.IsInVehicle AndAlso GamePlayer.WantedLevel = 0 Then
                If Dealer.TaskScriptStatus = -1 Then
                    Dealer.TaskScriptStatus = 0
                    Game.FadeScreenOut(500)
                    Script.Wait(1000)
                    MainMenu.Visible = True
                    ' ChangeCamera 1 records that the scripted shop camera is active.
                    Dealer.ChangeCamera = 1
                    Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                    World.RenderingCamera = Dealer.Camera
                    Dealer.Camera.Shake(CameraShake.Hand, 0.4)
                    GamePlayerChar.Position = Dealer.PlayerPos
                    GamePlayerChar.Heading = Dealer.PlayerHeading
                    HideHud = True
                    ' The preview is rebuilt from the saved hash and name, so the showroom opens
                    ' on the last car viewed.
                    Dealer.SelectedVehicle = My.Settings.pdm_LastVehName
                    If Dealer.VehiclePreview Is Nothing Then
                        Dealer.VehiclePreview = Resources.CreateVehicleFromHash(My.Settings.pdm_LastVehHash, Dealer.VehiclePreviewPos, 6.122209F)
                    Else
                        Dealer.VehiclePreview.Delete()
                        Dealer.VehiclePreview = Resources.CreateVehicleFromHash(My.Settings.pdm_LastVehHash, Dealer.VehiclePreviewPos, 6.122209F)
                    End If
                    Dealer.VehicleName = Dealer.SelectedVehicle
                    Dealer.ShowVehicleName = True
                    Dealer.VehiclePreview.Rotation = New Vector3(0, 0, Radius)
                    Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                    Dealer.VehiclePreview.DirtLevel = 0
                    Script.Wait(500)
                    Game.FadeScreenIn(500)
                End If

            End If

            ' Holding a rotate key turns the car 2 degrees per frame and stops the auto-spin, and
            ' releasing either key restarts it. Only one branch of this chain runs per frame, so a
            ' held key takes precedence over the release checks.
            If Game.IsControlPressed(0, GTA.Control.ParachuteBrakeLeft) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = False
                Radius += 2
                Dealer.VehiclePreview.Rotation = New Vector3(0, 0, Radius)
            ElseIf Game.IsControlPressed(0, GTA.Control.ParachuteBrakeRight) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = False
                Radius -= 2
                Dealer.VehiclePreview.Rotation = New Vector3(0, 0, Radius)
            ElseIf Game.IsControlJustReleased(0, GTA.Control.ParachuteBrakeLeft) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = True
            ElseIf Game.IsControlJustReleased(0, GTA.Control.ParachuteBrakeRight) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = True
            ElseIf Game.IsControlJustPressed(0, GTA.Control.SelectWeaponUnarmed) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackLeftDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackRightDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontRightDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.Hood, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.Trunk, False, False)
            ElseIf Game.IsControlJustPressed(0, GTA.Control.SelectWeaponMelee) AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
            ElseIf Game.IsControlJustPressed(0, GTA.Control.VehicleRoof) AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.TaskScriptStatus = 0 Then
                If Dealer.VehiclePreview.RoofState = VehicleRoofState.Closed Then
                    Native.Function.Call(Hash.LOWER_CONVERTIBLE_ROOF, Dealer.VehiclePreview, False)
                Else
                    Native.Function.Call(Hash.RAISE_CONVERTIBLE_ROOF, Dealer.VehiclePreview, False)
                End If
            End If

            ' NextCamera toggles ChangeCamera between 1 and 0. ElseIf is needed here: with two
            ' separate Ifs, the second would see the freshly decremented 0 and recreate the camera
            ' in the same frame.
            If Game.IsControlJustPressed(0, GTA.Control.NextCamera) AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.ChangeCamera = 1 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                World.DestroyAllCameras()
                World.RenderingCamera = Nothing
                Dealer.ChangeCamera -= 1
            ElseIf Game.IsControlJustPressed(0, GTA.Control.NextCamera) AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.ChangeCamera = 0 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4)
                Dealer.ChangeCamera += 1
            End If
        Catch ex As Exception
            logger.Log("Error keypress " & ex.Message & " " & ex.StackTrace)

        End Try

        Try
            ' The auto-spin adds 1 degree per frame while allowed, and the Nothing check keeps it
            ' from running when there is no preview.
            If Dealer.VehicleSpin = True AndAlso Dealer.ShopDoorDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Not Dealer.VehiclePreview Is Nothing AndAlso Dealer.TaskScriptStatus = 0 Then
                Radius += 1
                Dealer.VehiclePreview.Rotation = New Vector3(0, 0, Radius)
            End If

            ' VehicleName <> Nothing is also false for an empty string, because VB compares
            ' Nothing as an empty string. Chinese, Korean and Japanese draw the name in the UI
            ' default font and other languages in the title font, all at the same screen
            ' positions.
            If Dealer.ShowVehicleName = True AndAlso Dealer.VehicleName <> Nothing AndAlso Dealer.ShopDoorDist < 40 AndAlso Dealer.TaskScriptStatus = 0 Then
                Select Case Game.Language.ToString
                    Case "Chinese"
                        Resources.DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, Resources.GTAFont.UIDefault, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                        Resources.DrawText(Resources.GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, Resources.GTAFont.Script, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                    Case "Korean"
                        Resources.DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, Resources.GTAFont.UIDefault, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                        Resources.DrawText(Resources.GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, Resources.GTAFont.Script, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                    Case "Japanese"
                        Resources.DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, Resources.GTAFont.UIDefault, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                        Resources.DrawText(Resources.GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, Resources.GTAFont.Script, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                    Case Else
                        Resources.DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, Resources.GTAFont.Title, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                        Resources.DrawText(Resources.GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, Resources.GTAFont.Script, Resources.GTAFontAlign.Right, Resources.GTAFontStyleOptions.DropShadow)
                End Select
            End If
        Catch ex As Exception
            logger.Log("Error Spin Car Name " & ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the blip when the script is aborted, so it does not stay on the map.
    ''' </summary>
    Public Sub OnAborted() Handles MyBase.Aborted
        Try
            Dealer.Blip.Remove()
        Catch ex As Exception
            logger.Log(ex.Message & ex.StackTrace)
        End Try

    End Sub
End Class

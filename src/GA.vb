' Runs a boat dealership inside the game: the constructor builds a tree of INMNativeUI menus from
' cfg files, and OnTick then drives each shop visit frame by frame. Each builder binds its new
' menu under a parent menu field that an earlier builder set. The call order in the constructor is
' therefore fixed. Pressing the context control at the shop door sets Dealer.TaskScriptStatus to
' 0, spawns a preview boat and switches to a fixed camera. Index-change handlers then swap or
' repaint that boat live, and select handlers move on to confirmation, a test drive or the
' purchase. Closing the main menu or buying sets the status back to -1, and the last previewed
' boat's hash and name persist in My.Settings for the next entry.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Drawing

Imports INMNativeUI

''' <summary>
''' Inheriting Script makes the script host raise Tick and Aborted, which OnTick and OnAborted
''' handle. The menu fields below are filled by the constructor, and the handlers and OnTick read
''' them as already built.
''' </summary>
Public Class GA
    Inherits Script

    '// Declare Dealership
    Public Dealer as Dealer

    '// Declare Main Menu
    Public MainMenu As UIMenu

    '// Declare Purchase Menu
    Public ConfirmMenu As UIMenu

    '// Declare Customization Menu
    Public CustomiseMenu as UIMenu

    '// Declare Purchase Menu
    Public ConfirmMenu2 As UIMenu

    '// Declare Boat Menu
    Public BoatMenu As UIMenu

    '// Declare ColorCategory Menu
    Public ColorCategoryMenu As UIMenu

    '// Declare PriColor Menu
    Public PriColorMenu As UIMenu

    '// Declare ClassicColor RADIO Menu
    Public ClassicColorMenu As UIMenu

    '// Declare MetallicColor RADIO Menu
    Public MetallicColorMenu As UIMenu

    '// Declare PearlColor RADIO Menu
    Public PearlColorMenu As UIMenu

    '// Declare MetalColor RADIO Menu
    Public MetalColorMenu As UIMenu

    '// Declare MatteColor RADIO Menu
    Public MatteColorMenu As UIMenu

    '// Declare ChromeColor RADIO Menu
    Public ChromeColorMenu As UIMenu

    '// Declare PeaColor Menu
    Public PeaColorMenu As UIMenu

    '// Declare CPriColor Menu
    Public CPriColorMenu As UIMenu

    '// Declare Color Menu
    Public ColorMenu As UIMenu

    '// Declare ColorCategory Menu
    Public ColorCategoryMenu2 As UIMenu

    '// Declare SecColor Menu
    Public SecColorMenu As UIMenu

    '// Declare ClassicColor RADIO Menu
    Public ClassicColorMenu2 As UIMenu

    '// Declare MetallicColor RADIO Menu
    Public MetallicColorMenu2 As UIMenu

    '// Declare PearlColor RADIO Menu
    Public PearlColorMenu2 As UIMenu

    '// Declare MetalColor RADIO Menu
    Public MetalColorMenu2 As UIMenu

    '// Declare MatteColor RADIO Menu
    Public MatteColorMenu2 As UIMenu

    '// Declare ChromeColor RADIO Menu
    Public ChromeColorMenu2 As UIMenu

    '// Declare CSecColor Menu
    Public CSecColorMenu As UIMenu

    '// Declare Plate Menu
    Public PlateMenu As UIMenu

    '// Declare Menu Items
    Public ItemBoat As New UIMenuItem(GetLangEntry("VC_BOAT"))
    ''' <summary>
    ''' Opens CustomiseMenu from the purchase menu. ReadConfirm adds it to ConfirmMenu and
    ''' ReadCustomize binds the submenu to it, so ReadConfirm has to run first.
    ''' </summary>
    Public ItemCustomize As New UIMenuItem(GetLangEntry("BTN_CUSTOMIZE"))
    Public ItemConfirm As New UIMenuItem(GetLangEntry("BTN_CONFIRM"))

    ''' <summary>
    ''' Leads from CustomiseMenu to ColorMenu. Field initializers like this one call GetLangEntry
    ''' before the constructor body runs, so language lookups must already work when the script is
    ''' created.
    ''' </summary>
    Public ItemColor As New UIMenuItem(GetLangEntry("BTN_COLOR_NAME"), GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' Primary-side button for the classic family. ItemClassicColor2 is a separate object with the
    ''' same text, so PriColorMenu and SecColorMenu can each bind their own button to a different
    ''' submenu. The same pairing holds for every family below.
    ''' </summary>
    Public ItemClassicColor As New UIMenuItem(GetLangEntry("BTN_CLASSIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemClassicColor2 As New UIMenuItem(GetLangEntry("BTN_CLASSIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetallicColor As New UIMenuItem(GetLangEntry("BTN_METALLIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetallicColor2 As New UIMenuItem(GetLangEntry("BTN_METALLIC_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPearlColor As New UIMenuItem(GetLangEntry("BTN_PEARL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemPearlColor2 As New UIMenuItem(GetLangEntry("BTN_PEARL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetalColor As New UIMenuItem(GetLangEntry("BTN_METAL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMetalColor2 As New UIMenuItem(GetLangEntry("BTN_METAL_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMatteColor As New UIMenuItem(GetLangEntry("BTN_MATTE_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemMatteColor2 As New UIMenuItem(GetLangEntry("BTN_MATTE_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemChromeColor As New UIMenuItem(GetLangEntry("BTN_CHROME_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemChromeColor2 As New UIMenuItem(GetLangEntry("BTN_CHROME_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' These two buttons in ColorMenu open the RGB lists built by ReadCustomPrimaryColor and
    ''' ReadCustomSecondaryColor.
    ''' </summary>
    Public ItemCPriColor As New UIMenuItem(GetLangEntry("BTN_CUSTOM_PRIMARY"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemCSecColor As New UIMenuItem(GetLangEntry("BTN_CUSTOM_SECONDARY"), GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' These buttons in ColorMenu open PriColorMenu and SecColorMenu, which hold the preset colour
    ''' family buttons.
    ''' </summary>
    Public ItemPriColor As New UIMenuItem(GetLangEntry("BTN_PRIMARY_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    Public ItemSecColor As New UIMenuItem(GetLangEntry("BTN_SECONDARY_COLOR"), GetLangEntry("BTN_COLOR_DESC"))
    ''' <summary>
    ''' Only PriColorMenu holds this button, so pearlescent paint can be chosen on the primary side
    ''' alone.
    ''' </summary>
    Public ItemPeaColor As New UIMenuItem(GetLangEntry("BTN_PEARLESCENT_COLOR"), GetLangEntry("BTN_COLOR_DESC"))


    ''' <summary>
    ''' Every path is built from the game's startup folder. The files are read only during
    ''' construction, so edits take effect when the script is loaded again.
    ''' </summary>
    Public BoatFile As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Vehicles\GetAweigh\boat.cfg"
    ''' <summary>
    ''' Rows in this file give a name plus red, green and blue. Both custom colour menus read it
    ''' separately.
    ''' </summary>
    Public CustomColour As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\custom_color.cfg"
    ''' <summary>
    ''' Each preset colour file feeds two menus: one built by ReadColorsPrimary and one by
    ''' ReadColorsSecondary.
    ''' </summary>
    Public ClassicColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\classic_color.cfg"
    Public MetallicColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\metallic_color.cfg"
    Public PearlColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\pearl_color.cfg"
    Public MetalColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\metal_color.cfg"
    Public MatteColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\matte_color.cfg"
    Public ChromeColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\chrome_color.cfg"
    ''' <summary>
    ''' Read only by ReadPearlescentColor, which uses the same row layout as the preset colour
    ''' files.
    ''' </summary>
    Public PearlescentColor As String = System.Windows.Forms.Application.StartupPath & "\scripts\CarDealership\Customization\pearlescent_color.cfg"

    ''' <summary>
    ''' Shared, so one pool holds every menu this class creates. OnTick's ProcessMenus call draws
    ''' all of them and routes input to them.
    ''' </summary>
    Public Shared _menuPool As MenuPool

    ''' <summary>
    ''' Each Read call binds its menu under a parent created by an earlier call: the boat list goes
    ''' under MainMenu, CustomiseMenu under ConfirmMenu, ColorMenu under CustomiseMenu, and the
    ''' colour lists under ColorMenu, PriColorMenu or SecColorMenu. Moving a call ahead of its
    ''' parent's builder leaves that parent Nothing, and the bind throws.
    ''' </summary>
    Public Sub New()

        ' Stores the localized boat label in Resources, so it can be read there as well as through
        ' GetLangEntry.
        Resources.VC_BOAT = GetLangEntry("VC_BOAT")

        '// Create Dealer
        Me.Dealer = New Dealer(GetLangEntry("GET_AWEIGH"), New Vector3(396.6952, -1169.448, 28.29177), BlipSprite.Boat, BlipColor.Yellow, New Vector3(-822.2716, -1450.686, -0.89))

        '// Set Up Blip and Camera
        Me.Dealer.Blip.Scale = 1.2F
        ' OnTick reuses this position, rotation and field of view every time it creates the
        ' showroom camera: on entry, after a test drive and when the view is toggled back.
        Me.Dealer.CameraPos = New Vector3(-803.8327, -1441.13, 4.506451)
        Me.Dealer.CameraRot = New Vector3(-1.177802, 0, 122.5768)
        Me.Dealer.CameraFOV = 50
        ' The player is placed here while browsing, and OnTick returns the player here when a test
        ' drive ends.
        Me.Dealer.PlayerPos = New Vector3(-855.9827, -1469.146, 0.634168)
        Me.Dealer.PlayerHeading = 304.8154
        ' Test drives and purchases start exactly where the preview boat is shown.
        Me.Dealer.TestDrivePos = Me.Dealer.VehiclePreviewPos

        '// Create MenuPool
        _menuPool = New MenuPool()

        '// Create Main Menu
        ReadMainMenu()

        '// Boat Submenu
        ReadVehicles(BoatFile, BoatMenu, "~y~" & GetLangEntry("VC_BOAT").ToUpper, ItemBoat)

        '// Create Confirm Menu
        ReadConfirm()

        '// Create Customize Menu
        ReadCustomize()

        '// Create Menu Color Category
        ReadColorCategory()

        '// Create Menu Color
        ReadColorPrimary()

        '// Create Menu Color
        ReadColorSecondary()

        '// Create Menu Custom Color
        ReadCustomPrimaryColor()

        '// Create Menu Custom Color
        ReadCustomSecondaryColor()

        '// Add RADIO Color Items
        ReadColorsPrimary(ClassicColor, ClassicColorMenu, "~y~" & GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor)
        ReadColorsPrimary(MetallicColor, MetallicColorMenu, "~y~" & GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor)
        ReadColorsPrimary(PearlColor, PearlColorMenu, "~y~" & GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor)
        ReadColorsPrimary(MetalColor, MetalColorMenu, "~y~" & GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor)
        ReadColorsPrimary(MatteColor, MatteColorMenu, "~y~" & GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor)
        ReadColorsPrimary(ChromeColor, ChromeColorMenu, "~y~" & GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor)

        '// Create Menu Pearlescent Color
        ReadPearlescentColor()

        '// Add RADIO Color Items
        ReadColorsSecondary(ClassicColor, ClassicColorMenu2, "~y~" & GetLangEntry("BTN_CLASSIC_COLOR").ToUpper, ItemClassicColor2)
        ' The secondary builders bind under SecColorMenu, so they run after ReadColorSecondary.
        ' They read the same colour files as the primary builders but create separate menus and
        ' items.
        ReadColorsSecondary(MetallicColor, MetallicColorMenu2, "~y~" & GetLangEntry("BTN_METALLIC_COLOR").ToUpper, ItemMetallicColor2)
        ReadColorsSecondary(PearlColor, PearlColorMenu2, "~y~" & GetLangEntry("BTN_PEARL_COLOR").ToUpper, ItemPearlColor2)
        ReadColorsSecondary(MetalColor, MetalColorMenu2, "~y~" & GetLangEntry("BTN_METAL_COLOR").ToUpper, ItemMetalColor2)
        ReadColorsSecondary(MatteColor, MatteColorMenu2, "~y~" & GetLangEntry("BTN_MATTE_COLOR").ToUpper, ItemMatteColor2)
        ReadColorsSecondary(ChromeColor, ChromeColorMenu2, "~y~" & GetLangEntry("BTN_CHROME_COLOR").ToUpper, ItemChromeColor2)

    End Sub

    ''' <summary>
    ''' Builds the root menu with ItemBoat as its only entry. ReadVehicles later binds the boat list
    ''' to ItemBoat, and closing this menu ends the visit through MenuCloseHandler.
    ''' </summary>
    Sub ReadMainMenu()
        ' With RemoveImg True, the banner is the image written out from the assembly's embedded
        ' resources. Otherwise the menu is drawn 107 pixels higher with the Rectangle banner.
        ' Every builder below repeats this same choice.
        If My.Settings.RemoveImg = True Then
            MainMenu = New UIMenu("", "~y~" & GetLangEntry("CATEGORY"))
            MainMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            MainMenu = New UIMenu("", "~y~" & GetLangEntry("CATEGORY"), New Point(0, -107))
            MainMenu.SetBannerType(Rectangle)
        End If

        ' A menu that is not in _menuPool is never drawn or processed by OnTick.
        _menuPool.Add(MainMenu)

        '// Create Main Items
        MainMenu.AddItem(ItemBoat)

        '// Refresh Menu
        MainMenu.RefreshIndex()

        '// Add Menu Close Handler
        AddHandler MainMenu.OnMenuClose, AddressOf MenuCloseHandler
    End Sub

    ''' <summary>
    ''' Fills a list menu from a cfg file, one item per row, and wires its events. MenuCategory is
    ''' ByRef, so the caller's field (BoatMenu) is the one assigned here. MenuCloseHandler and
    ''' ConfirmCloseHandler later refresh that field.
    ''' </summary>
    Sub ReadVehicles(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)
        '// Create Vehicle Menu
        Dim Veh As New Reader(File, Parameters)
        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            MenuCategory = New UIMenu("", Subtitle, New Point(0, -107))
            MenuCategory.SetBannerType(Rectangle)
        End If

        _menuPool.Add(MenuCategory)

        ' These buttons only label the preview controls on screen. The keys themselves are handled
        ' in OnTick.
        MenuCategory.AddInstructionalButton(BtnRotLeft)
        MenuCategory.AddInstructionalButton(BtnRotRight)
        MenuCategory.AddInstructionalButton(BtnOpenDoor)
        MenuCategory.AddInstructionalButton(BtnCloseDoor)
        MenuCategory.AddInstructionalButton(BtnChangeCam)

        ' An empty or missing list gives Count 0, so the loop is skipped and the menu has no
        ' entries.
        For i As Integer = 0 To Veh.Count - 1

            ' Dealer.Price serves only as a scratch value for formatting the label. After the loop
            ' it holds the last row's price.
            Me.Dealer.Price = Veh(i)("price")
            ' The text joins the make label and the model label, each looked up in the game's text
            ' table, with a space between them.
            Dim Item As New UIMenuItem(Game.GetGXTEntry(Veh(i)("make")) & " " & Game.GetGXTEntry(Veh(i)("gxt")))
            MenuCategory.AddItem(Item)
            With Item
                ' For example, a price of 1250000 formats as $1,250,000. With this pattern a price
                ' of 0 formats as an empty string, so the label reads just $.
                .SetRightLabel("$" & Me.Dealer.Price.ToString("###,###"))
                ' The spare item slots carry row data for the handlers: SubString1 is the model to
                ' spawn, SubInteger1 the price, and SubString2 the display name later stored in
                ' Dealer.SelectedVehicle.
                .SubString1 = Veh(i)("model")
                .SubInteger1 = Veh(i)("price")
                .SubString2 = Game.GetGXTEntry(Veh(i)("make")) & " " & Game.GetGXTEntry(Veh(i)("gxt"))

                ' When the joined text contains NULL, the text and the display name both fall back
                ' to the model label alone.
                If .Text.Contains("NULL") Then
                    .Text = Game.GetGXTEntry(Veh(i)("gxt"))
                    .SubString2 = Game.GetGXTEntry(Veh(i)("gxt"))
                End If
            End With
        Next

        '// Refresh Menu
        MenuCategory.RefreshIndex()

        '// Bind Submenu to Item
        MainMenu.BindMenuToItem(MenuCategory, MenuItem)

        '// Add Vehicle Menu Item Selected Handler
        AddHandler MenuCategory.OnItemSelect, AddressOf VehicleSelectHandler

        '// Add Menu Index Change Handler
        AddHandler MenuCategory.OnIndexChange, AddressOf VehicleChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the Customize submenu, which holds only the colour button, and binds it to
    ''' ItemCustomize inside ConfirmMenu. ReadConfirm must therefore have run first.
    ''' </summary>
    Sub ReadCustomize()
        If My.Settings.RemoveImg = True Then
            CustomiseMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_CUSTOMIZE").ToUpper)
            CustomiseMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            CustomiseMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_CUSTOMIZE").ToUpper, New Point(0, -107))
            CustomiseMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CustomiseMenu)

        CustomiseMenu.AddInstructionalButton(BtnRotLeft)
        CustomiseMenu.AddInstructionalButton(BtnRotRight)
        CustomiseMenu.AddInstructionalButton(BtnOpenDoor)
        CustomiseMenu.AddInstructionalButton(BtnCloseDoor)
        CustomiseMenu.AddInstructionalButton(BtnChangeCam)

        '// Add Color Item
        CustomiseMenu.AddItem(ItemColor)


        '// Refresh Menu
        CustomiseMenu.RefreshIndex()

        '// Bind Submenu to Item
        ConfirmMenu.BindMenuToItem(CustomiseMenu, ItemCustomize)

        '// Add Customize Menu Item Selected Handler
        AddHandler CustomiseMenu.OnItemSelect, AddressOf ItemSelectHandler
    End Sub

    ''' <summary>
    ''' Creates ColorMenu with four buttons: primary, secondary, custom primary and custom
    ''' secondary. It binds ColorMenu under CustomiseMenu, and the four submenus are bound to these
    ''' buttons by later builders.
    ''' </summary>
    Sub ReadColorCategory()
        '// Create Menu Color Category
        If My.Settings.RemoveImg = True Then
            ColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_COLOR_NAME").ToUpper)
            ColorMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            ColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_COLOR_NAME").ToUpper, New Point(0, -107))
            ColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(ColorMenu)

        ColorMenu.AddInstructionalButton(BtnRotLeft)
        ColorMenu.AddInstructionalButton(BtnRotRight)
        ColorMenu.AddInstructionalButton(BtnOpenDoor)
        ColorMenu.AddInstructionalButton(BtnCloseDoor)
        ColorMenu.AddInstructionalButton(BtnChangeCam)

        '// Add Color Menu Items
        ColorMenu.AddItem(ItemPriColor)
        ColorMenu.AddItem(ItemSecColor)
        ColorMenu.AddItem(ItemCPriColor)
        ColorMenu.AddItem(ItemCSecColor)

        '// Refresh Menu
        ColorMenu.RefreshIndex()

        '// Bind Submenu to Item
        CustomiseMenu.BindMenuToItem(ColorMenu, ItemColor)
    End Sub

    ''' <summary>
    ''' Builds the custom primary list from custom_color.cfg. Each item packs one RGB triple into
    ''' its spare slots, and CPriColorChangeHandler reads the triple back as the preview's custom
    ''' primary colour.
    ''' </summary>
    Sub ReadCustomPrimaryColor()
        '// Create Custom Primary Color Menu
        Dim CColors As New Reader(CustomColour, ParaCColors)
        If My.Settings.RemoveImg = True Then
            CPriColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper)
            CPriColorMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            CPriColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_CUSTOM_PRIMARY").ToUpper, New Point(0, -107))
            CPriColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CPriColorMenu)

        CPriColorMenu.AddInstructionalButton(BtnRotLeft)
        CPriColorMenu.AddInstructionalButton(BtnRotRight)
        CPriColorMenu.AddInstructionalButton(BtnOpenDoor)
        CPriColorMenu.AddInstructionalButton(BtnCloseDoor)
        CPriColorMenu.AddInstructionalButton(BtnChangeCam)

        '// Add CPriColor Menu Items
        For i As Integer = 0 To CColors.Count - 1
            Dim Col As New UIMenuItem(CColors(i)("name"))
            CPriColorMenu.AddItem(Col)

            With Col
                ' SubInteger1 holds red, SubString2 green and SubString1 blue. The handler
                ' converts the two strings with CInt, so green and blue must be numeric in the
                ' file.
                .SubInteger1 = CColors(i)("red") : .SubString2 = CColors(i)("green") : .SubString1 = CColors(i)("blue")
            End With
        Next

        '// Refresh Menu
        CPriColorMenu.RefreshIndex()

        '// Bind Submenu to Item
        ColorMenu.BindMenuToItem(CPriColorMenu, ItemCPriColor)

        '// Add Color Menu Item Selected Handler
        AddHandler CPriColorMenu.OnItemSelect, AddressOf ColorSelectHandler

        '// Add Menu Index Change Handler
        AddHandler CPriColorMenu.OnIndexChange, AddressOf CPriColorChangeHandler
    End Sub

    ''' <summary>
    ''' Works like ReadCustomPrimaryColor, but binds to ItemCSecColor and sets the custom secondary
    ''' colour. It reads the file again and builds its own items instead of sharing the primary
    ''' ones.
    ''' </summary>
    Sub ReadCustomSecondaryColor()
        '// Order of Function Call is Important!

        '// Create Custom Secondary Color Menu
        Dim CColors As New Reader(CustomColour, ParaCColors)

        If My.Settings.RemoveImg = True Then
            CSecColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper)
            CSecColorMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            CSecColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_CUSTOM_SECONDARY").ToUpper, New Point(0, -107))
            CSecColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(CSecColorMenu)

        CSecColorMenu.AddInstructionalButton(BtnRotLeft)
        CSecColorMenu.AddInstructionalButton(BtnRotRight)
        CSecColorMenu.AddInstructionalButton(BtnOpenDoor)
        CSecColorMenu.AddInstructionalButton(BtnCloseDoor)
        CSecColorMenu.AddInstructionalButton(BtnChangeCam)

        '// Add CSecColor Menu Items
        For i As Integer = 0 To CColors.Count - 1
            Dim Col As New UIMenuItem(CColors(i)("name"))
            CSecColorMenu.AddItem(Col)

            With Col
                ' Uses the same red, green and blue packing as the primary list, and
                ' CSecColorChangeHandler decodes it.
                .SubInteger1 = CColors(i)("red") : .SubString2 = CColors(i)("green") : .SubString1 = CColors(i)("blue")
            End With
        Next

        '// Refresh Menu
        CSecColorMenu.RefreshIndex()

        '// Bind Submenu to Item
        ColorMenu.BindMenuToItem(CSecColorMenu, ItemCSecColor)

        '// Add Color Menu Item Selected Handler
        AddHandler CSecColorMenu.OnItemSelect, AddressOf ColorSelectHandler

        '// Add Menu Index Change Handler
        AddHandler CSecColorMenu.OnIndexChange, AddressOf CSecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Creates PriColorMenu with the six preset family buttons plus pearlescent, and binds it under
    ''' ColorMenu. ReadColorsPrimary and ReadPearlescentColor attach their lists to these buttons
    ''' afterwards.
    ''' </summary>
    Sub ReadColorPrimary()
        '// Create Primary Color Menu
        If My.Settings.RemoveImg = True Then
            PriColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_PRIMARY_COLOR").ToUpper)
            PriColorMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            PriColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_PRIMARY_COLOR").ToUpper, New Point(0, -107))
            PriColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PriColorMenu)

        PriColorMenu.AddInstructionalButton(BtnRotLeft)
        PriColorMenu.AddInstructionalButton(BtnRotRight)
        PriColorMenu.AddInstructionalButton(BtnOpenDoor)
        PriColorMenu.AddInstructionalButton(BtnCloseDoor)
        PriColorMenu.AddInstructionalButton(BtnChangeCam)

        '// Add Color Item
        PriColorMenu.AddItem(ItemClassicColor)
        PriColorMenu.AddItem(ItemMetallicColor)
        PriColorMenu.AddItem(ItemPearlColor)
        PriColorMenu.AddItem(ItemMatteColor)
        PriColorMenu.AddItem(ItemMetalColor)
        PriColorMenu.AddItem(ItemChromeColor)
        PriColorMenu.AddItem(ItemPeaColor)

        '// Refresh Menu
        PriColorMenu.RefreshIndex()

        '// Bind Submenu to Item
        ColorMenu.BindMenuToItem(PriColorMenu, ItemPriColor)
    End Sub

    ''' <summary>
    ''' Secondary counterpart of ReadColorPrimary. It uses the items ending in 2 and has no
    ''' pearlescent entry.
    ''' </summary>
    Sub ReadColorSecondary()
        '// Create Secondary Color Menu
        If My.Settings.RemoveImg = True Then
            SecColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_SECONDARY_COLOR").ToUpper)
            SecColorMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            SecColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_SECONDARY_COLOR").ToUpper, New Point(0, -107))
            SecColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(SecColorMenu)

        SecColorMenu.AddInstructionalButton(BtnRotLeft)
        SecColorMenu.AddInstructionalButton(BtnRotRight)
        SecColorMenu.AddInstructionalButton(BtnOpenDoor)
        SecColorMenu.AddInstructionalButton(BtnCloseDoor)
        SecColorMenu.AddInstructionalButton(BtnChangeCam)

        '// Add Color Item
        SecColorMenu.AddItem(ItemClassicColor2)
        SecColorMenu.AddItem(ItemMetallicColor2)
        SecColorMenu.AddItem(ItemPearlColor2)
        SecColorMenu.AddItem(ItemMatteColor2)
        SecColorMenu.AddItem(ItemMetalColor2)
        SecColorMenu.AddItem(ItemChromeColor2)

        '// Refresh Menu
        SecColorMenu.RefreshIndex()

        '// Bind Submenu to Item
        ColorMenu.BindMenuToItem(SecColorMenu, ItemSecColor)
    End Sub

    ''' <summary>
    ''' Builds one preset colour list, where each row gives a name, a paint code and a type. Moving
    ''' the highlight repaints the preview through PriColorChangeHandler. The constructor calls this
    ''' once per family, after ReadColorPrimary, because the list binds under PriColorMenu.
    ''' </summary>
    Sub ReadColorsPrimary(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)

        '// Create Color Menu
        Dim Colors As New Reader(File, ParaColors)
        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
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

        '// AddColor Menu Items
        For i As Integer = 0 To Colors.Count - 1
            Dim ColorItem As New UIMenuItem(Colors(i)("name"))
            MenuCategory.AddItem(ColorItem)

            With ColorItem
                ' SubInteger1 holds the paint code and SubString2 the type. A type of "1" makes
                ' PriColorChangeHandler apply the code to pearlescent as well.
                .SubInteger1 = Colors(i)("code") : .SubString2 = Colors(i)("type")
            End With
        Next

        '// Refresh Menu
        MenuCategory.RefreshIndex()

        '// Bind Submenu to Item
        PriColorMenu.BindMenuToItem(MenuCategory, MenuItem)

        '// Add Color Menu Item Selected Handler
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler

        '// Add Menu Index Change Handler
        AddHandler MenuCategory.OnIndexChange, AddressOf PriColorChangeHandler
    End Sub

    ''' <summary>
    ''' Mirror of ReadColorsPrimary that binds under SecColorMenu. Moving the highlight here
    ''' repaints only the secondary colour.
    ''' </summary>
    Sub ReadColorsSecondary(ByVal File As String, ByRef MenuCategory As UIMenu, ByVal Subtitle As String, ByVal MenuItem As UIMenuItem)

        '// Create Color Menu
        Dim Colors As New Reader(File, ParaColors)
        If My.Settings.RemoveImg = True Then
            MenuCategory = New UIMenu("", Subtitle)
            MenuCategory.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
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

        '// AddColor Menu Items
        For i As Integer = 0 To Colors.Count - 1
            Dim ColorItem As New UIMenuItem(Colors(i)("name"))
            MenuCategory.AddItem(ColorItem)

            With ColorItem
                ' The type is stored here too, but SecColorChangeHandler uses only the code.
                .SubInteger1 = Colors(i)("code") : .SubString2 = Colors(i)("type")
            End With
        Next

        '// Refresh Menu
        MenuCategory.RefreshIndex()

        '// Bind Submenu to Item
        SecColorMenu.BindMenuToItem(MenuCategory, MenuItem)

        '// Add Color Menu Item Selected Handler
        AddHandler MenuCategory.OnItemSelect, AddressOf ColorSelectHandler

        '// Add Menu Index Change Handler
        AddHandler MenuCategory.OnIndexChange, AddressOf SecColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the pearlescent list from pearlescent_color.cfg under PriColorMenu. Moving the
    ''' highlight sets only the preview's pearlescent colour.
    ''' </summary>
    Sub ReadPearlescentColor()
        Dim Colors As New Reader(PearlescentColor, ParaColors)
        If My.Settings.RemoveImg = True Then
            PeaColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper)
            PeaColorMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            PeaColorMenu = New UIMenu("", "~y~" & GetLangEntry("BTN_PEARLESCENT_COLOR").ToUpper, New Point(0, -107))
            PeaColorMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(PeaColorMenu)

        PeaColorMenu.AddInstructionalButton(BtnRotLeft)
        PeaColorMenu.AddInstructionalButton(BtnRotRight)
        PeaColorMenu.AddInstructionalButton(BtnOpenDoor)
        PeaColorMenu.AddInstructionalButton(BtnCloseDoor)
        PeaColorMenu.AddInstructionalButton(BtnChangeCam)

        '// AddColor Menu Items
        For i As Integer = 0 To Colors.Count - 1
            Dim ColorItem As New UIMenuItem(Colors(i)("name"))
            PeaColorMenu.AddItem(ColorItem)

            With ColorItem
                .SubInteger1 = Colors(i)("code") : .SubString2 = Colors(i)("type")
            End With
        Next

        '// Refresh Menu
        PeaColorMenu.RefreshIndex()

        '// Bind Submenu to Item
        PriColorMenu.BindMenuToItem(PeaColorMenu, ItemPeaColor)

        '// Add Color Menu Item Selected Handler
        AddHandler PeaColorMenu.OnItemSelect, AddressOf ColorSelectHandler

        '// Add Menu Index Change Handler
        AddHandler PeaColorMenu.OnIndexChange, AddressOf PeaColorChangeHandler
    End Sub

    ''' <summary>
    ''' Builds the purchase menu with three entries: Customize, Test Drive and Confirm.
    ''' ItemSelectHandler tells Test Drive and Confirm apart only by comparing their text with these
    ''' same language entries, so both places must use the same keys.
    ''' </summary>
    Sub ReadConfirm()
        If My.Settings.RemoveImg = True Then
            ConfirmMenu = New UIMenu("", "~y~" & GetLangEntry("PURCHASE_ORDER"))
            ConfirmMenu.SetBannerType(INMNativeUI.Sprite.WriteFileFromResources(System.Reflection.Assembly.GetExecutingAssembly(), "Car_Dealership.shopui_title_ga.png"))
        Else
            ConfirmMenu = New UIMenu("", "~y~" & GetLangEntry("PURCHASE_ORDER"), New Point(0, -107))
            ConfirmMenu.SetBannerType(Rectangle)
        End If

        _menuPool.Add(ConfirmMenu)

        ConfirmMenu.AddInstructionalButton(BtnRotLeft)
        ConfirmMenu.AddInstructionalButton(BtnRotRight)
        ConfirmMenu.AddInstructionalButton(BtnOpenDoor)
        ConfirmMenu.AddInstructionalButton(BtnCloseDoor)
        ConfirmMenu.AddInstructionalButton(BtnChangeCam)

        '// Create Confirm Menu Items
        ConfirmMenu.AddItem(ItemCustomize)
        ConfirmMenu.AddItem(New UIMenuItem(GetLangEntry("BTN_TEST_DRIVE")))
        ConfirmMenu.AddItem(New UIMenuItem(GetLangEntry("BTN_CONFIRM")))

        '// Refresh Menu
        ConfirmMenu.RefreshIndex()

        '// Add Menu Close Handler
        AddHandler ConfirmMenu.OnMenuClose, AddressOf ConfirmCloseHandler

        '// Add Confirm Menu Item Selected Handler
        AddHandler ConfirmMenu.OnItemSelect, AddressOf ItemSelectHandler

    End Sub

    ''' <summary>
    ''' Runs when MainMenu closes and ends the visit. The player returns to the shop door and the
    ''' last previewed boat is written to config.cfg. TaskScriptStatus goes back to -1, so the door
    ''' prompt returns, and the preview, cameras and hidden HUD are undone.
    ''' </summary>
    Sub MenuCloseHandler(sender As UIMenu)
        Try
            Game.Player.Character.Position = Me.Dealer.ShopDoorVector
            ' Writes out the hash and name that the vehicle handlers saved, so the next entry can
            ' respawn the same preview.
            CFGread.WriteCfgValue("gaLastVehHash", My.Settings.ga_LastVehHash, ".\Scripts\CarDealership\config.cfg")
            CFGread.WriteCfgValue("gaLastVehName", My.Settings.ga_LastVehName, ".\Scripts\CarDealership\config.cfg")
            Me.Dealer.TaskScriptStatus = -1

            ' The preview is deleted only while SelectedVehicle is set. After a purchase both are
            ' Nothing, so this branch is skipped.
            If Not Me.Dealer.SelectedVehicle Is Nothing Then
                Me.Dealer.SelectedVehicle = Nothing
                Me.Dealer.VehiclePreview.Delete()
            End If

            ' Removes the showroom camera and hands rendering back to the gameplay camera.
            World.DestroyAllCameras()
            World.RenderingCamera = Nothing
            AAA.HideHud = False

            Me.Dealer.VehicleName = Nothing
            Me.Dealer.ShowVehicleName = False
            ' Resets each menu's highlighted entry, so the next visit starts from the top of every
            ' list.
            BoatMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            MainMenu.RefreshIndex()

        Catch ex As Exception
            ' The exception is logged and the handler returns instead of passing the error on.
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' ConfirmMenu is opened directly, not through a bound item, so backing out of it has no parent
    ''' to return to. This handler reopens MainMenu itself and resets the indexes.
    ''' </summary>
    Sub ConfirmCloseHandler(sender As UIMenu)
        Try
            MainMenu.Visible = True
            BoatMenu.RefreshIndex()
            CustomiseMenu.RefreshIndex()
            ConfirmMenu.RefreshIndex()
            MainMenu.RefreshIndex()
        Catch ex As Exception
            Logger.Log(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting the boat already on show, whose text equals Dealer.VehicleName, moves on to
    ''' ConfirmMenu with that boat's price. Selecting any other row spawns it as the new preview,
    ''' just as VehicleChangeHandler does on highlight.
    ''' </summary>
    Sub VehicleSelectHandler(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)

        ' VehicleChangeHandler sets VehicleName on every highlight move, so a select on the
        ' highlighted row usually takes this branch.
        If selectedItem.Text = Dealer.VehicleName Then

            sender.Visible = False
            ConfirmMenu.Visible = True
            Dealer.VehiclePrice = selectedItem.SubInteger1
            Dealer.VehicleName = selectedItem.Text
            Dealer.ShowVehicleName = True
            Exit Sub
        End If

        ' SelectedVehicle holds the display name. The purchase message shows it later.
        Dealer.SelectedVehicle = selectedItem.SubString2


        ' The old preview is deleted before a new one is created, so only one preview boat exists
        ' at a time. The same fixed value 6.122209 is passed on every spawn in this file.
        If Dealer.VehiclePreview Is Nothing Then
            Dealer.VehiclePreview = CreateVehicle(selectedItem.SubString1, Dealer.VehiclePreviewPos, 6.122209)
        Else
            Dealer.VehiclePreview.Delete()
            Dealer.VehiclePreview = CreateVehicle(selectedItem.SubString1, Dealer.VehiclePreviewPos, 6.122209)
        End If

        '// Random Colors
        Dim rnd As New Random
        ' Random.Next(0, 160) returns 0 to 159, so each of these three colours is drawn
        ' independently from the first 160 paint indexes.
        Dealer.VehiclePreview.PrimaryColor = rnd.Next(0, 160)
        Dealer.VehiclePreview.SecondaryColor = rnd.Next(0, 160)
        Dealer.VehiclePreview.PearlescentColor = rnd.Next(0, 160)

        Dealer.VehicleName = sender.MenuItems(index).Text
        Dealer.ShowVehicleName = True


        ' Reapplying AAA.Radius keeps the new boat at the current spin angle instead of resetting
        ' its rotation.
        Dealer.VehiclePreview.Rotation = New Vector3(0, 0, AAA.Radius)
        ' Disabling and locking the preview stops the player from boarding it before a test drive
        ' or purchase unlocks it.
        Dealer.VehiclePreview.IsDriveable = False
        Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
        Dealer.VehiclePreview.DirtLevel = 0

        Dealer.VehiclePrice = selectedItem.SubInteger1

        ' Saved on every selection, so re-entering the shop, or loading the script again, shows
        ' this boat first.
        My.Settings.ga_LastVehHash = Dealer.VehiclePreview.Model.Hash
        My.Settings.ga_LastVehName = Dealer.VehicleName
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Runs on every highlight move in the boat list and rebuilds the preview for the new row, so
    ''' browsing alone changes the boat on show.
    ''' </summary>
    Sub VehicleChangeHandler(sender As UIMenu, index As Integer)
        Try
            Dealer.SelectedVehicle = sender.MenuItems(index).SubString2

            If Dealer.VehiclePreview Is Nothing Then
                Dealer.VehiclePreview = CreateVehicle(sender.MenuItems(index).SubString1, Dealer.VehiclePreviewPos, 6.122209)
            Else
                Dealer.VehiclePreview.Delete()
                Dealer.VehiclePreview = CreateVehicle(sender.MenuItems(index).SubString1, Dealer.VehiclePreviewPos, 6.122209)
            End If

            '// Random Colors
            Dim rnd As New Random
            ' Here primary and secondary share one random value, and trim and dashboard colours
            ' are also randomised.
            Dim vcol As Integer = rnd.Next(0, 160)
            Dealer.VehiclePreview.PrimaryColor = vcol
            Dealer.VehiclePreview.SecondaryColor = vcol
            Dealer.VehiclePreview.PearlescentColor = rnd.Next(0, 160)
            Dealer.VehiclePreview.TrimColor = rnd.Next(0, 160)
            Dealer.VehiclePreview.DashboardColor = rnd.Next(0, 160)

            Dealer.VehicleName = sender.MenuItems(index).Text
            Dealer.ShowVehicleName = True

            Dealer.VehiclePreview.Rotation = New Vector3(0, 0, AAA.Radius)
            Dealer.VehiclePreview.IsDriveable = False
            Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
            Dealer.VehiclePreview.DirtLevel = 0
            ' Kept in Dealer.VehiclePrice for the cash check when Confirm is selected in
            ' ItemSelectHandler.
            Dealer.VehiclePrice = sender.MenuItems(index).SubInteger1

            My.Settings.ga_LastVehHash = Dealer.VehiclePreview.Model.Hash
            My.Settings.ga_LastVehName = Dealer.VehicleName : My.Settings.Save()
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting a colour only returns to the parent menu and stops the engine. The paint was
    ''' already applied by the index-change handler while the player browsed.
    ''' </summary>
    Sub ColorSelectHandler(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)
        sender.GoBack()
        Dealer.VehiclePreview.EngineRunning = False
    End Sub

    ''' <summary>
    ''' Applies the highlighted preset as primary paint. With RemoveColor on, any custom RGB colours
    ''' are cleared first so the preset shows. For example, an item with code 120 and type "1" sets
    ''' both primary and pearlescent to 120, while any other type changes only primary.
    ''' </summary>
    Sub PriColorChangeHandler(sender As UIMenu, index As Integer)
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
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Secondary-side counterpart of PriColorChangeHandler. It clears custom colours the same way
    ''' under RemoveColor and sets only SecondaryColor from the item's code.
    ''' </summary>
    Sub SecColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            If My.Settings.RemoveColor = True Then
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR, Dealer.VehiclePreview)
                Native.Function.Call(Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR, Dealer.VehiclePreview)
            End If

            Dealer.VehiclePreview.SecondaryColor = sender.MenuItems(index).SubInteger1
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the pearlescent paint from the item's code. No RemoveColor clearing happens here.
    ''' </summary>
    Sub PeaColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            Dealer.VehiclePreview.PearlescentColor = sender.MenuItems(index).SubInteger1
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the preview's plate style index from the item's SubInteger1. Errors are logged like in
    ''' the other handlers.
    ''' </summary>
    Sub PlateItemChangeHandler(sender As UIMenu, index As Integer)
        Try
            Native.Function.Call(Hash.SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX, Dealer.VehiclePreview, sender.MenuItems(index).SubInteger1)
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds an opaque colour from the packed slots: red 255, green "128" and blue "0" give ARGB
    ''' (255, 255, 128, 0). With RemoveColor on, the preset paints are first set to 0. A non-numeric
    ''' string or a channel outside 0 to 255 throws, and the exception is only logged, so the
    ''' previous colour stays.
    ''' </summary>
    Sub CPriColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            If My.Settings.RemoveColor = True Then Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Dealer.VehiclePreview, 0, 0)

            Dealer.VehiclePreview.CustomPrimaryColor = Color.FromArgb(255, sender.MenuItems(index).SubInteger1, CInt(sender.MenuItems(index).SubString2), CInt(sender.MenuItems(index).SubString1))
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the packed slots the same way as CPriColorChangeHandler and applies the result as
    ''' the custom secondary colour.
    ''' </summary>
    Sub CSecColorChangeHandler(sender As UIMenu, index As Integer)
        Try
            If My.Settings.RemoveColor = True Then Native.Function.Call(Hash.SET_VEHICLE_COLOURS, Dealer.VehiclePreview, 0, 0)

            Dealer.VehiclePreview.CustomSecondaryColor = Color.FromArgb(255, sender.MenuItems(index).SubInteger1, CInt(sender.MenuItems(index).SubString2), CInt(sender.MenuItems(index).SubString1))
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by ConfirmMenu and CustomiseMenu. Items are told apart only by their displayed text,
    ''' so any item matching neither the Confirm nor the Test Drive entry falls through and does
    ''' nothing here.
    ''' </summary>
    Public Sub ItemSelectHandler(sender As UIMenu, selectedItem As UIMenuItem, index As Integer)
        Try
            If selectedItem.Text = GetLangEntry("BTN_CONFIRM") Then
                ' Cash must cover the price; having exactly the price is enough.
                If AAA.PlayerCash >= Dealer.VehiclePrice Then
                    ' Fading out and waiting one second hides the teleport, the camera switch and
                    ' the handover of the boat from view.
                    Game.FadeScreenOut(500)
                    Script.Wait(1000)
                    ' For example, 60,000 cash and a 45,000 price leave 15,000, and equal amounts
                    ' leave exactly 0.
                    GamePlayer.Money = AAA.PlayerCash - Dealer.VehiclePrice

                    ConfirmMenu.Visible = False
                    World.DestroyAllCameras()
                    World.RenderingCamera = Nothing
                    Dealer.VehiclePreview.IsDriveable = True
                    Dealer.VehiclePreview.LockStatus = VehicleLockStatus.Unlocked
                    Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)
                    ' TestDrivePos was set equal to VehiclePreviewPos in the constructor, so the
                    ' boat is handed over where it was shown.
                    Dealer.VehiclePreview.Position = Dealer.TestDrivePos
                    Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, GamePlayerChar, Dealer.VehiclePreview, -1)
                    ' Releasing the boat to the game and clearing VehiclePreview makes later
                    ' previews create a new boat instead of deleting the one just bought.
                    Dealer.VehiclePreview.MarkAsNoLongerNeeded()
                    Dealer.VehiclePreview = Nothing
                    AAA.HideHud = False
                    Script.Wait(500)
                    Game.FadeScreenIn(500)
                    Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PROPERTY_PURCHASE", "HUD_AWARDS", False)
                    ' SelectedVehicle still holds the display name at this point and is cleared
                    ' only after the message is shown.
                    BigMessageThread.MessageInstance.ShowWeaponPurchasedMessage("~y~" & GetLangEntry("VEHICLE_PURCHASED"), "~w~" & Dealer.SelectedVehicle, 0, 5000)
                    Dealer.SelectedVehicle = Nothing
                    Dealer.VehicleName = Nothing
                    Dealer.ShowVehicleName = False
                    ' Status -1 ends the visit, so OnTick shows the door prompt again and accepts
                    ' a new entry.
                    Dealer.TaskScriptStatus = -1

                Else
                    ' The notification's sender depends on the current character's name. Any
                    ' unmatched name gets the same sender as the first case.
                    If Resources.PlayerName = "Michael" Then
                        DisplayNotificationThisFrame(GetLangEntry("MAZE_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, IconType.RightJumpingArrow)
                    ElseIf Resources.PlayerName = "Franklin" Then
                        DisplayNotificationThisFrame(GetLangEntry("FLEECA_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_FLEECA", True, IconType.RightJumpingArrow)
                    ElseIf Resources.PlayerName = "Trevor" Then
                        DisplayNotificationThisFrame(GetLangEntry("BOL_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_BOL", True, IconType.RightJumpingArrow)
                    Else
                        DisplayNotificationThisFrame(GetLangEntry("MAZE_BANK"), GetLangEntry("INSUFFICIENT_FUNDS_TITLE"), GetLangEntry("INSUFFICIENT_FUNCS_BODY"), "CHAR_BANK_MAZE", True, IconType.RightJumpingArrow)
                    End If

                End If
            ElseIf selectedItem.Text = GetLangEntry("BTN_TEST_DRIVE") Then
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
                ' The counter tracks the test drive. If it was 1, it becomes 2 here, and OnTick
                ' raises it to 3 once the player is in a vehicle. At 3, OnTick returns everything
                ' to the showroom when the player is on foot or the preview is more than 450 units
                ' away, and resets the counter to 1.
                Dealer.TestDrive += 1
                AAA.HideHud = False
                Dealer.VehiclePreview.Position = Dealer.TestDrivePos
                Script.Wait(500)
                Game.FadeScreenIn(500)
                ' Hides the name overlay during the drive. OnTick turns it back on when the drive
                ' ends.
                Dealer.ShowVehicleName = False
            End If
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Runs every frame. Each block has its own Try, so an exception in one block is logged without
    ''' skipping the blocks after it.
    ''' </summary>
    Public Sub OnTick(o As Object, e As EventArgs) Handles Me.Tick

        '// Process Menu Pool
        Try
            ' Draws every pooled menu and raises their select, index-change and close events,
            ' which call the handlers above.
            _menuPool.ProcessMenus()
        Catch ex As Exception
            Logger.Log("Error Menu Pool " & ex.Message & " " & ex.StackTrace)
        End Try

        '// Make Blip Visable
        Try
            ' The blip is hidden while the mission flag is set or the wanted level is above 1. At
            ' wanted level 1 the blip stays visible.
            If Game.MissionFlag Or GamePlayer.WantedLevel > 1 Then
                Dealer.Blip.Alpha = 0
            Else
                Dealer.Blip.Alpha = 255
                ' The yellow marker at the door is drawn only within 100 units of it.
                If Dealer.ShopDoorDist < 100 Then World.DrawMarker(MarkerType.VerticalCylinder, Dealer.ShopDoorVector, New Vector3(0,0,0), New Vector3(0,0,0), New Vector3(2, 2, 1), Color.Yellow)
            End If
        Catch ex As Exception
            Logger.Log("Error Blip Visible " & ex.Message & " " & ex.StackTrace)
        End Try

        '// Show Help
        Try
            ' The entry prompt needs the player on foot, alive, within 3 units of the door, with
            ' no wanted level and no visit in progress (status -1). With any wanted level, the
            ' game text LOSE_WANTED is shown instead, whatever the status.
            If Not GamePlayerChar.IsInVehicle AndAlso Not GamePlayerChar.IsDead AndAlso Dealer.ShopDoorDist < 3.0 AndAlso GamePlayer.WantedLevel = 0 AndAlso Dealer.TaskScriptStatus = -1 Then
                DisplayHelpTextThisFrame(GetLangEntry("HELP_ENTER_SHOP") & GetLangEntry("GET_AWEIGH") & ".")
            ElseIf Not GamePlayerChar.IsInVehicle AndAlso Not GamePlayerChar.IsDead AndAlso Dealer.ShopDoorDist < 3.0 AndAlso GamePlayer.WantedLevel >= 1 Then
                Native.Function.Call(Hash.DISPLAY_HELP_TEXT_THIS_FRAME, "LOSE_WANTED", 0)
            End If

            ' Ends a test drive when TestDrive is 3 and the player is on foot. The next branch
            ' does the same when the preview is more than 450 units away. Both rebuild the camera,
            ' lock the boat back at its preview spot, put the player back and reopen ConfirmMenu.
            If Dealer.TestDrive = 3 AndAlso GamePlayerChar.IsInVehicle = False Then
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
                ' Repairs any damage from the drive before the boat goes back on show.
                Native.Function.Call(Hash.SET_VEHICLE_FIXED, Dealer.VehiclePreview)
                ' Back to 1, so choosing Test Drive again restarts the 1, 2, 3 cycle.
                Dealer.TestDrive = 1
                AAA.HideHud = True
                Script.Wait(500)
                Game.FadeScreenIn(500)
                Dealer.ShowVehicleName = True
            ElseIf Dealer.TestDrive = 3 AndAlso Dealer.VehiclePreviewDist > 450 Then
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
                AAA.HideHud = True
                Script.Wait(500)
                Game.FadeScreenIn(500)
                Dealer.ShowVehicleName = True
            ElseIf Dealer.TestDrive = 2 AndAlso GamePlayerChar.IsInVehicle Then
                Dealer.TestDrive += 1
            End If
        Catch ex As Exception
            Logger.Log("Error Show Help " & ex.Message & " " & ex.StackTrace)
        End Try

        '// Captures Key Press
        Try
            ' On entry the status moves from -1 to 0 at once, so neither this block nor the door
            ' prompt runs again until the visit ends.
            If Game.IsControlJustPressed(0, Control.Context) AndAlso Dealer.ShopDoorDist < 3 AndAlso Not GamePlayerChar.IsInVehicle AndAlso GamePlayer.WantedLevel = 0 AndAlso Dealer.TaskScriptStatus = -1 Then
                Dealer.TaskScriptStatus = 0

                Game.FadeScreenOut(500)
                Script.Wait(1000)
                MainMenu.Visible = True
                ' ChangeCamera 1 marks the showroom camera as active. The NextCamera block below
                ' toggles between 1 and 0.
                Dealer.ChangeCamera = 1

                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4)
                GamePlayerChar.Position = Dealer.PlayerPos
                GamePlayerChar.Heading = Dealer.PlayerHeading
                AAA.HideHud = True

                ' The entry preview is the last boat saved by the vehicle handlers, respawned from
                ' its stored hash, and its saved name is shown as the current vehicle.
                Dealer.SelectedVehicle = My.Settings.ga_LastVehName

                If Dealer.VehiclePreview Is Nothing Then
                    Dealer.VehiclePreview = CreateVehicleFromHash(My.Settings.ga_LastVehHash, Dealer.VehiclePreviewPos, 6.122209)
                Else
                    Dealer.VehiclePreview.Delete()
                    Dealer.VehiclePreview = CreateVehicleFromHash(My.Settings.ga_LastVehHash, Dealer.VehiclePreviewPos, 6.122209)
                End If

                Dealer.VehicleName = Dealer.SelectedVehicle
                Dealer.ShowVehicleName = True

                Dealer.VehiclePreview.Rotation = New Vector3(0, 0, AAA.Radius)
                Dealer.VehiclePreview.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
                Dealer.VehiclePreview.DirtLevel = 0
                Script.Wait(500)
                Game.FadeScreenIn(500)
            End If

            ' Holding the left or right rotate control turns the preview by 2 per frame and stops
            ' auto spin. Releasing either control starts auto spin again. Every preview control
            ' here needs status 0 and the preview within 40 units, and all but the roof toggle
            ' also need the player on foot.
            If Game.IsControlPressed(0, Control.ParachuteBrakeLeft) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = False
                AAA.Radius += 2 : Dealer.VehiclePreview.Rotation = New Vector3(0, 0, AAA.Radius)

            ElseIf Game.IsControlPressed(0, Control.ParachuteBrakeRight) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = False
                AAA.Radius -= 2 : Dealer.VehiclePreview.Rotation = New Vector3(0, 0, AAA.Radius)

            ElseIf Game.IsControlJustReleased(0, Control.ParachuteBrakeLeft) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = True

            ElseIf Game.IsControlJustReleased(0, Control.ParachuteBrakeRight) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.VehicleSpin = True

            ElseIf Game.IsControlJustPressed(0, Control.SelectWeaponUnarmed) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                ' Opens all four doors, the hood and the trunk. SelectWeaponMelee in the next
                ' branch shuts them all again.
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackLeftDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.BackRightDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.FrontRightDoor, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.Hood, False, False)
                Dealer.VehiclePreview.OpenDoor(VehicleDoor.Trunk, False, False)

            ElseIf Game.IsControlJustPressed(0, Control.SelectWeaponMelee) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Native.Function.Call(Hash.SET_VEHICLE_DOORS_SHUT, Dealer.VehiclePreview, False)

            ElseIf Game.IsControlJustPressed(0, Control.VehicleRoof) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Dealer.TaskScriptStatus = 0 Then
                ' Toggles the roof according to its current state. Unlike the other preview
                ' controls, this one has no on-foot condition.
                If Dealer.VehiclePreview.RoofState = VehicleRoofState.Closed Then
                    Native.Function.Call(Hash.LOWER_CONVERTIBLE_ROOF, Dealer.VehiclePreview, False)
                Else
                    Native.Function.Call(Hash.RAISE_CONVERTIBLE_ROOF, Dealer.VehiclePreview, False)
                End If
            End If

            ' Because of the ElseIf, only one branch runs per press. From 1, the showroom camera
            ' is removed and the gameplay view returns, giving 0. From 0, a new showroom camera is
            ' created, giving 1.
            If Game.IsControlJustPressed(0, Control.NextCamera) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Dealer.ChangeCamera = 1 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                World.DestroyAllCameras()
                World.RenderingCamera = Nothing
                Dealer.ChangeCamera -= 1
            ElseIf Game.IsControlJustPressed(0, Control.NextCamera) AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Dealer.ChangeCamera = 0 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Dealer.TaskScriptStatus = 0 Then
                Dealer.Camera = World.CreateCamera(Dealer.CameraPos, Dealer.CameraRot, Dealer.CameraFOV)
                World.RenderingCamera = Dealer.Camera
                Dealer.Camera.Shake(CameraShake.Hand, 0.4)
                Dealer.ChangeCamera += 1
            End If
        Catch ex As Exception
            Logger.Log("Error keypress " & ex.Message & " " & ex.StackTrace)
        End Try


        '// Spin Car
        Try
            ' Auto spin adds 1 per frame, half the manual rate. It also requires a preview boat to
            ' exist.
            If Dealer.VehicleSpin = True AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Not GamePlayerChar.IsInVehicle AndAlso Not Dealer.VehiclePreview Is Nothing AndAlso Dealer.TaskScriptStatus = 0 Then
                AAA.Radius += 1 : Dealer.VehiclePreview.Rotation = New Vector3(0, 0, AAA.Radius)
            End If

            '// Draws Vehicle Name and Class Name
            If Dealer.ShowVehicleName = True AndAlso Not Dealer.VehicleName = Nothing AndAlso Dealer.VehiclePreviewDist < 40 AndAlso Dealer.TaskScriptStatus = 0 Then
                ' The game language decides the name font: Chinese, Korean and Japanese use
                ' UIDefault, and all other languages use Title. The class line below uses Script
                ' in every case.
                Select Case Game.Language.ToString()

                    Case "Chinese", "Korean", "Japanese"
                        DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, GTAFont.UIDefault, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)
                        DrawText(GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, GTAFont.Script, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)
                    Case Else
                        DrawText(Dealer.VehicleName, New Point(0, 550), 2, Color.White, GTAFont.Title, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)
                        DrawText(GetVehicleClass(Dealer.VehiclePreview), New Point(0, 600), 2, Color.DodgerBlue, GTAFont.Script, GTAFontAlign.Right, GTAFontStyleOptions.DropShadow)
                End Select
            End If
        Catch ex As Exception
            Logger.Log("Error Spin Car Name " & ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' When the script host aborts the script, the map blip is removed with it.
    ''' </summary>
    Public Sub OnAborted() Handles Me.Aborted
        Try
            Dealer.Blip.Remove()
        Catch ex As Exception
            logger.Log(ex.Message & ex.StackTrace)
        End Try
    End Sub
End Class

''' <summary>Browsing in the shop: the catalogue, the preview, the turntable, paint, plate and upgrades.</summary>
Public Class ShowroomTests
    <Fact>
    Public Sub CatalogueListsTheShopsVehiclesWithTheirPrices()
        NewGame()
        Dim shop = Load(New BOM)
        Assert.Equal({"Stock", "Custom"}, shop.MainMenu.MenuItems.Select(Function(i) i.Text))
        Dim faction = shop.StockMenu.MenuItems(0)
        ' The right label is the price with a dollar sign and thousands separators, SubString1 the
        ' model name and SubInteger1 the price as a number.
        Assert.Equal({"WILLARD FACTION", "$36,000", "faction"}, {faction.Text, faction.RightLabel, faction.SubString1})
        Assert.Equal(36000, faction.SubInteger1)
        ' A make the game lacks comes back as NULL: the row shows the model's label alone.
        Assert.Equal({"CHINO", "CHINO"}, {shop.StockMenu.MenuItems(3).Text, shop.StockMenu.MenuItems(3).SubString2})
        ' A seven-digit price gets two separators.
        Assert.Equal("$1,000,000", New PDM().ExoticMenu.MenuItems(0).RightLabel)
        Enter(shop)
        Tick()
        ' Without RemoveImg the banner is a coloured rectangle.
        Assert.True(Shown("(banner rectangle"))
    End Sub

    <Fact>
    Public Sub BannerIsTheShopsImageWhenRemoveImgIsSet()
        NewGame()
        ' With RemoveImg the banner is the shop's image resource, written out to a file whose path
        ' ends in the resource name.
        Settings.RemoveImg = True
        Dim shop = Load(New PDM)
        Enter(shop)
        Tick()
        Assert.True(Shown("(banner image "))
        Assert.True(Shown("Car_Dealership.shopui_title_pdm.png, offset 0,0)"))
    End Sub

    <Fact>
    Public Sub MovingTheHighlightPreviewsThatVehicleAndSelectingItOpensThePurchaseOrder()
        NewGame()
        Dim shop = Load(New PDM)
        Enter(shop)
        Dim previous = shop.Dealer.VehiclePreview
        ' Accept opens the first list, Compacts, and Down previews its second row, the issi2,
        ' deleting the vehicle shown on entering.
        Tick(GTA.Control.FrontendAccept)
        Tick(GTA.Control.FrontendDown)
        Dim preview = shop.Dealer.VehiclePreview
        Assert.False(previous.Exists)
        Assert.Equal("issi2", preview.Model.Name)
        Assert.Equal(shop.Dealer.VehiclePreviewPos, preview.Position)
        Assert.False(preview.IsDriveable)
        Assert.Equal(VehicleLockStatus.CannotBeTriedToEnter, preview.LockStatus)
        ' Each highlight move saves the previewed model's hash and name to the settings at once.
        Assert.Equal({preview.Model.Hash.ToString(), "WEENY ISSI2"}, {Settings.pdm_LastVehHash.ToString(), Settings.pdm_LastVehName})
        Tick()
        Assert.True(Shown("""WEENY ISSI2"""))
        Assert.True(Shown("""Compacts"""))
        Tick(GTA.Control.FrontendAccept)
        Assert.False(shop.CompactMenu.Visible)
        Assert.True(shop.ConfirmMenu.Visible)
    End Sub

    <Fact>
    Public Sub TurntableSpinsRotatesOpensDoorsRoofAndSwitchesCamera()
        NewGame()
        Dim shop = Load(New BOM)
        Enter(shop)
        Dim car = shop.Dealer.VehiclePreview
        Dim angle = car.Rotation.Z
        Tick()
        ' Each plain frame turns the preview by 1 degree.
        Assert.Equal(angle + 1, car.Rotation.Z)
        Tick(GTA.Control.ParachuteBrakeLeft, 3)
        ' Three held frames add 6 degrees on top of the first tick's 1 and stop the automatic
        ' spin, which the next released frame turns back on.
        Assert.Equal(angle + 7, car.Rotation.Z)
        Assert.False(shop.Dealer.VehicleSpin)
        Tick()
        Assert.True(shop.Dealer.VehicleSpin)
        Tick(GTA.Control.ParachuteBrakeRight)
        Assert.Equal(angle + 6, car.Rotation.Z)
        Tick()
        Tick(GTA.Control.SelectWeaponUnarmed)
        ' Unarmed opens all six doors and Melee shuts them, through the doors-shut native.
        Assert.Equal(6, car.OpenDoors.Count)
        Tick(GTA.Control.SelectWeaponMelee)
        Assert.Empty(car.OpenDoors)
        ' Each VehicleRoof press toggles the roof through the lower and raise natives.
        Tick(GTA.Control.VehicleRoof)
        Assert.Equal(VehicleRoofState.Opened, car.RoofState)
        Tick(GTA.Control.VehicleRoof)
        Assert.Equal(VehicleRoofState.Closed, car.RoofState)
        ' NextCamera switches between the game camera, with no rendering camera, and the showroom
        ' camera at CameraPos.
        Tick(GTA.Control.NextCamera)
        Assert.Null(World.RenderingCamera)
        Tick(GTA.Control.NextCamera)
        Assert.Equal(shop.Dealer.CameraPos, World.RenderingCamera.Position)
        ' Every shop enters on its showroom camera: the first press switches to the game camera.
        For Each other As Script In New Script() {New GA, New LRS, New PDM}
            Enter(Load(other))
            Tick(GTA.Control.NextCamera)
            Assert.Null(World.RenderingCamera)
        Next
    End Sub

    <Fact>
    Public Sub PaintIsAppliedWhileScrollingAndSelectingStepsBack()
        NewGame()
        Dim shop = Load(New LRS)
        Enter(shop)
        Dim car = shop.Dealer.VehiclePreview
        shop.MainMenu.Visible = False
        ' Highlighting the second row of either custom colour menu paints that side black at once,
        ' without selecting.
        For Each menu In {shop.CPriColorMenu, shop.CSecColorMenu}
            menu.Visible = True
            Tick(GTA.Control.FrontendDown)
            menu.Visible = False
        Next
        Assert.Equal({Color.FromArgb(255, 0, 0, 0), Color.FromArgb(255, 0, 0, 0)}, {car.CustomPrimaryColor, car.CustomSecondaryColor})
        ' The second row of the classic menu sets the secondary to 147, and the second metallic
        ' row sets the primary to 4.
        For Each menu In {shop.ClassicColorMenu2, shop.MetallicColorMenu}
            menu.Visible = True
            Tick(GTA.Control.FrontendDown)
            menu.Visible = False
        Next
        ' Metallic "Silver" (4) is of type 1, so the pearlescent follows the primary.
        Assert.Equal({147, 4, 4}, {CInt(car.SecondaryColor), CInt(car.PrimaryColor), CInt(car.PearlescentColor)})
        Assert.Equal({Color.Empty, Color.Empty}, {car.CustomPrimaryColor, car.CustomSecondaryColor})
        shop.PeaColorMenu.Visible = True
        ' The pearlescent menu's second row is 142.
        Tick(GTA.Control.FrontendDown)
        Assert.Equal(142, CInt(car.PearlescentColor))
        ' Selecting a paint steps back to the primary colour menu it was reached from.
        Tick(GTA.Control.FrontendAccept)
        Assert.False(shop.PeaColorMenu.Visible)
        Assert.True(shop.PriColorMenu.Visible)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub RemoveColorClearsTheOtherKindOfPaintOnlyWhenSet(removeColor As Boolean)
        NewGame()
        Settings.RemoveColor = removeColor
        Dim shop = Load(New BOM)
        Enter(shop)
        Dim car = shop.Dealer.VehiclePreview
        car.CustomPrimaryColor = Color.Red
        shop.MainMenu.Visible = False
        shop.ClassicColorMenu.Visible = True
        Tick(GTA.Control.FrontendDown)
        Assert.Equal(147, CInt(car.PrimaryColor))
        ' With RemoveColor a classic paint clears the custom one; without it the red custom paint
        ' stays.
        Assert.Equal(If(removeColor, Color.Empty, Color.Red), car.CustomPrimaryColor)
        shop.ClassicColorMenu.Visible = False
        shop.CPriColorMenu.Visible = True
        Tick(GTA.Control.FrontendDown)
        ' Likewise a custom paint resets the classic primary to 0 only when RemoveColor is set,
        ' otherwise 147 stays.
        Assert.Equal(If(removeColor, 0, 147), CInt(car.PrimaryColor))
    End Sub

    <Fact>
    Public Sub PlateStyleAndNumberAreSetAndTheCameraRestored()
        NewGame()
        Dim shop = Load(New BOM)
        Enter(shop)
        Dim car = shop.Dealer.VehiclePreview
        Dim plate = car.NumberPlate
        shop.MainMenu.Visible = False
        shop.PlateMenu.Visible = True
        ' The plate menu's second row sets style 1 through the plate-index native; Accept returns
        ' to the customise menu.
        Tick(GTA.Control.FrontendDown)
        Assert.Equal(1, car.PlateStyle)
        Tick(GTA.Control.FrontendAccept)
        Assert.True(shop.CustomiseMenu.Visible)
        Tick(GTA.Control.FrontendUp)
        Tick(GTA.Control.FrontendUp)
        Game.NextUserInput = ""
        ' Two Ups reach the plate number row; an empty keyboard answer leaves the plate as it was.
        Tick(GTA.Control.FrontendAccept)
        Assert.True(Shown("keyboard (""" & plate & """, 9)"))
        Assert.Equal(plate, car.NumberPlate)
        ' Clearing the rendering camera by hand does not stop the shop restoring its showroom
        ' camera after the plate is typed, since the view it restores depends on the player's last
        ' camera choice.
        World.RenderingCamera = Nothing
        Game.NextUserInput = "DEALER 1"
        Tick(GTA.Control.FrontendAccept)
        Assert.Equal("DEALER 1", car.NumberPlate)
        Assert.Equal(shop.Dealer.CameraPos, World.RenderingCamera.Position)
        ' After a switch to the game camera, the plate keeps that view.
        Tick(GTA.Control.NextCamera)
        Assert.Null(World.RenderingCamera)
        Tick(GTA.Control.FrontendAccept)
        Assert.Null(World.RenderingCamera)
    End Sub

    <Fact>
    Public Sub UpgradesAreFittedAndGetAweighOffersNeitherUpgradesNorPlates()
        NewGame()
        Dim shop = Load(New PDM)
        Enter(shop)
        Dim car = shop.Dealer.VehiclePreview
        shop.MainMenu.Visible = False
        shop.CustomiseMenu.Visible = True
        ' Down then Accept in the customise menu fits the upgrades: mod kit 0, suspension and
        ' engine at 3, brakes and transmission at 2, armour at 4, xenon lights and turbo, and
        ' tyres that cannot burst.
        Tick(GTA.Control.FrontendDown)
        Tick(GTA.Control.FrontendAccept)
        Assert.Equal(0, car.ModKit)
        Assert.Equal({3, 3, 2, 2, 4}, {VehicleMod.Suspension, VehicleMod.Engine, VehicleMod.Brakes, VehicleMod.Transmission, VehicleMod.Armor}.Select(Function(m) car.Mods(m)))
        Assert.True(car.ToggleMods.SetEquals({VehicleToggleMod.XenonHeadlights, VehicleToggleMod.Turbo}))
        Assert.False(car.CanTiresBurst)
        ' Get Aweigh's customise menu has only Color, with neither upgrades nor plates.
        Assert.Equal({"Color"}, New GA().CustomiseMenu.MenuItems.Select(Function(i) i.Text))
    End Sub
End Class

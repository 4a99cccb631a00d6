''' <summary>The purchase order: test drive, purchase, backing out, and leaving the shop.</summary>
Public Class SaleTests
    <Fact>
    Public Sub TestDriveEndsWhenThePlayerLeavesTheVehicleWhichIsRepaired()
        NewGame()
        Dim shop = Load(New PDM)
        OpenPurchaseOrder(shop)
        Dim car = shop.Dealer.VehiclePreview
        ' In the purchase order, Down from the first row then Accept starts the test drive.
        Tick(GTA.Control.FrontendDown)
        Tick(GTA.Control.FrontendAccept)
        Assert.Same(car, GamePlayerChar.CurrentVehicle)
        Assert.Equal(shop.Dealer.TestDrivePos, car.Position)
        Assert.True(car.IsDriveable)
        Assert.Equal(VehicleLockStatus.Unlocked, car.LockStatus)
        Assert.False(shop.ConfirmMenu.Visible)
        Tick()
        ' The damage is done mid-drive; the test treats moving the player onto the car's position
        ' as leaving it, after which the car is back on its preview spot, locked, undriveable and
        ' at engine health 1000.
        car.EngineHealth = 300
        GamePlayerChar.Position = car.Position
        Tick()
        Assert.Equal(shop.Dealer.PlayerPos, GamePlayerChar.Position)
        Assert.Equal(shop.Dealer.VehiclePreviewPos, car.Position)
        Assert.False(car.IsDriveable)
        Assert.Equal(VehicleLockStatus.CannotBeTriedToEnter, car.LockStatus)
        Assert.Equal(1000, car.EngineHealth)
        Assert.True(shop.ConfirmMenu.Visible)
        Assert.Equal(shop.Dealer.CameraPos, World.RenderingCamera.Position)
    End Sub

    <Fact>
    Public Sub TestDriveEndsBeyond450UnitsFromTheDoor()
        NewGame()
        Dim shop = Load(New BOM)
        OpenPurchaseOrder(shop)
        Dim car = shop.Dealer.VehiclePreview
        Tick(GTA.Control.FrontendDown)
        Tick(GTA.Control.FrontendAccept)
        Tick()
        car.EngineHealth = 300
        ' 449 and 451 units bracket the 450-unit limit; ending the drive this way leaves the
        ' engine at 300, unlike getting out.
        car.Position = Offset(shop.Dealer.ShopDoorVector, 449)
        Tick()
        Assert.Same(car, GamePlayerChar.CurrentVehicle)
        car.Position = Offset(shop.Dealer.ShopDoorVector, 451)
        Tick()
        Assert.False(GamePlayerChar.IsInVehicle)
        Assert.Equal(shop.Dealer.PlayerPos, GamePlayerChar.Position)
        Assert.Equal(shop.Dealer.VehiclePreviewPos, car.Position)
        Assert.Equal(VehicleLockStatus.CannotBeTriedToEnter, car.LockStatus)
        Assert.Equal(300, car.EngineHealth)
        Assert.True(shop.ConfirmMenu.Visible)
    End Sub

    <Fact>
    Public Sub PurchaseTakesTheMoneyAndHandsTheVehicleOver()
        NewGame()
        Dim shop = Load(New LRS)
        OpenPurchaseOrder(shop)
        Dim car = shop.Dealer.VehiclePreview
        ' Cash exactly equal to the price is enough and leaves 0.
        GamePlayer.Money = shop.Dealer.VehiclePrice
        ' Up from the first row wraps to the last, which these tests use as the purchase.
        Tick(GTA.Control.FrontendUp)
        Tick(GTA.Control.FrontendAccept)
        Assert.Equal(0, GamePlayer.Money)
        Assert.Same(car, GamePlayerChar.CurrentVehicle)
        Assert.Equal(shop.Dealer.TestDrivePos, car.Position)
        Assert.Equal(VehicleLockStatus.Unlocked, car.LockStatus)
        Assert.True(car.Exists)
        ' The shop drops its reference to the sold car, which stays in the world as the player's.
        Assert.Null(shop.Dealer.VehiclePreview)
        Assert.True(Called(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "PROPERTY_PURCHASE"))
        Assert.True(Shown("big message: ~y~Vehicle Purchased / ~w~BF BFINJECTION"))
        Assert.Equal(-1, shop.Dealer.TaskScriptStatus)
    End Sub

    <Fact>
    Public Sub WithLessCashThanThePriceTheCharactersBankRefuses()
        NewGame()
        Dim shop = Load(New BOM)
        OpenPurchaseOrder(shop)
        Tick(GTA.Control.FrontendUp)
        ' One dollar short of the price is refused, whatever the character.
        GamePlayer.Money = shop.Dealer.VehiclePrice - 1
        ' Zip pairs each player model with the bank expected in the refusal notification; a model
        ' other than player_one and player_two gets the same bank as player_zero.
        For Each character In {"player_zero", "player_one", "player_two", "a_m_y_hipster_01"}.Zip({"CHAR_BANK_MAZE", "CHAR_BANK_FLEECA", "CHAR_BANK_BOL", "CHAR_BANK_MAZE"}, Function(c, b) {c, b})
            GamePlayerChar.Model = New Model(character(0))
            Tick(GTA.Control.FrontendAccept)
            ' Called matches leading arguments, so the bank name is the notification's first
            ' argument.
            Assert.True(Called(GTA.Native.Hash._SET_NOTIFICATION_MESSAGE, character(1)))
        Next
        Assert.Equal(shop.Dealer.VehiclePrice - 1, GamePlayer.Money)
        Assert.False(GamePlayerChar.IsInVehicle)
    End Sub

    <Fact>
    Public Sub TheRestoredVehicleSelectedWithoutScrollingIsSoldAtItsPrice()
        NewGame()
        Dim shop = Load(New BOM)
        Enter(shop)
        ' Accept opens Stock, and a second Accept selects the preview restored on entering without
        ' any highlight move.
        Tick(GTA.Control.FrontendAccept)
        Tick(GTA.Control.FrontendAccept)
        ' 36000 is the first Stock row's price, the Willard Faction at $36,000, so the purchase
        ' leaves exactly 0.
        GamePlayer.Money = 36000
        Tick(GTA.Control.FrontendUp)
        Tick(GTA.Control.FrontendAccept)
        Assert.Equal(0, GamePlayer.Money)
        Assert.True(GamePlayerChar.IsInVehicle)
    End Sub

    <Fact>
    Public Sub BackingOutOfThePurchaseOrderReopensTheResetCatalogue()
        NewGame()
        Dim shop = Load(New GA)
        OpenPurchaseOrder(shop)
        ' The catalogue's selection is pushed to 2 and the order's moved to 1; backing out must
        ' reset both to 0 and land on the main menu, not the boat list.
        shop.BoatMenu.CurrentSelection = 2
        Tick(GTA.Control.FrontendDown)
        Tick(GTA.Control.FrontendCancel)
        Assert.False(shop.ConfirmMenu.Visible)
        Assert.True(shop.MainMenu.Visible)
        Assert.Equal({0, 0}, {shop.BoatMenu.CurrentSelection, shop.ConfirmMenu.CurrentSelection})
        ' An empty log shows no error was caught on the way back.
        Assert.Equal("", Logged())
    End Sub

    <Fact>
    Public Sub LeavingPutsThePlayerAtTheDoorAndSavesTheLastVehicle()
        NewGame()
        Dim shop = Load(New BOM)
        Enter(shop)
        Tick(GTA.Control.FrontendAccept)
        ' Accept opens Stock and Down previews its second row, the Moonbeam saved as the last
        ' vehicle.
        Tick(GTA.Control.FrontendDown)
        Dim car = shop.Dealer.VehiclePreview
        ' The first Cancel returns to the main menu, the second leaves the shop.
        Tick(GTA.Control.FrontendCancel)
        Tick(GTA.Control.FrontendCancel)
        Assert.Equal(shop.Dealer.ShopDoorVector, GamePlayerChar.Position)
        ' Leaving writes the preview's hash and name into the config file under keys prefixed bom.
        Dim config = IO.File.ReadAllLines(IO.Path.Combine("Scripts", "CarDealership", "config.cfg"))
        Assert.Contains("bomLastVehHash=" & car.Model.Hash, config)
        Assert.Contains("bomLastVehName=DECLASSE MOONBEAM", config)
        Assert.False(car.Exists)
        Assert.Null(World.RenderingCamera)
        Assert.False(shop.MainMenu.Visible)
        Assert.Equal({0, 0}, {shop.StockMenu.CurrentSelection, shop.MainMenu.CurrentSelection})
        Tick()
        ' One frame after leaving, the HUD is no longer hidden.
        Assert.False(Called(GTA.Native.Hash.HIDE_HUD_AND_RADAR_THIS_FRAME))
        Assert.Equal("", Logged())
    End Sub
End Class

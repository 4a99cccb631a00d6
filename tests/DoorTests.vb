''' <summary>The map blip, the door, entering the shop, the script's start and end, texts and the log.</summary>
Public Class DoorTests
    <Fact>
    Public Sub BlipShowsTheShopAndHidesInMissionsAndWhenWanted()
        NewGame()
        Dim shop = Load(New BOM)
        Dim blip = shop.Dealer.Blip
        Assert.Contains(blip, World.Blips)
        Assert.Equal(BlipSprite.PersonalVehicleCar, blip.Sprite)
        Assert.Equal(BlipColor.Yellow, blip.Color)
        Assert.Equal("Benny's Original Motor Works", blip.Name)
        Assert.Equal(1.2F, blip.Scale)

        ' Offset shifts only X, so the player stands 99 and then 101 units from the door; the
        ' vertical cylinder marker is drawn at the first distance and gone at the second.
        GamePlayerChar.Position = Offset(shop.Dealer.ShopDoorVector, 99)
        Tick()
        Assert.Equal(255, blip.Alpha)
        Assert.True(Shown("marker VerticalCylinder"))
        GamePlayerChar.Position = Offset(shop.Dealer.ShopDoorVector, 101)
        Tick()
        Assert.False(Shown("marker"))

        ' A wanted level of 1 leaves the blip at full alpha; from 2 it is hidden, and a mission
        ' hides it even with no wanted level.
        GamePlayer.WantedLevel = 1
        Tick()
        Assert.Equal(255, blip.Alpha)
        GamePlayer.WantedLevel = 2
        Tick()
        Assert.Equal(0, blip.Alpha)
        GamePlayer.WantedLevel = 0
        Game.MissionFlag = True
        Tick()
        Assert.Equal(0, blip.Alpha)
    End Sub

    <Fact>
    Public Sub DoorPromptsToEnterOrToLoseTheWantedLevel()
        NewGame()
        Dim shop = Load(New GA)
        ' 2.9 and 3.1 units bracket the distance within which the entry prompt is offered.
        GamePlayerChar.Position = Offset(shop.Dealer.ShopDoorVector, 2.9)
        Tick()
        Assert.True(Shown("""Press ~INPUT_CONTEXT~ to enter Get Aweigh."""))
        GamePlayer.WantedLevel = 1
        Tick()
        Assert.False(Shown("to enter"))
        ' Called matches only the leading arguments, so this finds a help-text call whose first
        ' argument is LOSE_WANTED, shown in place of the entry prompt.
        Assert.True(Called(GTA.Native.Hash.DISPLAY_HELP_TEXT_THIS_FRAME, "LOSE_WANTED"))
        GamePlayer.WantedLevel = 0
        GamePlayerChar.Position = Offset(shop.Dealer.ShopDoorVector, 3.1)
        Tick()
        Assert.False(Shown("to enter"))
    End Sub

    <Fact>
    Public Sub EnteringOpensTheShopOnTheLastVehicle()
        NewGame()
        Dim shop = Load(New LRS)
        Enter(shop)
        Assert.True(Shown("fade out"))
        Assert.True(shop.MainMenu.Visible)
        Assert.Equal(shop.Dealer.CameraPos, World.RenderingCamera.Position)
        Assert.Equal(shop.Dealer.PlayerPos, GamePlayerChar.Position)
        Assert.Equal(Settings.lrs_LastVehHash, shop.Dealer.VehiclePreview.Model.Hash)
        Assert.Equal("blazer", shop.Dealer.VehiclePreview.Model.Name)
        Assert.Equal("NAGASAKI BLAZER", shop.Dealer.VehicleName)
        Assert.Equal(VehicleLockStatus.CannotBeTriedToEnter, shop.Dealer.VehiclePreview.LockStatus)
        ' The HUD is hidden on frames ticked after entering; Tick keeps only the natives of the
        ' frame it ran last.
        Tick()
        Assert.True(Called(GTA.Native.Hash.HIDE_HUD_AND_RADAR_THIS_FRAME))
        Assert.True(Shown("""NAGASAKI BLAZER"""))
    End Sub

    <Fact>
    Public Sub UnloadingRemovesTheBlip()
        NewGame()
        Dim shop = Load(New PDM)
        shop.Abort()
        Assert.DoesNotContain(shop.Dealer.Blip, World.Blips)
    End Sub

    <Fact>
    Public Sub ShowroomInteriorIsLoadedAtStart()
        NewGame()
        Load(New PDM)
        ' Load runs no frame, so the natives come straight from the call list, filled while the
        ' scripts were built after NewGame cleared it.
        Natives = GTA.Native.Function.Calls.ToList()
        Assert.True(Called(GTA.Native.Hash.REQUEST_IPL, "shr_int"))
        Assert.True(Called(GTA.Native.Hash.REMOVE_IPL, "fakeint"))
        Assert.True(Called(GTA.Native.Hash._ENABLE_INTERIOR_PROP))
    End Sub

    <Fact>
    Public Sub TextsComeFromTheLanguageFileOfTheGamesLanguage()
        NewGame()
        Dim folder = IO.Path.Combine(Application.StartupPath, "scripts", "CarDealership", "Languages")
        Dim french = IO.Path.Combine(folder, "french.cfg")
        ' The French file copies the American one with the Stock button relabelled, and German
        ' must not pick up that wording.
        IO.File.WriteAllLines(french, IO.File.ReadAllLines(IO.Path.Combine(folder, "american.cfg")).Select(Function(l) l.Replace("BTN_STOCK=Stock", "BTN_STOCK=Série")))
        Try
            Game.Language = Language.French
            Assert.Equal("Série", New BOM().MainMenu.MenuItems(0).Text)
            Game.Language = Language.German
            Assert.Equal("Stock", New BOM().MainMenu.MenuItems(0).Text)
        Finally
            ' Deleted even when an assertion fails, since every test shares this Languages folder.
            IO.File.Delete(french)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorsGoToTheLog()
        NewGame()
        Dim shop = Load(New BOM)
        ' With the shop never entered, moving the highlight in a paint menu ends in a null
        ' reference; the test expects its message in the log file rather than an exception out of
        ' Tick.
        shop.ClassicColorMenu.Visible = True
        Tick(GTA.Control.FrontendDown)
        Assert.Contains("Object reference", Logged())
    End Sub
End Class

<Assembly: CollectionBehavior(CollectionBehavior.CollectionPerAssembly)>

''' <summary>
''' Drives the game stand-in as its host does: a new game, the shops constructed, and frames in
''' which the player's controls are pressed and every script ticks once.
''' </summary>
Module Play
    Public Scripts As New List(Of Script)
    ''' <summary>What the last frame showed, and the natives it called.</summary>
    Public Frame As New List(Of String)
    Public Natives As New List(Of KeyValuePair(Of GTA.Native.Hash, Object()))
    Public ReadOnly LogFile As String = IO.Path.Combine(Application.StartupPath, "scripts", "CarDealership", "CarDealership.log")

    Public ReadOnly Property Settings As Car_Dealership.My.MySettings
        Get
            Return Car_Dealership.My.MySettings.Default
        End Get
    End Property

    Public Sub NewGame()
        Game.Player = New Player With {.Money = 0}
        Game.MissionFlag = False
        Game.Language = Language.American
        Game.NextUserInput = ""
        World.Vehicles.Clear()
        World.Blips.Clear()
        World.Cameras.Clear()
        World.RenderingCamera = Nothing
        HideHud = False
        Settings.Reset()
        IO.File.Delete(LogFile)
        Game.EndFrame()
        GTA.Native.Function.Calls.Clear()
    End Sub

    Public Function Load(Of T As Script)(shop As T) As T
        Scripts = New List(Of Script) From {shop, New HideHudScript}
        Return shop
    End Function

    ''' <summary>Runs frames with the control held through them, then the frame it is released in.</summary>
    Public Sub Tick(Optional control As GTA.Control? = Nothing, Optional frames As Integer = 1)
        If control.HasValue Then Game.Hold(control.Value, frames)
        For i As Integer = 1 To frames
            For Each s In Scripts
                s.DoTick()
            Next
            Frame = Report.Lines.ToList()
            Natives = GTA.Native.Function.Calls.ToList()
            GTA.Native.Function.Calls.Clear()
            Game.EndFrame()
        Next
    End Sub

    Public Function Shown(text As String) As Boolean
        Return Frame.Any(Function(l) l.Contains(text))
    End Function

    Public Function Called(hash As GTA.Native.Hash, ParamArray args As Object()) As Boolean
        Return Natives.Any(Function(c) c.Key = hash AndAlso c.Value.Take(args.Length).SequenceEqual(args))
    End Function

    Public Function Offset(p As GTA.Math.Vector3, dx As Single) As GTA.Math.Vector3
        Return New GTA.Math.Vector3(p.X + dx, p.Y, p.Z)
    End Function

    Public Function Logged() As String
        Return If(IO.File.Exists(LogFile), IO.File.ReadAllText(LogFile), "")
    End Function

    ''' <summary>Walks to the shop's door and enters.</summary>
    Public Sub Enter(shop As Object)
        GamePlayerChar.Position = shop.Dealer.ShopDoorVector
        Tick(GTA.Control.Context)
    End Sub

    ''' <summary>Enters, opens the first list, shows its first vehicle and opens its purchase order.</summary>
    Public Sub OpenPurchaseOrder(shop As Object)
        Enter(shop)
        Tick(GTA.Control.FrontendAccept)
        Tick(GTA.Control.FrontendDown)
        Tick(GTA.Control.FrontendUp)
        Tick(GTA.Control.FrontendAccept)
    End Sub
End Module

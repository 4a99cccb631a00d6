''' <summary>
''' Holds the state of one dealership: its map marker, shop door, preview and test drive spots, the
''' chosen vehicle and camera settings.
''' </summary>
Public Class Dealer
    ''' <summary>
    ''' Starts as Nothing because the constructor never assigns it, so code reading SelectedVehicle
    ''' before a choice is made gets Nothing rather than an empty string.
    ''' </summary>
    Private _SelectedVehicle As String
    Private _DealerName As String
    Private _VehicleName As String
    ''' <summary>
    ''' VehiclePrice and Price are kept in separate fields with separate properties; setting one
    ''' never changes the other, and both start at 0.
    ''' </summary>
    Private _VehiclePrice As Integer
    Private _TestDrive As Integer
    Private _ChangeCamera As Integer
    Private _TaskScriptStatus As Integer
    Private _Price As Integer
    ''' <summary>
    ''' The preview vehicle and the camera start as Nothing, unlike the marker, which the
    ''' constructor creates at once.
    ''' </summary>
    Private _VehPreview As GTA.Vehicle
    Private _Blip As GTA.Blip
    Private _Camera As GTA.Camera
    Private _VehicleSpin As Boolean
    Private _ShowVehicleName As Boolean
    Private _ShopDoorVector As GTA.Math.Vector3
    ''' <summary>
    ''' These Vector3 fields are structures, so any that is never assigned reads as the origin (0,
    ''' 0, 0) rather than Nothing.
    ''' </summary>
    Private _TestDrivePos As GTA.Math.Vector3
    Private _VehiclePreviewPos As GTA.Math.Vector3
    Private _CameraPos As GTA.Math.Vector3
    Private _CameraRot As GTA.Math.Vector3
    Private _PlayerPos As GTA.Math.Vector3
    ''' <summary>
    ''' Starts at 0 until a value is assigned, since the constructor does not set it.
    ''' </summary>
    Private _CameraFOV As Single
    Private _PlayerHeading As Single
    Private _ShopDoorDist As Single

    ''' <summary>
    ''' Position serves as both the marker location and the shop door, so ShopDoorDist measures to
    ''' the marker until ShopDoorVector is reassigned.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Position As GTA.Math.Vector3, ByVal BlipSprite As GTA.BlipSprite, ByVal BlipColor As GTA.BlipColor, ByVal VehiclePreviewPos As GTA.Math.Vector3)

        ' The name is copied to the marker only here, so a later DealerName assignment leaves the
        ' map label showing the old name.
        _DealerName = Name
        ' The marker is created in the game world as soon as the object is built, so each new
        ' Dealer adds one to the map.
        _Blip = GTA.World.CreateBlip(Position)
        _Blip.Sprite = BlipSprite
        _Blip.Color = BlipColor
        ' This is the point that VehiclePreviewDist measures to, so it must be set here for that
        ' distance to be meaningful.
        _VehiclePreviewPos = VehiclePreviewPos
        ' A short-range marker only shows on the minimap when the player is nearby.
        _Blip.IsShortRange = True
        _Blip.Name = Name
        _ShopDoorVector = Position
        _VehicleName = Nothing
        ' TestDrive and TaskScriptStatus start at 1 and -1, not the default 0, so code comparing
        ' them against 0 treats a new dealer by these starting values.
        _TestDrive = 1
        ' ChangeCamera starts at 0, spinning starts on and the name display starts off for every
        ' new dealer.
        _ChangeCamera = 0
        _TaskScriptStatus = -1
        _VehicleSpin = True
        _ShowVehicleName = False

    End Sub
    Public Property SelectedVehicle() As String
        Get
            Return _SelectedVehicle
        End Get
        Set(value As String)
            _SelectedVehicle = value
        End Set
    End Property
    Public Property DealerName() As String
        Get
            Return _DealerName
        End Get
        Set(ByVal value As String)
            _DealerName = value
        End Set
    End Property
    Public Property VehicleName() As String
        Get
            Return _VehicleName
        End Get
        Set(ByVal value As String)
            _VehicleName = value
        End Set
    End Property
    Public Property VehiclePrice() As Integer
        Get
            Return _VehiclePrice
        End Get
        Set(ByVal value As Integer)
            _VehiclePrice = value
        End Set
    End Property
    Public Property TestDrive() As Integer
        Get
            Return _TestDrive
        End Get
        Set(ByVal value As Integer)
            _TestDrive = value
        End Set
    End Property
    Public Property ChangeCamera() As Integer
        Get
            Return _ChangeCamera
        End Get
        Set(ByVal value As Integer)
            _ChangeCamera = value
        End Set
    End Property
    Public Property TaskScriptStatus() As Integer
        Get
            Return _TaskScriptStatus
        End Get
        Set(value As Integer)
            _TaskScriptStatus = value
        End Set
    End Property
    Public Property Price() As Integer
        Get
            Return _Price
        End Get
        Set(ByVal value As Integer)
            _Price = value
        End Set
    End Property
    ''' <summary>
    ''' The setter only swaps the reference, so assigning a new vehicle leaves any previous one in
    ''' the world unless it is removed before the swap.
    ''' </summary>
    Public Property VehiclePreview() As GTA.Vehicle
        Get
            Return _VehPreview
        End Get
        Set(ByVal value As GTA.Vehicle)
            _VehPreview = value
        End Set
    End Property
    ''' <summary>
    ''' Replacing the marker here does not remove the old one from the map; it only stops this
    ''' object from referring to it.
    ''' </summary>
    Public Property Blip() As GTA.Blip
        Get
            Return _Blip
        End Get
        Set(ByVal value As GTA.Blip)
            _Blip = value
        End Set
    End Property
    ''' <summary>
    ''' As with the other setters, this only stores the reference and does not change which camera
    ''' is rendering.
    ''' </summary>
    Public Property Camera() As GTA.Camera
        Get
            Return _Camera
        End Get
        Set(ByVal value As GTA.Camera)
            _Camera = value
        End Set
    End Property
    Public Property VehicleSpin() As Boolean
        Get
            Return _VehicleSpin
        End Get
        Set(ByVal value As Boolean)
            _VehicleSpin = value
        End Set
    End Property
    Public Property ShowVehicleName() As Boolean
        Get
            Return _ShowVehicleName
        End Get
        Set(ByVal value As Boolean)
            _ShowVehicleName = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a new point moves the target of ShopDoorDist, which until then measures to the
    ''' marker position given to the constructor.
    ''' </summary>
    Public Property ShopDoorVector() As GTA.Math.Vector3
        Get
            Return _ShopDoorVector
        End Get
        Set(ByVal value As GTA.Math.Vector3)
            _ShopDoorVector = value
        End Set
    End Property
    Public Property TestDrivePos() As GTA.Math.Vector3
        Get
            Return _TestDrivePos
        End Get
        Set(ByVal value As GTA.Math.Vector3)
            _TestDrivePos = value
        End Set
    End Property
    ''' <summary>
    ''' Changing this moves the target of VehiclePreviewDist on its next read.
    ''' </summary>
    Public Property VehiclePreviewPos() As GTA.Math.Vector3
        Get
            Return _VehiclePreviewPos
        End Get
        Set(ByVal value As GTA.Math.Vector3)
            _VehiclePreviewPos = value
        End Set
    End Property
    ''' <summary>
    ''' CameraPos, CameraRot and CameraFOV are stored settings only; writing them does not move or
    ''' reconfigure the object held in Camera.
    ''' </summary>
    Public Property CameraPos() As GTA.Math.Vector3
        Get
            Return _CameraPos
        End Get
        Set(ByVal value As GTA.Math.Vector3)
            _CameraPos = value
        End Set
    End Property
    Public Property CameraRot() As GTA.Math.Vector3
        Get
            Return _CameraRot
        End Get
        Set(ByVal value As GTA.Math.Vector3)
            _CameraRot = value
        End Set
    End Property
    ''' <summary>
    ''' PlayerPos and PlayerHeading are stored values that are not kept in step with the live
    ''' player; the distance properties read the player's current position instead.
    ''' </summary>
    Public Property PlayerPos() As GTA.Math.Vector3
        Get
            Return _PlayerPos
        End Get
        Set(ByVal value As GTA.Math.Vector3)
            _PlayerPos = value
        End Set
    End Property
    Public Property CameraFOV() As Single
        Get
            Return _CameraFOV
        End Get
        Set(ByVal value As Single)
            _CameraFOV = value
        End Set
    End Property
    Public Property PlayerHeading() As Single
        Get
            Return _PlayerHeading
        End Get
        Set(ByVal value As Single)
            _PlayerHeading = value
        End Set
    End Property
    'Read-Only
    Public ReadOnly Property ShopDoorDist() As Single
        Get
            ' Recomputed from the player's current position on every read; nothing is stored.
            Return GTA.World.GetDistance(GTA.Game.Player.Character.Position, Me.ShopDoorVector)
        End Get
    End Property

    ''' <summary>
    ''' Computed live on each read as the straight-line distance from the player to the preview
    ''' point, for example a player at (0, 0, 0) and a preview at (3, 4, 0) give 5.
    ''' </summary>
    Public ReadOnly Property VehiclePreviewDist() As Single
        Get
            Return GTA.World.GetDistance(GTA.Game.Player.Character.Position, Me.VehiclePreviewPos)
        End Get
    End Property

End Class

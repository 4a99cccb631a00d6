' Stand-in for the game and its script host (namespace GTA): it keeps the state that the scripts
' set and read, and reports what a frame shows and does. It is not a game: nothing moves by itself.
Imports GTA.Math

Namespace GTA
    ''' <summary>A script the host constructs, ticks once a frame and aborts when it unloads it.</summary>
    Public Class Script
        Public Event Tick As EventHandler
        Public Event Aborted As EventHandler

        ' Nothing runs beside the script here, so a wait returns at once.
        Public Shared Sub Wait(ms As Integer)
        End Sub

        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub Abort()
            RaiseEvent Aborted(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>What this frame showed and did, in the order it happened.</summary>
    Public NotInheritable Class Report
        Public Shared ReadOnly Lines As New List(Of String)

        Public Shared Sub Add(line As String)
            Lines.Add(line)
        End Sub
    End Class

    Public NotInheritable Class Game
        Private Shared ReadOnly Held As New Dictionary(Of Control, Integer)
        Private Shared ReadOnly JustPressed As New HashSet(Of Control)
        Private Shared ReadOnly JustReleased As New HashSet(Of Control)

        Public Shared Property Player As New Player
        Public Shared Property MissionFlag As Boolean
        Public Shared Property Language As Language = Language.American
        Public Shared Property IsScreenFadedOut As Boolean
        ''' <summary>The text the next on-screen keyboard returns; empty is a cancelled keyboard.</summary>
        Public Shared Property NextUserInput As String = ""

        Public Shared Sub FadeScreenOut(ms As Integer)
            IsScreenFadedOut = True
            Report.Add("fade out " & ms & " ms")
        End Sub

        Public Shared Sub FadeScreenIn(ms As Integer)
            IsScreenFadedOut = False
            Report.Add("fade in " & ms & " ms")
        End Sub

        ''' <summary>The game's text for a label; the stand-in has no text table, so the label itself.</summary>
        Public Shared Function GetGXTEntry(label As String) As String
            Return If(String.IsNullOrEmpty(label), "NULL", label)
        End Function

        Public Shared Function GetUserInput(defaultText As String, maxLength As Integer) As String
            Dim answer As String = NextUserInput
            NextUserInput = ""
            Report.Add("keyboard (""" & defaultText & """, " & maxLength & ") -> """ & answer & """")
            Return If(answer.Length > maxLength, answer.Substring(0, maxLength), answer)
        End Function

        ''' <summary>Holds a control down from this frame on for the given number of frames.</summary>
        Public Shared Sub Hold(control As Control, frames As Integer)
            JustPressed.Add(control)
            Held(control) = frames
        End Sub

        ''' <summary>
        ''' The index argument is ignored here, while the game reads the control from the input
        ''' group it names; the same holds for the two checks below.
        ''' </summary>
        Public Shared Function IsControlJustPressed(index As Integer, control As Control) As Boolean
            Return JustPressed.Contains(control)
        End Function

        Public Shared Function IsControlPressed(index As Integer, control As Control) As Boolean
            Return Held.ContainsKey(control)
        End Function

        Public Shared Function IsControlJustReleased(index As Integer, control As Control) As Boolean
            Return JustReleased.Contains(control)
        End Function

        ''' <summary>Ends a frame: the report is emptied and held controls count down to their release.</summary>
        Public Shared Sub EndFrame()
            Report.Lines.Clear()
            JustPressed.Clear()
            JustReleased.Clear()
            For Each c In Held.Keys.ToList()
                Held(c) -= 1
                If Held(c) <= 0 Then Held.Remove(c) : JustReleased.Add(c)
            Next
        End Sub
    End Class

    Public Class Player
        Public Property Character As New Ped(New Model("player_zero"))
        ''' <summary>
        ''' Money here is one stored value whatever the character; the game keeps separate cash for
        ''' Michael, Franklin and Trevor, so switching character with the host does not change it
        ''' here.
        ''' </summary>
        Public Property Money As Integer
        Public Property WantedLevel As Integer
    End Class

    Public Class Model
        Private Shared ReadOnly Names As New Dictionary(Of Integer, String)
        ' The game's classes of the vehicles the stand-in knows by name.
        Private Shared ReadOnly Classes As New Dictionary(Of String, VehicleClass)
        Public ReadOnly Property Hash As Integer
        Public ReadOnly Property Name As String

        Shared Sub New()
            For Each line In {"Compacts blista issi2 panto prairie", "Sedans primo primo2 asea fugitive premier tailgater",
                              "SUVs baller cavalcade granger huntley", "Coupes exemplar felon jackal zion",
                              "Muscle faction faction2 moonbeam moonbeam2 chino chino2 dominator gauntlet phoenix vigero",
                              "SportsClassics jb700 monroe stinger ztype", "Sports banshee jester ninef comet2",
                              "Super adder bullet entityxf zentorno t20", "OffRoad bfinjection blazer dune rebel2",
                              "Vans journey minivan pony speedo", "Boats dinghy jetmax speeder toro"}
                Dim words = line.Split(" "c)
                For Each modelName As String In words.Skip(1)
                    Classes(modelName) = CType([Enum].Parse(GetType(VehicleClass), words(0)), VehicleClass)
                    Names(Joaat(modelName)) = modelName
                Next
            Next
        End Sub

        Public Sub New(name As String)
            Me.Name = name.ToLowerInvariant()
            Hash = Joaat(Me.Name)
            Names(Hash) = Me.Name
        End Sub

        Public Sub New(hash As Integer)
            Me.Hash = hash
            Names.TryGetValue(hash, Name)
        End Sub

        ''' <summary>
        ''' A model missing from the class table gets Compacts, the enum's zero, where the game
        ''' reports the model's real class.
        ''' </summary>
        Public ReadOnly Property VehicleClass As VehicleClass
            Get
                Dim c As VehicleClass
                Classes.TryGetValue(If(Name, ""), c)
                Return c
            End Get
        End Property

        ' The game's hash of a model name (one-at-a-time).
        Private Shared Function Joaat(value As String) As Integer
            Dim h As ULong = 0
            For Each b In System.Text.Encoding.UTF8.GetBytes(value)
                h = (h + b) And &HFFFFFFFFUL
                h = (h + (h << 10)) And &HFFFFFFFFUL
                h = h Xor (h >> 6)
            Next
            h = (h + (h << 3)) And &HFFFFFFFFUL
            h = h Xor (h >> 11)
            h = (h + (h << 15)) And &HFFFFFFFFUL
            Return BitConverter.ToInt32(BitConverter.GetBytes(CUInt(h)), 0)
        End Function

        Public Overrides Function ToString() As String
            Return If(Name, Hash.ToString())
        End Function
    End Class

    Public Class Entity
        Private Shared LastHandle As Integer
        Public ReadOnly Property Handle As Integer = Threading.Interlocked.Increment(LastHandle)
        Public Property Model As Model
        Public Overridable Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property Heading As Single

        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            Return Object.ReferenceEquals(a, b)
        End Operator

        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return Not Object.ReferenceEquals(a, b)
        End Operator
    End Class

    Public Class Ped
        Inherits Entity
        Private _position As Vector3
        Public Property IsDead As Boolean
        Public Property CurrentVehicle As Vehicle

        Public Sub New(model As Model)
            Me.Model = model
        End Sub

        Public ReadOnly Property IsInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing
            End Get
        End Property

        ' In a vehicle the ped is where the vehicle is; placing him somewhere takes him out of it.
        Public Overrides Property Position As Vector3
            Get
                Return If(IsInVehicle, CurrentVehicle.Position, _position)
            End Get
            Set(value As Vector3)
                CurrentVehicle = Nothing
                _position = value
            End Set
        End Property
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Property Exists As Boolean = True
        Public Property IsPersistent As Boolean = True
        Public Property PrimaryColor As VehicleColor
        Public Property SecondaryColor As VehicleColor
        Public Property PearlescentColor As VehicleColor
        Public Property TrimColor As VehicleColor
        Public Property DashboardColor As VehicleColor
        Public Property CustomPrimaryColor As Color
        Public Property CustomSecondaryColor As Color
        Public Property IsDriveable As Boolean = True
        Public Property LockStatus As VehicleLockStatus = VehicleLockStatus.Unlocked
        Public Property DirtLevel As Single = 5
        Public Property EngineRunning As Boolean
        Public Property EngineHealth As Single = 1000
        Public Property NumberPlate As String
        Public Property PlateStyle As Integer
        Public Property RoofState As VehicleRoofState
        Public Property CanTiresBurst As Boolean = True
        Public Property ModKit As Integer = -1
        Public ReadOnly Property OpenDoors As New HashSet(Of VehicleDoor)
        Public ReadOnly Property Mods As New Dictionary(Of VehicleMod, Integer)
        Public ReadOnly Property ToggleMods As New HashSet(Of VehicleToggleMod)

        Public Sub New(model As Model)
            Me.Model = model
            NumberPlate = (Handle * 7919 Mod 100000000).ToString("00ABC000")
        End Sub

        Public ReadOnly Property ClassType As VehicleClass
            Get
                Return Model.VehicleClass
            End Get
        End Property

        ''' <summary>
        ''' Loose and instantly are ignored and the door is only recorded as open; the game swings
        ''' it open unless instantly is set.
        ''' </summary>
        Public Sub OpenDoor(door As VehicleDoor, loose As Boolean, instantly As Boolean)
            OpenDoors.Add(door)
        End Sub

        ''' <summary>
        ''' Variations is ignored and ModKit is not checked; the game applies a mod only after the
        ''' vehicle's mod kit has been set.
        ''' </summary>
        Public Sub SetMod(modType As VehicleMod, modIndex As Integer, variations As Boolean)
            Mods(modType) = modIndex
        End Sub

        Public Sub ToggleMod(toggleMod As VehicleToggleMod, toggle As Boolean)
            If toggle Then ToggleMods.Add(toggleMod) Else ToggleMods.Remove(toggleMod)
        End Sub

        Public Sub Delete()
            Exists = False
            World.Vehicles.Remove(Me)
            Report.Add("vehicle deleted: " & ToString())
        End Sub

        Public Sub MarkAsNoLongerNeeded()
            IsPersistent = False
        End Sub

        Public Overrides Function ToString() As String
            Return "vehicle #" & Handle & " " & Model.ToString()
        End Function
    End Class

    Public Class Blip
        Public Property Position As Vector3
        Public Property Sprite As BlipSprite
        Public Property Color As BlipColor
        Public Property IsShortRange As Boolean
        Public Property Name As String
        Public Property Scale As Single = 1
        Public Property Alpha As Integer = 255
        Public Property Exists As Boolean = True

        Public Sub Remove()
            Exists = False
            World.Blips.Remove(Me)
        End Sub
    End Class

    Public Class Camera
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property FieldOfView As Single
        Public Property ShakeType As CameraShake?
        Public Property ShakeAmplitude As Single

        Public Sub Shake(type As CameraShake, amplitude As Single)
            ShakeType = type
            ShakeAmplitude = amplitude
        End Sub
    End Class

    Public NotInheritable Class World
        Private Shared _renderingCamera As Camera
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Blips As New List(Of Blip)
        Public Shared ReadOnly Cameras As New List(Of Camera)

        Public Shared Function CreateBlip(position As Vector3) As Blip
            Dim b As New Blip With {.Position = position}
            Blips.Add(b)
            Return b
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3, heading As Single) As Vehicle
            Dim v As New Vehicle(model) With {.Position = position, .Heading = heading, .Rotation = New Vector3(0, 0, heading)}
            Vehicles.Add(v)
            Report.Add("vehicle created: " & v.ToString() & " at " & position.ToString())
            Return v
        End Function

        Public Shared Function GetDistance(a As Vector3, b As Vector3) As Single
            Return a.DistanceTo(b)
        End Function

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
            Dim c As New Camera With {.Position = position, .Rotation = rotation, .FieldOfView = fov}
            Cameras.Add(c)
            Return c
        End Function

        Public Shared Sub DestroyAllCameras()
            Cameras.Clear()
        End Sub

        Public Shared Property RenderingCamera As Camera
            Get
                Return _renderingCamera
            End Get
            Set(value As Camera)
                _renderingCamera = value
                Report.Add("camera: " & If(value Is Nothing, "game camera", "scripted camera at " & value.Position.ToString()))
            End Set
        End Property

        ''' <summary>
        ''' Nothing is drawn; only type, position and colour are reported, and direction, rotation
        ''' and scale are ignored.
        ''' </summary>
        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
            Report.Add("marker " & type.ToString() & " at " & pos.ToString() & " " & color.Name)
        End Sub
    End Class
End Namespace

' Stand-in for the game API's native calls (namespace GTA.Native). Each call is reported with its
' arguments; the ones that change a vehicle or the player change the stand-in's state too.
Namespace GTA.Native
    Public Enum Hash As ULong
        DISPLAY_HELP_TEXT_THIS_FRAME = &H960C9FF8F616E41CUL
        CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR = 1
        CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR
        LOWER_CONVERTIBLE_ROOF
        RAISE_CONVERTIBLE_ROOF
        PLAY_SOUND_FRONTEND
        SET_VEHICLE_COLOURS
        SET_VEHICLE_DOORS_SHUT
        SET_VEHICLE_FIXED
        SET_VEHICLE_MOD_KIT
        SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX
        SET_VEHICLE_ON_GROUND_PROPERLY
        SET_VEHICLE_TYRES_CAN_BURST
        TASK_WARP_PED_INTO_VEHICLE
        _SET_TEXT_COMPONENT_FORMAT
        _ADD_TEXT_COMPONENT_STRING
        _DISPLAY_HELP_TEXT_FROM_STRING_LABEL
        _SET_NOTIFICATION_TEXT_ENTRY
        _SET_NOTIFICATION_MESSAGE
        _DRAW_NOTIFICATION
        SET_TEXT_FONT
        SET_TEXT_SCALE
        SET_TEXT_COLOUR
        SET_TEXT_DROP_SHADOW
        SET_TEXT_RIGHT_JUSTIFY
        SET_TEXT_WRAP
        _SET_TEXT_ENTRY
        _DRAW_TEXT
        HIDE_HUD_AND_RADAR_THIS_FRAME
        REQUEST_IPL
        REMOVE_IPL
        GET_INTERIOR_AT_COORDS
        _ENABLE_INTERIOR_PROP
        REFRESH_INTERIOR
    End Enum

    Public NotInheritable Class [Function]
        ''' <summary>This frame's calls, each the hash and its arguments.</summary>
        Public Shared ReadOnly Calls As New List(Of KeyValuePair(Of Hash, Object()))

        Public Shared Sub [Call](hash As Hash, ParamArray args As Object())
            Calls.Add(New KeyValuePair(Of Hash, Object())(hash, args))
            Report.Add("native " & hash.ToString() & "(" & String.Join(", ", args.Select(AddressOf Show)) & ")")
            Dim v As Vehicle = If(args.Length > 0, TryCast(args(0), Vehicle), Nothing)
            If args.Length > 0 AndAlso TypeOf args(0) Is Integer Then v = World.Vehicles.Find(Function(x) x.Handle = CInt(args(0)))
            Select Case hash
                Case Hash.TASK_WARP_PED_INTO_VEHICLE : DirectCast(args(0), Ped).CurrentVehicle = DirectCast(args(1), Vehicle)
                Case Hash.SET_VEHICLE_DOORS_SHUT : v.OpenDoors.Clear()
                Case Hash.LOWER_CONVERTIBLE_ROOF : v.RoofState = VehicleRoofState.Opened
                Case Hash.RAISE_CONVERTIBLE_ROOF : v.RoofState = VehicleRoofState.Closed
                Case Hash.CLEAR_VEHICLE_CUSTOM_PRIMARY_COLOUR : v.CustomPrimaryColor = Color.Empty
                Case Hash.CLEAR_VEHICLE_CUSTOM_SECONDARY_COLOUR : v.CustomSecondaryColor = Color.Empty
                Case Hash.SET_VEHICLE_COLOURS : v.PrimaryColor = CType(args(1), VehicleColor) : v.SecondaryColor = CType(args(2), VehicleColor)
                Case Hash.SET_VEHICLE_NUMBER_PLATE_TEXT_INDEX : v.PlateStyle = CInt(args(1))
                Case Hash.SET_VEHICLE_MOD_KIT : v.ModKit = CInt(args(1))
                Case Hash.SET_VEHICLE_TYRES_CAN_BURST : v.CanTiresBurst = CBool(args(1))
                ' Here only the engine health is restored, while the game's native repairs the
                ' whole vehicle.
                Case Hash.SET_VEHICLE_FIXED : v.EngineHealth = 1000
            End Select
        End Sub

        ''' <summary>A call that returns a value: the stand-in has none to give, so the type's default.</summary>
        Public Shared Function [Call](Of T)(hash As Hash, ParamArray args As Object()) As T
            [Call](hash, args)
            Return Nothing
        End Function

        Private Shared Function Show(arg As Object) As String
            If TypeOf arg Is String Then Return """" & CStr(arg) & """"
            If TypeOf arg Is Ped Then Return "player"
            Return If(arg Is Nothing, "null", Convert.ToString(arg, Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace

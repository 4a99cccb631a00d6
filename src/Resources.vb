''' <summary>
''' The game's texts, screen output, vehicles and interiors, as the dealership scripts use them.
''' </summary>
Public Module Resources
    ''' <summary>Class names of the vehicles, in the game's language; each shop's constructor fills its own.</summary>
    Public VC_BOAT, VC_CLASSIC, VC_COMPACT, VC_COUPE, VC_MUSCLE, VC_SEDAN, VC_SPORT, VC_SUPER, VC_SUV, VC_OFF_ROAD, VC_VAN As String

    ''' <summary>
    ''' Key-to-text table of the current language file; Nothing until GetLangEntry first reads one.
    ''' </summary>
    Private LangEntries As Dictionary(Of String, String)
    ''' <summary>
    ''' The language LangEntries was read for; checked on each GetLangEntry call, so a language
    ''' switch reloads the table.
    ''' </summary>
    Private LangOf As Language

    Public Enum IconType
        RightJumpingArrow = 7
    End Enum

    Public Enum GTAFont
        UIDefault = 0
        Script = 1
        Title = 7
    End Enum

    ''' <summary>
    ''' DrawText tests only for Right; any other value sets no justification.
    ''' </summary>
    Public Enum GTAFontAlign
        Right = 2
    End Enum

    <Flags>
    Public Enum GTAFontStyleOptions
        DropShadow = 1
    End Enum

    ''' <summary>
    ''' The text of a key in the game's language, read from Languages\&lt;language&gt;.cfg (KEY=Text
    ''' lines). A language without its own file gets the American one.
    ''' </summary>
    Public Function GetLangEntry(key As String) As String
        ' Reads the file on the first call and whenever the game's language no longer matches
        ' LangOf.
        If LangEntries Is Nothing OrElse LangOf <> Game.Language Then
            Dim folder As String = Application.StartupPath & "\scripts\CarDealership\Languages\"
            ' The name is the member's in lower case: Language.French gives Languages\french.cfg.
            Dim file As String = folder & Game.Language.ToString().ToLower() & ".cfg"
            ' If american.cfg is missing too, ReadAllLines throws and the cache stays as it was,
            ' so the next call tries again.
            If Not IO.File.Exists(file) Then file = folder & "american.cfg"
            ' Lines starting with # or lacking = are dropped; each other line splits at its first
            ' =, so ABC=x=y gives key ABC and text x=y. Keys are not trimmed, and a repeated key
            ' makes ToDictionary throw.
            LangEntries = IO.File.ReadAllLines(file).Where(Function(l) Not l.StartsWith("#") AndAlso l.Contains("=")).ToDictionary(Function(l) l.Substring(0, l.IndexOf("=")), Function(l) l.Substring(l.IndexOf("=") + 1))
            LangOf = Game.Language
        End If
        ' A key the file lacks throws KeyNotFoundException; there is no fallback text.
        Return LangEntries(key)
    End Function

    Public Sub DisplayHelpTextThisFrame(text As String)
        ' Passing the text as a STRING component shows it as given rather than looking it up as a
        ' label; the notification and DrawText do the same.
        Native.Function.Call(Hash._SET_TEXT_COMPONENT_FORMAT, "STRING")
        Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, text)
        Native.Function.Call(Hash._DISPLAY_HELP_TEXT_FROM_STRING_LABEL, 0, False, True, -1)
    End Sub

    Public Sub DisplayNotificationThisFrame(sender As String, subject As String, message As String, icon As String, flash As Boolean, type As IconType)
        Native.Function.Call(Hash._SET_NOTIFICATION_TEXT_ENTRY, "STRING")
        Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, message)
        ' The icon name serves as both texture dictionary and texture name; sender and subject
        ' become the lines above the message.
        Native.Function.Call(Hash._SET_NOTIFICATION_MESSAGE, icon, icon, flash, CInt(type), sender, subject)
        Native.Function.Call(Hash._DRAW_NOTIFICATION, False, True)
    End Sub

    ''' <summary>Draws a text for this frame; the position is in pixels of a 1280 x 720 screen.</summary>
    Public Sub DrawText(text As String, position As Point, scale As Single, color As Color, font As GTAFont, align As GTAFontAlign, style As GTAFontStyleOptions)
        ' These settings apply only to the next text drawn, so all must come before _DRAW_TEXT.
        Native.Function.Call(Hash.SET_TEXT_FONT, CInt(font))
        Native.Function.Call(Hash.SET_TEXT_SCALE, scale, scale)
        Native.Function.Call(Hash.SET_TEXT_COLOUR, CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
        If style.HasFlag(GTAFontStyleOptions.DropShadow) Then Native.Function.Call(Hash.SET_TEXT_DROP_SHADOW)
        If align = GTAFontAlign.Right Then
            Native.Function.Call(Hash.SET_TEXT_RIGHT_JUSTIFY, True)
            Native.Function.Call(Hash.SET_TEXT_WRAP, 0.0F, 1.0F - position.X / 1280.0F)
        End If
        Native.Function.Call(Hash._SET_TEXT_ENTRY, "STRING")
        Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, text)
        ' Pixels become the 0 to 1 screen fractions the native takes: (640, 360) gives (0.5, 0.5).
        Native.Function.Call(Hash._DRAW_TEXT, position.X / 1280.0F, position.Y / 720.0F)
    End Sub

    ''' <summary>The vehicle's class, named by the VC_ fields.</summary>
    Public Function GetVehicleClass(vehicle As Vehicle) As String
        ' Motorcycles, Industrial, Utility and Cycles have no VC_ field and fall through to the
        ' empty string; an unfilled VC_ field gives Nothing.
        Select Case vehicle.ClassType
            Case VehicleClass.Boats : Return VC_BOAT
            Case VehicleClass.SportsClassics : Return VC_CLASSIC
            Case VehicleClass.Compacts : Return VC_COMPACT
            Case VehicleClass.Coupes : Return VC_COUPE
            Case VehicleClass.Muscle : Return VC_MUSCLE
            Case VehicleClass.Sedans : Return VC_SEDAN
            Case VehicleClass.Sports : Return VC_SPORT
            Case VehicleClass.Super : Return VC_SUPER
            Case VehicleClass.SUVs : Return VC_SUV
            Case VehicleClass.OffRoad : Return VC_OFF_ROAD
            Case VehicleClass.Vans : Return VC_VAN
        End Select
        Return ""
    End Function

    Public Function CreateVehicle(modelName As String, position As Vector3, heading As Single) As Vehicle
        Return World.CreateVehicle(New Model(modelName), position, heading)
    End Function

    Public Function CreateVehicleFromHash(hash As Integer, position As Vector3, heading As Single) As Vehicle
        Return World.CreateVehicle(New Model(hash), position, heading)
    End Function

    ''' <summary>The story character the player is, by the character's model.</summary>
    Public ReadOnly Property PlayerName As String
        Get
            ' Each Case builds a Model only for the name's hash; any model but the three story
            ' characters gives the empty string.
            Select Case GamePlayerChar.Model.Hash
                Case New Model("player_zero").Hash : Return "Michael"
                Case New Model("player_one").Hash : Return "Franklin"
                Case New Model("player_two").Hash : Return "Trevor"
            End Select
            Return ""
        End Get
    End Property

    Public Sub ToggleIPL(load As String, unload As String)
        Native.Function.Call(Hash.REQUEST_IPL, load)
        Native.Function.Call(Hash.REMOVE_IPL, unload)
    End Sub

    ''' <summary>Puts the showroom's furnishings into the car showroom interior.</summary>
    Public Sub LoadMissingProps()
        Dim interior As Integer = Native.Function.Call(Of Integer)(Hash.GET_INTERIOR_AT_COORDS, -44.45501F, -1096.976F, 26.42235F)
        Native.Function.Call(Hash._ENABLE_INTERIOR_PROP, interior, "csr_beforeMission")
        Native.Function.Call(Hash._ENABLE_INTERIOR_PROP, interior, "shutter_closed")
        ' Enabled props show only once the interior is refreshed, so this comes last.
        Native.Function.Call(Hash.REFRESH_INTERIOR, interior)
    End Sub
End Module

''' <summary>
''' State and lists the dealership scripts share: the turntable angle, the HUD switch, the player,
''' the fields of each .cfg list, the instructional buttons and the plain banner.
''' </summary>
Public Module AAA
    Public HideHud As Boolean
    Public Radius As Single

    Public Parameters As String() = {"make", "gxt", "model", "price"}
    Public ParaColors As String() = {"name", "code", "type"}
    Public ParaCColors As String() = {"name", "red", "green", "blue"}
    Public ParaPlates As String() = {"name", "index"}

    Public BtnRotLeft As New InstructionalButton(GTA.Control.ParachuteBrakeLeft, GetLangEntry("BTN_ROT_LEFT"))
    Public BtnRotRight As New InstructionalButton(GTA.Control.ParachuteBrakeRight, GetLangEntry("BTN_ROT_RIGHT"))
    Public BtnOpenDoor As New InstructionalButton(GTA.Control.SelectWeaponUnarmed, GetLangEntry("BTN_OPEN_DOOR"))
    Public BtnCloseDoor As New InstructionalButton(GTA.Control.SelectWeaponMelee, GetLangEntry("BTN_CLOSE_DOOR"))
    Public BtnChangeCam As New InstructionalButton(GTA.Control.NextCamera, GetLangEntry("BTN_CHANGE_CAM"))

    Public Rectangle As New UIResRectangle(New Point(0, 0), New Size(431, 107), Color.FromArgb(255, 0, 0, 0))

    Public ReadOnly Property GamePlayer As Player
        Get
            Return Game.Player
        End Get
    End Property

    Public ReadOnly Property GamePlayerChar As Ped
        Get
            Return Game.Player.Character
        End Get
    End Property

    Public ReadOnly Property PlayerCash As Integer
        Get
            Return Game.Player.Money
        End Get
    End Property
End Module

''' <summary>Hides the HUD and radar each frame while a shop has set HideHud.</summary>
Public Class HideHudScript
    Inherits Script

    Public Sub OnTick(o As Object, e As EventArgs) Handles Me.Tick
        If HideHud Then Native.Function.Call(Hash.HIDE_HUD_AND_RADAR_THIS_FRAME)
    End Sub
End Class

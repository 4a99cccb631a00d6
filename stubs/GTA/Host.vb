' Stand-in for the game's script host: loads scripts\CarDealership.dll from its own folder,
' constructs every Script class in it and runs frames. Each line typed is one frame of a player's
' input (see README.md for the commands); every script then ticks once and the frame is reported.
Imports System.IO
Imports System.Reflection
Imports GTA.Math

Namespace GTA
    Public Module Host
        Public ReadOnly Scripts As New List(Of Script)
        Private FrameNumber As Integer

        Public Sub Main()
            Dim folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            ' Only this one assembly is loaded, whereas ScriptHookVDotNet loads every script file
            ' in the game's scripts folder.
            Dim dll = Assembly.LoadFrom(Path.Combine(folder, "scripts", "CarDealership.dll"))
            For Each t In dll.GetTypes().Where(Function(x) x.IsSubclassOf(GetType(Script)) AndAlso Not x.IsAbstract)
                Try
                    Scripts.Add(DirectCast(Activator.CreateInstance(t), Script))
                    Console.WriteLine("loaded script " & t.Name)
                Catch ex As Exception
                    Console.WriteLine("script " & t.Name & " failed to start: " & If(ex.InnerException, ex).Message)
                End Try
            Next
            Dim line = Console.ReadLine()
            While line IsNot Nothing AndAlso Run(line)
                line = Console.ReadLine()
            End While
            For Each s In Scripts
                s.Abort()
            Next
            Console.WriteLine("scripts aborted; blips left on the map: " & World.Blips.Count)
        End Sub

        ''' <summary>Runs one typed line; False ends the session.</summary>
        Public Function Run(line As String) As Boolean
            Dim words = line.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim arg = If(words.Length > 1, line.Trim().Substring(words(0).Length).Trim(), "")
            Dim frames = 1
            Dim player = Game.Player
            Try
                Select Case If(words.Length = 0, "", words(0).ToLowerInvariant())
                    Case ""
                    Case "wait" : frames = CInt(arg)
                    Case "press" : Game.Hold(ParseControl(words(1)), 1)
                    Case "hold"
                        frames = CInt(words(2)) + 1
                        Game.Hold(ParseControl(words(1)), CInt(words(2)))
                    Case "at"
                        Dim p As New Vector3(Val(words(1)), Val(words(2)), Val(words(3)))
                        If player.Character.IsInVehicle Then player.Character.CurrentVehicle.Position = p Else player.Character.Position = p
                    Case "money" : player.Money = CInt(arg)
                    Case "wanted" : player.WantedLevel = CInt(arg)
                    Case "mission" : Game.MissionFlag = (arg.ToLowerInvariant() = "on")
                    Case "character"
                        Dim models As New Dictionary(Of String, String) From {{"michael", "player_zero"}, {"franklin", "player_one"}, {"trevor", "player_two"}}
                        player.Character.Model = New Model(If(models.ContainsKey(arg.ToLowerInvariant()), models(arg.ToLowerInvariant()), arg))
                    Case "language" : Game.Language = CType([Enum].Parse(GetType(Language), arg, True), Language)
                    Case "input" : Game.NextUserInput = arg
                    Case "leave" : player.Character.Position = player.Character.Position
                    Case "state" : PrintState() : Return True
                    Case "quit", "exit" : Return False
                    Case Else
                        Console.WriteLine("unknown command: " & words(0))
                        Return True
                End Select
            Catch ex As Exception
                Console.WriteLine("bad command: " & ex.Message)
                Return True
            End Try
            For i = 1 To frames
                RunFrame(i = frames)
            Next
            Return True
        End Function

        Private Function ParseControl(name As String) As Control
            Return CType([Enum].Parse(GetType(Control), name, True), Control)
        End Function

        ''' <summary>Ticks every script once and, when asked, prints what the frame showed.</summary>
        Public Sub RunFrame(Optional print As Boolean = True)
            FrameNumber += 1
            For Each s In Scripts
                ' An exception from a tick is not caught and ends the host, whereas
                ' ScriptHookVDotNet aborts only the failing script.
                s.DoTick()
            Next
            If print Then
                Console.WriteLine("-- frame " & FrameNumber)
                For Each l In Report.Lines
                    Console.WriteLine("   " & l)
                Next
            End If
            Native.Function.Calls.Clear()
            Game.EndFrame()
        End Sub

        Private Sub PrintState()
            Dim p = Game.Player, c = p.Character
            Console.WriteLine("player: " & c.Model.ToString() & " at " & c.Position.ToString() & " heading " & c.Heading & ", money $" & p.Money &
                              ", wanted " & p.WantedLevel & If(c.IsDead, ", dead", "") & If(c.IsInVehicle, ", in " & c.CurrentVehicle.ToString(), ", on foot"))
            Console.WriteLine("game: mission " & Game.MissionFlag & ", language " & Game.Language.ToString() & ", screen " &
                              If(Game.IsScreenFadedOut, "faded out", "faded in") & ", next keyboard answer """ & Game.NextUserInput & """")
            Console.WriteLine("camera: " & If(World.RenderingCamera Is Nothing, "game camera", "scripted camera at " & World.RenderingCamera.Position.ToString()) & ", scripted cameras " & World.Cameras.Count)
            For Each b In World.Blips
                Console.WriteLine("blip " & b.Name & ": " & b.Sprite.ToString() & " " & b.Color.ToString() & " scale " & b.Scale & " alpha " & b.Alpha & " at " & b.Position.ToString())
            Next
            For Each v In World.Vehicles
                Console.WriteLine(v.ToString() & " at " & v.Position.ToString() & " rot " & v.Rotation.Z & ", colours " & CInt(v.PrimaryColor) & "/" & CInt(v.SecondaryColor) & "/" & CInt(v.PearlescentColor) &
                                  ", custom " & v.CustomPrimaryColor.Name & "/" & v.CustomSecondaryColor.Name & ", " & v.LockStatus.ToString() & If(v.IsDriveable, ", driveable", ", not driveable") &
                                  ", plate """ & v.NumberPlate & """ style " & v.PlateStyle & ", roof " & v.RoofState.ToString() & ", doors open " & v.OpenDoors.Count &
                                  ", mods " & String.Join(" ", v.Mods.Select(Function(m) m.Key.ToString() & "=" & m.Value)) & " " & String.Join(" ", v.ToggleMods) &
                                  If(v.CanTiresBurst, "", ", tyres cannot burst") & ", engine health " & v.EngineHealth)
            Next
        End Sub
    End Module
End Namespace

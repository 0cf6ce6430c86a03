' A plain stand-in for the game's .NET script hook (namespace GTA): the script base class, its events,
' native calls and the host that ticks the scripts. It is not the game; see README.

Namespace GTA

    Public Delegate Sub ScriptCommandDelegate(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    Public Class ObjectCollection
        Inherits List(Of System.Object)

        Public Sub New(ByVal items As IEnumerable(Of System.Object))
            MyBase.New(items)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String

        Public Sub New(ByVal command As String)
            Me.Command = command
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New Graphics
    End Class

    ''' <summary>What a frame draws goes into Host.Frame; the host prints it when asked.</summary>
    Public Class Graphics
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Drawing.Color)
            Host.Frame.Add(String.Format("text ""{0}"" at {1:0},{2:0} {3}", text, x, y, color.Name))
        End Sub
    End Class

    Public Class Script
        Public Event Tick(ByVal sender As System.Object, ByVal e As EventArgs)
        Public Event KeyDown(ByVal sender As System.Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As System.Object, ByVal e As KeyEventArgs)
        Public Event ConsoleCommand(ByVal sender As System.Object, ByVal e As ConsoleEventArgs)
        Public Event PerFrameDrawing(ByVal sender As System.Object, ByVal e As GraphicsEventArgs)
        Public Interval As Integer = 100
        Public GUID As Guid
        Friend NextTick As Date
        ReadOnly commands As New Dictionary(Of String, ScriptCommandDelegate)

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>
        ''' The real script hook asks the game whether the entity still exists; this stub only
        ''' checks for Nothing and the entity's own Deleted flag.
        ''' </summary>
        Public Shared Function Exists(ByVal thing As Entity) As Boolean
            Return thing IsNot Nothing AndAlso Not thing.Deleted
        End Function

        Public Sub Wait(ByVal ms As Integer)
            Game.WaitInCurrentScript(ms)
        End Sub

        Public Sub BindScriptCommand(ByVal command As String, ByVal method As ScriptCommandDelegate)
            commands(command) = method
        End Sub

        ''' <summary>
        ''' Unlike the real hook, this stub prints a line for every script command it sends, whether
        ''' or not a script with that GUID has bound the command.
        ''' </summary>
        Public Sub SendScriptCommand(ByVal scriptGUID As String, ByVal command As String, ByVal ParamArray parameters() As System.Object)
            Host.Print("script command " & command & " to " & scriptGUID)
            Dim target As Script = Host.Scripts.Find(Function(s) s.GUID.ToString = scriptGUID.ToLower)
            If target IsNot Nothing AndAlso target.commands.ContainsKey(command) Then
                target.commands(command)(Me, New ObjectCollection(parameters))
            End If
        End Sub

        Friend Sub Raise(ByVal e As EventArgs, Optional ByVal keyDown As Boolean = True)
            If TypeOf e Is KeyEventArgs AndAlso keyDown Then
                RaiseEvent KeyDown(Me, e)
            ElseIf TypeOf e Is KeyEventArgs Then
                RaiseEvent KeyUp(Me, e)
            ElseIf TypeOf e Is ConsoleEventArgs Then
                RaiseEvent ConsoleCommand(Me, e)
            ElseIf TypeOf e Is GraphicsEventArgs Then
                RaiseEvent PerFrameDrawing(Me, e)
            Else
                RaiseEvent Tick(Me, e)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The host: ticks each script every Interval ms, raises PerFrameDrawing after each pass, and
    ''' hands on keys and console commands. Game state that a host setting gives lives here too.
    ''' </summary>
    Public Class Host
        Public Shared ReadOnly Scripts As New List(Of Script)
        Public Shared ReadOnly KeysHeld As New List(Of Keys)
        Public Shared ReadOnly GameKeysHeld As New List(Of GameKey)
        Public Shared ReadOnly Frame As New List(Of String)
        Public Shared ReadOnly Sounds As New Dictionary(Of Integer, String)
        Public Shared ReadOnly Effects As New Dictionary(Of Integer, String)
        Public Shared ReadOnly LoadedAnimSets As New List(Of String)
        Friend Shared ReadOnly Random As New Random
        Public Shared NetworkSession, PartyMode, LanMode, PrintFrame As Boolean
        Shared lastMove As Date
        Shared started As Date = Now

        ''' <summary>Prints a line, behind the seconds since the world was made.</summary>
        Public Shared Sub Print(ByVal text As String)
            Console.WriteLine(String.Format("{0,6:0.00} {1}", Now.Subtract(started).TotalSeconds, text))
        End Sub

        ''' <summary>A new world in the current folder (the game folder), with a player and no scripts.</summary>
        Public Shared Sub Reset()
            For Each o As [Object] In World.Objects.ToArray
                o.Delete()
            Next
            World.Peds.Clear()
            Scripts.Clear()
            KeysHeld.Clear()
            GameKeysHeld.Clear()
            Sounds.Clear()
            Effects.Clear()
            LoadedAnimSets.Clear()
            NetworkSession = False
            started = Now
            Game.LocalPlayer = New Player
            Game.CurrentCamera = New Camera
            IO.Directory.CreateDirectory("scripts")
        End Sub

        Public Shared Sub Start(ByVal script As Script)
            Scripts.Add(script)
            Print("script " & script.GetType.Name & " started")
        End Sub

        ''' <summary>Runs the game for ms milliseconds (at least one pass).</summary>
        Public Shared Sub Run(ByVal ms As Integer)
            Dim tEnd As Date = Now.AddMilliseconds(ms)
            Do
                Dim seconds As Single = Math.Min(0.1, Now.Subtract(lastMove).TotalSeconds)
                lastMove = Now
                For Each o As [Object] In World.Objects.ToArray
                    o.Move(seconds)
                Next
                For Each p As Ped In World.Peds
                    p.UpdateShot()
                Next
                For Each s As Script In Scripts.ToArray
                    If Now >= s.NextTick Then
                        s.NextTick = Now.AddMilliseconds(s.Interval)
                        s.Raise(EventArgs.Empty)
                    End If
                Next
                Frame.Clear()
                RaiseAll(New GraphicsEventArgs)
                If PrintFrame Then
                    Print("frame:" & If(Frame.Count = 0, " nothing drawn", ""))
                    Frame.ForEach(AddressOf Print)
                    PrintFrame = False
                End If
                Threading.Thread.Sleep(10)
            Loop While Now < tEnd
        End Sub

        Shared Sub RaiseAll(ByVal e As EventArgs, Optional ByVal keyDown As Boolean = True)
            For Each s As Script In Scripts.ToArray
                s.Raise(e, keyDown)
            Next
        End Sub

        Public Shared Sub KeyDown(ByVal key As Keys)
            If Not KeysHeld.Contains(key) Then KeysHeld.Add(key)
            RaiseAll(New KeyEventArgs(key))
        End Sub

        Public Shared Sub KeyUp(ByVal key As Keys)
            KeysHeld.Remove(key)
            RaiseAll(New KeyEventArgs(key), False)
        End Sub

        Public Shared Sub ConsoleCommand(ByVal text As String)
            Print("console> " & text)
            RaiseAll(New ConsoleEventArgs(text))
        End Sub

        ''' <summary>Gives a ped a weapon, with its object in the hand, from the game's weapon data.</summary>
        Public Shared Sub GiveWeapon(ByVal ped As Ped, ByVal name As String)
            If ped.WeaponObject IsNot Nothing Then ped.WeaponObject.Delete()
            ped.Weapons.Current = New PedWeapon(Weapon.Unarmed, WeaponSlot.Unarmed, 0)
            For Each line As String In IO.File.ReadAllLines("common/data/weaponinfo.txt")
                Dim f() As String = line.Split(" "c)
                If f(0).ToLower = name.ToLower Then
                    ped.Weapons.Current = New PedWeapon([Enum].Parse(GetType(Weapon), f(0)), [Enum].Parse(GetType(WeaponSlot), f(1)), 100)
                    ped.WeaponObject = World.CreateObject(f(2), ped.Position)
                    ped.WeaponObject.AttachToPed(ped, Bone.RightHand, Vector3.Zero, Vector3.Zero)
                End If
            Next
            Print(ped.Name & " weapon = " & ped.Weapons.Current.Type.ToString)
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    ''' <summary>
    ''' Native calls. Names are compared without regard to case; those whose answer a job needs are
    ''' answered from the stand-in's state, every other call is only printed and returns the default.
    ''' </summary>
    Public Class [Function]
        Shared lastID As Integer

        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As System.Object)
            [Call](Of System.Object)(name, args)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As System.Object) As T
            Dim result As System.Object = Answer(name.ToUpper, args)
            Host.Print("native " & name & "(" & String.Join(", ", args) & ")" & If(result Is Nothing, "", " = " & result.ToString))
            If result Is Nothing Then Return Nothing
            Return Convert.ChangeType(result, GetType(T))
        End Function

        Shared Function Answer(ByVal name As String, ByVal a() As System.Object) As System.Object
            Select Case name
                Case "IS_NETWORK_SESSION"
                    Return Host.NetworkSession
                Case "IS_PARTY_MODE"
                    Return Host.PartyMode
                Case "IS_IN_LAN_MODE"
                    Return Host.LanMode
                Case "ATTACH_OBJECT_TO_OBJECT"
                    a(0).AttachToObject(a(1), New Vector3(a(3), a(4), a(5)))
                Case "HAS_CHAR_SPOTTED_CHAR_IN_FRONT"
                    Return a(0).SpotsPlayer
                Case "GET_SOUND_ID"
                    lastID += 1
                    Return lastID
                Case "PLAY_SOUND_FROM_OBJECT", "PLAY_SOUND_FROM_POSITION"
                    If a(0) > -1 Then Host.Sounds(a(0)) = a(1)
                Case "STOP_SOUND"
                    Host.Sounds.Remove(a(0))
                Case "START_PTFX_ON_OBJ"
                    lastID += 1
                    Host.Effects(lastID) = a(0)
                    Return lastID
                Case "STOP_PTFX"
                    Host.Effects.Remove(a(0))
                Case "REQUEST_ANIMS"
                    If Not Host.LoadedAnimSets.Contains(a(0)) Then Host.LoadedAnimSets.Add(a(0))
                Case "HAVE_ANIMS_LOADED"
                    Return Host.LoadedAnimSets.Contains(a(0))
                Case "TASK_PLAY_ANIM_WITH_FLAGS"
                    If Host.LoadedAnimSets.Contains(a(2)) Then a(0).Animation.Play(a(2), a(1))
                Case "IS_CHAR_PLAYING_ANIM"
                    Return a(0).Animation.isPlaying(CStr(a(1)), CStr(a(2)))
                Case "GET_CHAR_ANIM_CURRENT_TIME"
                    Return If(a(0).Animation.isPlaying(CStr(a(1)), CStr(a(2))), a(0).Animation.CurrentTime, 0)
                Case "SET_CHAR_ANIM_SPEED"
                    If a(0).Animation.isPlaying(CStr(a(1)), CStr(a(2))) Then a(0).Animation.SetSpeed(a(3))
                Case "SET_CHAR_ANIM_CURRENT_TIME"
                    If a(0).Animation.isPlaying(CStr(a(1)), CStr(a(2))) Then a(0).Animation.SetTime(a(3))
            End Select
            Return Nothing
        End Function
    End Class

End Namespace

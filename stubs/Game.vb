' A plain stand-in for the game and its .NET script hook (namespace GTA): the game is not to be had
' here. It keeps plain state, answers from it and prints one line for every change and every native
' call. No physics or rendering: free objects move by their velocity, and the ground is z = 0.
Namespace GTA

    Public Enum Bone
        RightHand = 1232
    End Enum

    Public Enum GameKey
        Accept = 18
    End Enum

    Public Enum PedType
        Civilian = 0
        Cop = 2
    End Enum

    Public Enum Weapon
        Unarmed
        Knife
        Pistol
        Shotgun
        Grenade
    End Enum

    Public Enum WeaponSlot
        Unarmed
        Melee
        Handgun
        Shotgun
        Thrown
    End Enum

    Public Class Helper
        Public Shared Function DegreeToRadian(ByVal degrees As Single) As Single
            Return degrees * Math.PI / 180
        End Function
    End Class

    Public Structure Vector3
        Public X, Y, Z As Single
        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly RelativeTop As New Vector3(0, 0, 1)

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator

        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Function Length() As Single
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length
        End Function

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Return v * (1 / v.Length)
        End Function

        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Function Around(ByVal distance As Single) As Vector3
            Dim a As Double = Host.Random.NextDouble * 2 * Math.PI
            Return Me + New Vector3(Math.Cos(a) * distance, Math.Sin(a) * distance, 0)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("({0:0.00}, {1:0.00}, {2:0.00})", X, Y, Z)
        End Function
    End Structure

    Public Class AnimationSet
        Public ReadOnly Property Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>Something of the world: an object, a ped or a vehicle.</summary>
    Public MustInherit Class Entity
        Shared count As Integer
        Public ReadOnly Name As String
        Public Deleted As Boolean

        Protected Sub New(ByVal kind As String)
            count += 1
            Name = kind & "#" & count
        End Sub

        ''' <summary>Sets a field, printing the new value when it differs.</summary>
        Protected Sub Change(Of T)(ByVal what As String, ByRef field As T, ByVal value As T)
            If Not Equals(field, value) Then Host.Print(Name & " " & what & " = " & value.ToString)
            field = value
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class Vehicle
        Inherits Entity

        Public Sub New()
            MyBase.New("vehicle")
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity
        Public ReadOnly Model As String
        Dim mPosition, mRotation, mVelocity, offset As Vector3
        Dim mFreeze As Boolean
        Dim mVisible As Boolean = True
        Dim attachedPed As Ped
        Dim attachedObject As [Object]

        Public Sub New(ByVal model As String, ByVal position As Vector3)
            MyBase.New(model)
            Me.Model = model
            mPosition = position
            Host.Print(Name & " created at " & position.ToString)
        End Sub

        Public Property Position As Vector3
            Get
                If attachedPed IsNot Nothing Then Return attachedPed.GetBonePosition(Bone.RightHand) + offset
                If attachedObject IsNot Nothing Then Return attachedObject.Position + offset
                Return mPosition
            End Get
            Set(ByVal value As Vector3)
                Change("Position", mPosition, value)
            End Set
        End Property

        Public Property Rotation As Vector3
            Get
                Return mRotation
            End Get
            Set(ByVal value As Vector3)
                Change("Rotation", mRotation, value)
            End Set
        End Property

        Public Property Velocity As Vector3
            Get
                Return mVelocity
            End Get
            Set(ByVal value As Vector3)
                Change("Velocity", mVelocity, value)
            End Set
        End Property

        Public Property FreezePosition As Boolean
            Get
                Return mFreeze
            End Get
            Set(ByVal value As Boolean)
                Change("FreezePosition", mFreeze, value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return mVisible
            End Get
            Set(ByVal value As Boolean)
                Change("Visible", mVisible, value)
            End Set
        End Property

        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return attachedPed IsNot Nothing OrElse attachedObject IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Every bone sits at the ped's hand height, and the rotation is not kept: the stand-in keeps
        ''' no skeleton.
        ''' </summary>
        Public Sub AttachToPed(ByVal ped As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rotation As Vector3)
            Detach()
            attachedPed = ped
            Me.offset = offset
            Host.Print(Name & " attached to " & ped.Name & " bone " & CInt(bone) & " at " & offset.ToString)
        End Sub

        Public Sub AttachToObject(ByVal target As [Object], ByVal offset As Vector3)
            Detach()
            attachedObject = target
            Me.offset = offset
            Host.Print(Name & " attached to " & target.Name & " at " & offset.ToString)
        End Sub

        Public Sub Detach()
            If Not isAttachedSomewhere Then Exit Sub
            mPosition = Position
            attachedPed = Nothing
            attachedObject = Nothing
            Host.Print(Name & " detached at " & mPosition.ToString)
        End Sub

        ''' <summary>A point given in the object's own axes, turned by its rotation (degrees, X then Y then Z).</summary>
        Public Function GetOffsetPosition(ByVal v As Vector3) As Vector3
            Dim r As Vector3 = mRotation * (Math.PI / 180)
            v = New Vector3(v.X, v.Y * Math.Cos(r.X) - v.Z * Math.Sin(r.X), v.Y * Math.Sin(r.X) + v.Z * Math.Cos(r.X))
            v = New Vector3(v.X * Math.Cos(r.Y) + v.Z * Math.Sin(r.Y), v.Y, v.Z * Math.Cos(r.Y) - v.X * Math.Sin(r.Y))
            v = New Vector3(v.X * Math.Cos(r.Z) - v.Y * Math.Sin(r.Z), v.X * Math.Sin(r.Z) + v.Y * Math.Cos(r.Z), v.Z)
            Return Position + v
        End Function

        ''' <summary>
        ''' In this stub it only prints a line. In the real hook it hands the object back to the
        ''' game, which may then remove it.
        ''' </summary>
        Public Sub NoLongerNeeded()
            Host.Print(Name & " no longer needed")
        End Sub

        Public Sub Delete()
            Detach()
            Deleted = True
            World.Objects.Remove(Me)
            Host.Print(Name & " deleted")
        End Sub

        Public Overrides Function ToString() As String
            Return Name & " at " & Position.ToString
        End Function

        Friend Sub Move(ByVal seconds As Single)
            If isAttachedSomewhere OrElse mFreeze OrElse mVelocity = Vector3.Zero Then Exit Sub
            mPosition += mVelocity * seconds
            If mPosition.Z < 0 Then mPosition.Z = 0
        End Sub
    End Class

    Public Class PedWeapon
        Public ReadOnly Type As Weapon
        Public ReadOnly Slot As WeaponSlot
        Public ReadOnly Ammo As Integer

        Public Sub New(ByVal type As Weapon, ByVal slot As WeaponSlot, ByVal ammo As Integer)
            Me.Type = type
            Me.Slot = slot
            Me.Ammo = ammo
        End Sub

        Public Shared Operator =(ByVal a As PedWeapon, ByVal b As Weapon) As Boolean
            Return a.Type = b
        End Operator

        Public Shared Operator <>(ByVal a As PedWeapon, ByVal b As Weapon) As Boolean
            Return a.Type <> b
        End Operator
    End Class

    Public Class PedWeapons
        Public Current As New PedWeapon(Weapon.Unarmed, WeaponSlot.Unarmed, 0)

        ''' <summary>
        ''' Only the current weapon is held here, so a slot other than the current one always gives
        ''' Unarmed with 0 ammo, even if the ped carries a weapon there; the real hook reports the
        ''' weapon the ped has in that slot.
        ''' </summary>
        Function InSlot(ByVal slot As WeaponSlot) As PedWeapon
            If Current.Slot = slot Then Return Current
            Return New PedWeapon(Weapon.Unarmed, slot, 0)
        End Function

        Public ReadOnly Property AnyMelee As PedWeapon
            Get
                Return InSlot(WeaponSlot.Melee)
            End Get
        End Property

        Public ReadOnly Property AnyShotgun As PedWeapon
            Get
                Return InSlot(WeaponSlot.Shotgun)
            End Get
        End Property

        Public ReadOnly Property AnyHandgun As PedWeapon
            Get
                Return InSlot(WeaponSlot.Handgun)
            End Get
        End Property
    End Class

    ''' <summary>The anim a ped plays. It runs for one nominal length (AnimLength ms) at its speed.</summary>
    Public Class PedAnimation
        Public Const AnimLength As Double = 1000
        Public SetName, Name As String
        Dim time, speed As Double
        Dim last As Date

        Public Function CurrentTime() As Double
            time += Now.Subtract(last).TotalMilliseconds / AnimLength * speed
            last = Now
            If time >= 1 Then Name = Nothing
            Return time
        End Function

        Public Function isPlaying(ByVal aSet As AnimationSet, ByVal animName As String) As Boolean
            Return isPlaying(aSet.Name, animName)
        End Function

        Public Function isPlaying(ByVal aSetName As String, ByVal animName As String) As Boolean
            If Name Is Nothing Then Return False
            CurrentTime()
            Return aSetName = SetName AndAlso animName = Name
        End Function

        Public Sub Play(ByVal aSetName As String, ByVal animName As String)
            SetName = aSetName
            Name = animName
            time = 0
            speed = 1
            last = Now
        End Sub

        Public Sub SetSpeed(ByVal value As Double)
            CurrentTime()
            speed = value
        End Sub

        Public Sub SetTime(ByVal value As Double)
            CurrentTime()
            time = value
        End Sub
    End Class

    Public Class PedTasks
        ReadOnly ped As Ped
        Public Current As String = ""

        Public Sub New(ByVal ped As Ped)
            Me.ped = ped
        End Sub

        ''' <summary>
        ''' Each task is only recorded as text and printed, and the ped does not act on it here,
        ''' unlike the real hook, where the game's AI carries the task out.
        ''' </summary>
        Sub Give(ByVal task As String)
            Current = task
            Host.Print(ped.Name & " task " & task)
        End Sub

        Public Sub FightAgainst(ByVal target As Ped, ByVal ms As Integer)
            Give("fight " & target.Name & " for " & ms & " ms")
        End Sub

        Public Sub FleeFromChar(ByVal target As Ped)
            Give("flee from " & target.Name)
        End Sub

        Public Sub CruiseWithVehicle(ByVal vehicle As Vehicle, ByVal speed As Single, ByVal obeyTraffic As Boolean)
            Give("drive " & vehicle.Name & " off at " & speed)
        End Sub

        Public Sub ClearAll()
            ped.Animation.Name = Nothing
            Give("none (cleared)")
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public Position, Velocity As Vector3
        Public Health As Integer = 100
        Public PedType As PedType
        Public CurrentVehicle As Vehicle
        Public ReadOnly Weapons As New PedWeapons
        Public ReadOnly Animation As New PedAnimation
        Public ReadOnly Task As PedTasks
        ''' <summary>Host settings: whether this ped fires (a shot every 500 ms) and spots the player.</summary>
        Public Shooting, SpotsPlayer As Boolean
        Friend WeaponObject As [Object]
        Dim shot As Boolean
        Dim lastShot As Date
        Dim mHeading As Single

        Public Sub New(ByVal position As Vector3)
            MyBase.New("ped")
            Me.Position = position
            Task = New PedTasks(Me)
            World.Peds.Add(Me)
        End Sub

        Public Property Heading As Single
            Get
                Return mHeading
            End Get
            Set(ByVal value As Single)
                Change("Heading", mHeading, value)
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Dim h As Double = mHeading * Math.PI / 180
                Return New Vector3(-Math.Sin(h), Math.Cos(h), 0)
            End Get
        End Property

        Public ReadOnly Property isShooting As Boolean
            Get
                Return shot
            End Get
        End Property

        ''' <summary>
        ''' Every bone gives the same point, 1.2 above the ped's position, in this stub. The real
        ''' hook returns that bone's own place on the ped's skeleton.
        ''' </summary>
        Public Function GetBonePosition(ByVal bone As Bone) As Vector3
            Return Position + Vector3.WorldUp * 1.2
        End Function

        Friend Sub UpdateShot()
            shot = Shooting AndAlso Now.Subtract(lastShot).TotalMilliseconds >= 500
            If Not shot Then Exit Sub
            lastShot = Now
            Host.Print(Name & " fires " & Weapons.Current.Type.ToString)
        End Sub

        Public Shared Operator =(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class Player
        Public ReadOnly Character As New Ped(Vector3.Zero)
        Dim mWanted As Integer

        Public Property WantedLevel As Integer
            Get
                Return mWanted
            End Get
            Set(ByVal value As Integer)
                Host.Print("player wanted level = " & value)
                mWanted = value
            End Set
        End Property
    End Class

    Public Class Camera
        Public Heading As Single
        ''' <summary>X is the pitch in degrees.</summary>
        Public Rotation As Vector3

        Public ReadOnly Property Position As Vector3
            Get
                ' The camera here is fixed 1.5 above the player, and only Heading and Rotation can
                ' be set. In the real hook the game camera has its own position.
                Return Game.LocalPlayer.Character.Position + Vector3.WorldUp * 1.5
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Dim h As Double = Heading * Math.PI / 180
                Dim p As Double = Rotation.X * Math.PI / 180
                Return New Vector3(-Math.Sin(h) * Math.Cos(p), Math.Cos(h) * Math.Cos(p), Math.Sin(p))
            End Get
        End Property
    End Class

    Public Class Light
        Public Intensity, Range As Single
        Public Color As Drawing.Color
        Dim mEnabled As Boolean
        Dim mPosition As Vector3

        Public Property Enabled As Boolean
            Get
                Return mEnabled
            End Get
            Set(ByVal value As Boolean)
                mEnabled = value
                Host.Print("light " & If(value, "on", "off") & " at " & mPosition.ToString & ", " & Color.Name & ", intensity " & Intensity & ", range " & Range)
            End Set
        End Property

        Public Property Position As Vector3
            Get
                Return mPosition
            End Get
            Set(ByVal value As Vector3)
                If value <> mPosition Then Host.Print("light at " & value.ToString)
                mPosition = value
            End Set
        End Property
    End Class

    Public Class World
        Public Shared ReadOnly Objects As New List(Of [Object])
        Public Shared ReadOnly Peds As New List(Of Ped)

        Public Shared Function CreateObject(ByVal model As String, ByVal position As Vector3) As [Object]
            Dim o As New [Object](model, position)
            Objects.Add(o)
            Return o
        End Function

        Public Shared Function GetAllObjects(ByVal model As String) As [Object]()
            Return Objects.FindAll(Function(o) o.Model = model).ToArray
        End Function

        Public Shared Function GetPeds(ByVal position As Vector3, ByVal radius As Single) As Ped()
            Return Peds.FindAll(Function(p) p.Position.DistanceTo(position) <= radius).ToArray
        End Function
    End Class

    Public Class GameConsole
        Public Sub Print(ByVal text As String)
            Host.Print("console: " & text)
        End Sub
    End Class

    Public Class Game
        Public Shared ReadOnly Console As New GameConsole
        ''' <summary>
        ''' A fixed resolution in this stub. The real hook reports the resolution the game is
        ''' running at.
        ''' </summary>
        Public Shared ReadOnly Resolution As New Drawing.Size(1920, 1080)
        Public Shared LocalPlayer As Player
        Public Shared CurrentCamera As Camera

        Public Shared Function isKeyPressed(ByVal key As Windows.Forms.Keys) As Boolean
            Return Host.KeysHeld.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return Host.GameKeysHeld.Contains(key)
        End Function

        Public Shared Sub WaitInCurrentScript(ByVal ms As Integer)
            ' This only sleeps the calling thread. The real hook's wait yields to the game, which
            ' keeps running frames meanwhile.
            Threading.Thread.Sleep(ms)
        End Sub
    End Class

End Namespace

Option Explicit On

''' <summary>
''' The script's helper for game calls, its INI settings and its on-screen messages.
''' </summary>
Public Class SomeNativeCalls
    ' The screen size that the menu is laid out for.
    Const layoutWidth As Double = 1280
    Const layoutHeight As Double = 720
    Shared scriptName As String = ""
    Shared weaponModels As New Dictionary(Of Weapon, String)
    Public mainSettings As New TSettings(IO.Path.Combine("scripts", scriptName & ".ini"))

    ''' <summary>
    ''' Keeps this script's name: its assembly's name less the host's ".net" suffix. Call it before
    ''' New, which names the settings file after it.
    ''' </summary>
    Shared Sub getMyHash()
        scriptName = Reflection.Assembly.GetExecutingAssembly.GetName.Name
        If scriptName.ToLower.EndsWith(".net") Then
            scriptName = scriptName.Substring(0, scriptName.Length - 4)
        End If
    End Sub

    Function getScriptName() As String
        Return scriptName
    End Function

    ''' <summary>
    ''' Adds a model definition to the game's clothes IDE file, unless a line for that model name is
    ''' there already.
    ''' </summary>
    Shared Sub insertLineIntoClothesIDE(ByVal sLine As String)
        Dim sFile As String = IO.Path.Combine("common", "data", "clothes.ide")
        Dim sModel As String = sLine.Split(","c)(0).Trim
        If IO.File.Exists(sFile) AndAlso Array.Exists(IO.File.ReadAllLines(sFile), Function(l) l.Split(","c)(0).Trim = sModel) Then
            Exit Sub
        End If
        IO.File.AppendAllText(sFile, sLine & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Deletes the objects of that model left in the world. Only False is ever passed for bReserved.
    ''' </summary>
    Shared Sub clearObject(ByVal sModel As String, ByVal bReserved As Boolean)
        For Each obj As GTA.Object In World.GetAllObjects(sModel)
            obj.Delete()
        Next
    End Sub

    Shared Sub debugMsg(ByVal smsg As String, ByVal time As Integer, ByVal bScreen As Boolean, ByVal bConsole As Boolean, ByVal sReserved As String)
        If bScreen Then
            GTA.Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
        End If
        If bConsole Then
            Game.Console.Print(smsg)
        End If
    End Sub

    Shared Sub waitEx(ByVal ms As Integer)
        Game.WaitInCurrentScript(ms)
    End Sub

    ''' <summary>A point that far below the player, out of sight.</summary>
    Shared Function getCreationPos(ByVal distance As Double) As Vector3
        Return Game.LocalPlayer.Character.Position + Vector3.WorldDown * distance
    End Function

    Shared Function getSoundID() As Int32
        Return GTA.Native.Function.Call(Of Int32)("GET_SOUND_ID")
    End Function

    Shared Sub playSoundFromObject(ByVal sSound As String, ByVal obj As GTA.Object, ByVal soundID As Int32)
        GTA.Native.Function.Call("PLAY_SOUND_FROM_OBJECT", soundID, sSound, obj)
    End Sub

    Shared Sub playSoundFromPos(ByVal sSound As String, ByVal pos As Vector3, ByVal soundID As Int32)
        GTA.Native.Function.Call("PLAY_SOUND_FROM_POSITION", soundID, sSound, pos.X, pos.Y, pos.Z)
    End Sub

    Shared Sub stopSound(ByVal soundID As Int32)
        GTA.Native.Function.Call("STOP_SOUND", soundID)
    End Sub

    Shared Function startPTFXOnObject(ByVal sFX As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, ByVal size As Double) As Int32
        Return GTA.Native.Function.Call(Of Int32)("START_PTFX_ON_OBJ", sFX, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Shared Sub object_setRecordCollisions(ByVal obj As GTA.Object, ByVal bRecord As Boolean)
        GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", obj, bRecord)
    End Sub

    Function getWidthCoef() As Double
        Return Game.Resolution.Width / layoutWidth
    End Function

    Function getHeightCoef() As Double
        Return Game.Resolution.Height / layoutHeight
    End Function

    ''' <summary>Requests the anim set and waits until it has loaded, at most timeout ms.</summary>
    Sub loadAnimSet(ByVal sSet As String, ByVal timeout As Integer)
        GTA.Native.Function.Call("REQUEST_ANIMS", sSet)
        Dim tStart As Date = Now
        While Not GTA.Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", sSet) AndAlso Now.Subtract(tStart).TotalMilliseconds < timeout
            waitEx(10)
        End While
    End Sub

    ''' <summary>Reads which model each weapon uses from the game's weapon data.</summary>
    Sub LoadWeaponCfg()
        weaponModels.Clear()
        For Each sLine As String In IO.File.ReadAllLines(IO.Path.Combine("common", "data", "weaponinfo.txt"))
            Dim fields() As String = sLine.Split(" "c)
            weaponModels([Enum].Parse(GetType(Weapon), fields(0))) = fields(2)
        Next
    End Sub

    ''' <summary>
    ''' The object of the ped's current weapon that is attached to him, or Nothing. sModel Nothing
    ''' takes the model from the weapon table.
    ''' </summary>
    Function getPedWeaponObject(ByVal ped As Ped, ByVal sModel As String) As GTA.Object
        For Each w As Weapon In weaponModels.Keys
            If sModel Is Nothing AndAlso ped.Weapons.Current = w Then
                sModel = weaponModels(w)
            End If
        Next
        For Each obj As GTA.Object In World.GetAllObjects(sModel)
            If obj.isAttachedSomewhere AndAlso obj.Position.DistanceTo(ped.Position) < 2 Then
                Return obj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Plays an anim on the ped (Nothing: the player), loading its set first when needed, and waits
    ''' up to timeout ms until it plays. Returns whether it plays.
    ''' </summary>
    Function securePlayAnim(ByVal ped As Ped, ByVal aSet As AnimationSet, ByVal sAnim As String, ByVal speed As Double, ByVal flags As Integer, ByVal timeout As Integer) As Boolean
        If ped Is Nothing Then
            ped = Game.LocalPlayer.Character
        End If
        If Not GTA.Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", aSet.Name) Then
            loadAnimSet(aSet.Name, timeout)
        End If
        GTA.Native.Function.Call("TASK_PLAY_ANIM_WITH_FLAGS", ped, sAnim, aSet.Name, speed, 0, flags)
        Dim tStart As Date = Now
        While Not ped.Animation.isPlaying(aSet, sAnim) AndAlso Now.Subtract(tStart).TotalMilliseconds < timeout
            waitEx(10)
        End While
        Return ped.Animation.isPlaying(aSet, sAnim)
    End Function

    ''' <summary>True while the anim plays and its current time (0..1) is below upTo.</summary>
    Function isPlayingAnim(ByVal ped As Ped, ByVal sSet As String, ByVal sAnim As String, ByVal upTo As Double) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", ped, sSet, sAnim) AndAlso GTA.Native.Function.Call(Of Single)("GET_CHAR_ANIM_CURRENT_TIME", ped, sSet, sAnim) < upTo
    End Function

    Sub setAnimSpeed(ByVal ped As Ped, ByVal sSet As String, ByVal sAnim As String, ByVal speed As Double)
        GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", If(ped, Game.LocalPlayer.Character), sSet, sAnim, speed)
    End Sub

    Sub setAnimPercent(ByVal ped As Ped, ByVal sSet As String, ByVal sAnim As String, ByVal fraction As Double)
        GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", If(ped, Game.LocalPlayer.Character), sSet, sAnim, fraction)
    End Sub

    ''' <summary>Sets the player's wanted level, or raises it by level when bAdd.</summary>
    Sub changeWantedLevel(ByVal level As Integer, ByVal bAdd As Boolean)
        If bAdd Then
            level += Game.LocalPlayer.WantedLevel
        End If
        Game.LocalPlayer.WantedLevel = level
    End Sub

    ''' <summary>
    ''' Where a world point lies on screen (0..1 each way) as the game camera sees it this frame,
    ''' with a 90 degree horizontal field of view.
    ''' </summary>
    Function CoordToScreen(ByVal pos As Vector3) As PointF
        Dim cam As Camera = Game.CurrentCamera
        Dim ahead As Vector3 = cam.Direction
        Dim h As Double = Helper.DegreeToRadian(cam.Heading)
        Dim right As New Vector3(Math.Cos(h), Math.Sin(h), 0)
        Dim up As New Vector3(right.Y * ahead.Z - right.Z * ahead.Y, right.Z * ahead.X - right.X * ahead.Z, right.X * ahead.Y - right.Y * ahead.X)
        Dim rel As Vector3 = pos - cam.Position
        Dim depth As Double = dot(rel, ahead)
        Return New PointF(0.5 + 0.5 * dot(rel, right) / depth, 0.5 - 0.5 * dot(rel, up) / depth * getWidthCoef() / getHeightCoef() * layoutWidth / layoutHeight)
    End Function

    Private Shared Function dot(ByVal a As Vector3, ByVal b As Vector3) As Double
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Function

    Sub drawGameCrosshair(ByVal pt As PointF, ByVal size As Double, ByVal c As Color)
        GTA.Native.Function.Call("DRAW_RECT", pt.X, pt.Y, 0.02 * size, 0.003 * size, c.R, c.G, c.B, c.A)
        GTA.Native.Function.Call("DRAW_RECT", pt.X, pt.Y, 0.002 * size, 0.03 * size, c.R, c.G, c.B, c.A)
    End Sub

    ''' <summary>A message kept on screen for a time, drawn each frame by Tick.</summary>
    Public Class TDisplayMsg
        Dim sText As String = ""
        Dim timerEnd As Date = Now

        Sub Display(ByVal smsg As String, ByVal time As Integer)
            sText = smsg
            timerEnd = Now.AddMilliseconds(time)
        End Sub

        Sub Tick(ByVal e As GraphicsEventArgs)
            If Now < timerEnd Then
                e.Graphics.DrawText(sText, 40, 600, Color.White)
            End If
        End Sub
    End Class

    ''' <summary>The script's INI file: [section] lines and key=value lines.</summary>
    Public Class TSettings
        ReadOnly sFile As String

        Sub New(ByVal sFile As String)
            Me.sFile = sFile
        End Sub

        ''' <summary>The stored value, else the default, which bWriteDefault writes into the file.</summary>
        Function settingsGetString(ByVal sKey As String, ByVal sSection As String, ByVal sDefault As String, ByVal bWriteDefault As Boolean) As String
            Dim lines As List(Of String) = readLines()
            Dim iLine As Integer = findKey(lines, sKey, sSection, Nothing)
            If iLine > -1 Then
                Return lines(iLine).Substring(lines(iLine).IndexOf("="c) + 1).Trim
            End If
            If bWriteDefault Then
                WriteINI(sKey, sSection, sDefault)
            End If
            Return sDefault
        End Function

        Function settingsGetKey(ByVal sKey As String, ByVal sSection As String, ByVal kDefault As Keys, ByVal bWriteDefault As Boolean) As Keys
            Return [Enum].Parse(GetType(Keys), settingsGetString(sKey, sSection, kDefault.ToString, bWriteDefault), True)
        End Function

        ''' <summary>Stores a value; the file's other sections and keys stay.</summary>
        Sub WriteINI(ByVal sKey As String, ByVal sSection As String, ByVal sValue As String)
            Dim lines As List(Of String) = readLines()
            Dim iInsert As Integer = -1
            Dim iLine As Integer = findKey(lines, sKey, sSection, iInsert)
            If iLine > -1 Then
                lines(iLine) = sKey & "=" & sValue
            Else
                If iInsert = -1 Then
                    lines.Add("[" & sSection & "]")
                    iInsert = lines.Count
                End If
                lines.Insert(iInsert, sKey & "=" & sValue)
            End If
            IO.File.WriteAllLines(sFile, lines)
        End Sub

        Private Function readLines() As List(Of String)
            If Not IO.File.Exists(sFile) Then
                Return New List(Of String)
            End If
            Return New List(Of String)(IO.File.ReadAllLines(sFile))
        End Function

        ''' <summary>
        ''' The index of the key's line in the section, or -1. iInsert gets the index after the
        ''' section's last entry, or -1 when there is no such section.
        ''' </summary>
        Private Function findKey(ByVal lines As List(Of String), ByVal sKey As String, ByVal sSection As String, ByRef iInsert As Integer) As Integer
            Dim bInSection As Boolean = False
            iInsert = -1
            For i As Integer = 0 To lines.Count - 1
                Dim sLine As String = lines(i).Trim
                If sLine.StartsWith("[") Then
                    bInSection = String.Equals(sLine.Trim("["c, "]"c), sSection, StringComparison.OrdinalIgnoreCase)
                    If bInSection Then
                        iInsert = i + 1
                    End If
                ElseIf bInSection AndAlso sLine <> "" Then
                    iInsert = i + 1
                    If String.Equals(sLine.Split("="c)(0).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                        Return i
                    End If
                End If
            Next
            Return -1
        End Function
    End Class
End Class

' Adds handheld rocket fireworks to the game. One script instance drives everything from its Tick,
' key, console and drawing events. During the first ticks, loadMod reads the hotkeys and options,
' builds the menu, registers with a mod menu and loads the animations; until that finishes, or
' whenever bModOK is false, every handler returns early. The player spawns a launcher into the
' hand and then lights it, throws it or sets it on the ground: each action starts an animation and
' sets a progress flag that general_tick watches, acting on the attached fireworks once the
' animation ends. Each TFireworks adds itself to the shared fireworksList, is ticked from
' general_tick, and takes its launch direction from the shared tmpLaunchDir.
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Public Class Fireworks
    Inherits Script

    ''' <summary>
    ''' Shared so the nested TFireworks can reach them. TRandom must be set by loadMod before any
    ''' TFireworks is built, because that class's field initializers draw from it.
    ''' </summary>
    Shared TRandom As Random
    Shared myNative As SomeNativeCalls
    Shared OH As ObjectsHandler
    Shared myControl As XControls
    ''' <summary>
    ''' Created in loadMod before the multiplayer check, so the warning there and the per-frame
    ''' DisplayMessage.Tick still work when the mod is disabled.
    ''' </summary>
    Shared DisplayMessage As SomeNativeCalls.TDisplayMsg
    Dim mMenu As Menuz
    ''' <summary>
    ''' bModLoaded means loading has finished or was abandoned, while bModOK says whether the mod
    ''' may act; most handlers test both.
    ''' </summary>
    Dim bModLoaded As Boolean = False
    Dim timerLoadMod As Date
    Dim scriptDisplayName As String = "Fireworks"
    Dim scriptCommandLine As String = "Fireworks"
    Dim sGUID As String = "2a99a77a-2f62-4dba-a3b0-294e208f6e67"
    Dim modFilesFolder As String = "Fireworks files"
    Dim bModOK As Boolean = False

    ''' <summary>
    ''' Read from the ini as "1" or "0" and toggled from the menu, which writes them back.
    ''' </summary>
    Dim bShootFireworks, bOtherPedsShootFireworks As Boolean
    Shared animSet As AnimationSet
    Dim animsetCreate As AnimationSet
    Dim hkEquip, hkLightUp, hkPutOnGround As Keys
    Dim bAddedToModsList As Boolean
    ''' <summary>
    ''' At most one of these is set at a time, because each action refuses to start while any of
    ''' them is set; general_tick clears each flag when its animation ends.
    ''' </summary>
    Dim bLightUpInProgress, bPutOngroundInProgress, bThrowInProgress As Boolean
    ''' <summary>
    ''' Refreshed once a second in general_tick; createAFW attaches gun-launched fireworks to it
    ''' when it exists.
    ''' </summary>
    Dim playerGunObject As GTA.Object = Nothing
    ''' <summary>
    ''' Recomputed in general_tick from whether any firework is still attached somewhere.
    ''' </summary>
    Dim playerHoldingFW As Boolean = False
    ''' <summary>
    ''' timerMButtonDown is reset on every tick the middle button is up, so its age is how long the
    ''' button has been held.
    ''' </summary>
    Dim timerMButtonDown As Date = Now
    Dim timerSinceLastAutoCreate As Date = Now
    ''' <summary>
    ''' Counts one-second passes; at 10, the ignore lists of all fireworks are cleared.
    ''' </summary>
    Dim timeCounter As Int16 = 0
    ''' <summary>
    ''' pedsAroundList holds peds within 25 units and pedShootingList those within 50; both are
    ''' rebuilt once a second.
    ''' </summary>
    Dim pedsAroundList As New List(Of Ped)
    Dim pedShootingList As New List(Of Ped)
    ''' <summary>
    ''' Peds made never-targeted while aiming, kept so that restorePedsTarget undoes exactly those.
    ''' </summary>
    Dim pedsToRestoreTarget As New List(Of Ped)
    Dim timerOneSec As Date = Now
    Dim keepCamActive As Boolean = False
    Dim tmpLauncherInHands As GTA.Object = Nothing
    ''' <summary>
    ''' Shared with TFireworks.launch. Vector3.Zero means no direction has been chosen, and launch
    ''' then uses the launcher's own up axis.
    ''' </summary>
    Shared tmpLaunchDir As Vector3
    ''' <summary>
    ''' Set once the aim animation has started, so that leaving aim clears the player's tasks once
    ''' rather than on every tick.
    ''' </summary>
    Dim cancelAimAnim As Boolean = False

    Shared effectsList As New List(Of String)

    ''' <summary>
    ''' Every live firework: TFireworks.initialize adds to it and finish removes from it.
    ''' </summary>
    Shared fireworksList As New List(Of TFireworks)

    Private Sub loadMod()
        ' Waits 300 ms after construction before loading. Every exit path sets bModLoaded, so the
        ' body runs only once.
        If Not bModLoaded AndAlso (Now.Subtract(timerLoadMod).TotalMilliseconds > 300) Then
            TRandom = New Random(Now.Millisecond)
            Wait(100 + TRandom.Next(10, 100))
            SomeNativeCalls.getMyHash()
            Dim modelNum As Int16
            ' Adds eight clothes definition lines, one per launcher model fw_buscape_c1 to c8; the
            ' same eight names go to clearObject once the animations are loaded.
            For modelNum = 1 To 8
                SomeNativeCalls.insertLineIntoClothesIDE("fw_buscape_c" & CStr(modelNum) & ", null, 500, 12713984, 0, -0.189196, -0.205886, 0.0222006, 0.189196, 0.205886, 0.296478, 4.47035e-008, 0, 0.159339, 5.0, null")
            Next

            DisplayMessage = New SomeNativeCalls.TDisplayMsg
            ' The mod is allowed outside network sessions, or inside party or LAN mode.
            bModOK = (Not GTA.Native.Function.Call(Of Boolean)("IS_NETWORK_SESSION") OrElse GTA.Native.Function.Call(Of Boolean)("IS_PARTY_MODE") OrElse GTA.Native.Function.Call(Of Boolean)("IS_IN_LAN_MODE"))
            TRandom = New Random(Now.Millisecond)
            myNative = New SomeNativeCalls
            myControl = New XControls()
            ' When disabled, bModLoaded is still set so that loadMod stops retrying, while bModOK
            ' keeps every handler inert.
            If Not bModOK Then
                msg(myNative.getScriptName() & ": You can't use this script in this kind of MP mode, only in party mode.", 3000)
                Game.Console.Print(myNative.getScriptName() & ": You can't use this script in multiplayer because this is considered cheating.")
                bModLoaded = True
                Exit Sub
            End If

            ' Defaults are D0, E and G; the menu labels below show whichever keys are in effect.
            hkEquip = myNative.mainSettings.settingsGetKey("hkEquip", "hotkeys", Keys.D0, True)
            hkLightUp = myNative.mainSettings.settingsGetKey("hkLightUp", "hotkeys", Keys.E, True)
            hkPutOnGround = myNative.mainSettings.settingsGetKey("hkPutOnGround", "hotkeys", Keys.G, True)

            ' Only the string "1" reads as on; any other stored value reads as off.
            bShootFireworks = (myNative.mainSettings.settingsGetString("bShootFireworks", "general", "0", True) = "1")
            bOtherPedsShootFireworks = (myNative.mainSettings.settingsGetString("bOtherPedsShootFireworks", "general", "0", True) = "1")

            ' Item names are the keys fakeKeyDown dispatches on; the third argument shows the
            ' current option value.
            mMenu = New Menuz(scriptDisplayName)
            mMenu.addItem("equip", "Pickup a Rocket Firework (" & hkEquip.ToString & ")", "", "", "", Nothing)
            mMenu.addItem("lightUp", "Light up (" & hkLightUp.ToString & ")", "", "", "", Nothing)
            mMenu.addItem("putOnGround", "Set on ground and light up (" & hkPutOnGround.ToString & ")", "", "", "", Nothing)
            mMenu.addItem("bShootFireworks", "Shoot fireworks with guns: ", CStr(bShootFireworks), "", "", Nothing)
            mMenu.addItem("bOtherPedsShootFireworks", "Other peds shoot fireworks with guns: ", CStr(bOtherPedsShootFireworks), "", "", Nothing)
            mMenu.addItem("close", "Close", "", "", "", Nothing)
            mMenu.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())
            ' These commands let another script open or close this menu and confirm registration
            ' through modMenuAdded.
            BindScriptCommand("menu", AddressOf mainMenuShow)
            BindScriptCommand("closemenu", AddressOf mainMenuClose)
            BindScriptCommand("added", AddressOf modMenuAdded)
            myNative.mainSettings.settingsGetString("Help", "hotkeys", "http://modder.example/2014/04/how-to-customize-keyboard-controls.html", True)
            myNative.mainSettings.settingsGetString("Help", "xbox_buttons", "http://modder.example/2014/04/how-to-customize-xbox-controlls.html", True)
            Try
                ' Errors while creating the folder are swallowed, so loading continues.
                If modFilesFolder <> "" AndAlso Not IO.Directory.Exists(modFilesFolder) Then
                    IO.Directory.CreateDirectory(modFilesFolder)
                End If
            Catch
            End Try

            ' Blocks for up to about one second; loading continues whether or not the mod menu
            ' answered.
            waitForModMenuResponse()

            animSet = New AnimationSet("fireworks")
            myNative.loadAnimSet("fireworks", 1000)
            animsetCreate = New AnimationSet("throw_grenade")
            myNative.loadAnimSet("throw_grenade", 1000)
            For modelNum = 1 To 8
                SomeNativeCalls.clearObject("fw_buscape_c" & CStr(modelNum), False)
            Next

            myNative.LoadWeaponCfg()

            bModLoaded = True
        End If
    End Sub

    Sub New()
        ' Tick runs every 10 ms, and timerLoadMod starts the 300 ms delay that loadMod checks.
        Interval = 10
        bModLoaded = False
        timerLoadMod = Now
    End Sub

    ''' <summary>
    ''' Sends the "add" request every 100 ms for up to a second, until modMenuAdded sets
    ''' bAddedToModsList. Any exception, such as an unparseable GUID, is logged and loading carries
    ''' on.
    ''' </summary>
    Private Sub waitForModMenuResponse()
        Try
            GUID = New System.Guid(sGUID)
            Dim tStart As Date = Now
            While Not bAddedToModsList AndAlso Now.Subtract(tStart).TotalMilliseconds < 1000
                SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString, scriptDisplayName, "")
                Wait(100)
            End While
        Catch ex As Exception
            SomeNativeCalls.debugMsg(myNative.getScriptName & " error adding menu item: " & ex.Message, 5000, True, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns effect names in a fixed rotating order over all seven. The first call draws until
    ''' seven distinct names are in effectsList; each call then returns and removes the front name,
    ''' and the next call redraws until only that missing name comes up, appending it at the end.
    ''' Example: [star, nib, small, …] returns star, then becomes [nib, small, …, star] and returns
    ''' nib.
    ''' </summary>
    Shared Function sortAEffect() As String
        While effectsList.Count < 7
            ' Draws 0 to 140. Values 0–20 give nib (21 values), and each later band of 20 gives
            ' the next name in turn, so 121–140 give small; for example, 57 gives circle.
            Dim num As Int16 = TRandom.Next(0, (101 + 20 + 20))
            Dim sEffect As String
            If num <= 20 Then
                sEffect = "nib"
            ElseIf num <= 40 Then
                sEffect = "star"
            ElseIf num <= 60 Then
                sEffect = "circle"
            ElseIf num <= 80 Then
                sEffect = "circle2"
            ElseIf num <= 100 Then
                sEffect = "bigcircle"
            ElseIf num <= 120 Then
                sEffect = "rockstar"
            Else
                sEffect = "small"
            End If
            If Not effectsList.Contains(sEffect) Then
                effectsList.Add(sEffect)
            End If
        End While
        sortAEffect = effectsList(0)
        effectsList.RemoveAt(0)
    End Function

    Private Sub modMenuAdded(ByVal sender As GTA.Script, ByVal Parameter As ObjectCollection)
        bAddedToModsList = True
    End Sub

    Private Sub showMenu()
        mMenu.Show()
    End Sub

    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal Parameter As ObjectCollection)
        showMenu()
    End Sub

    Private Sub mainMenuClose(ByVal sender As GTA.Script, ByVal Parameter As ObjectCollection)
        mMenu.Hide()
    End Sub

    ''' <summary>
    ''' Shown through DisplayMessage, which is drawn in GraphicsEventHandler.
    ''' </summary>
    Shared Sub msg(ByVal smsg As String, Optional ByVal time As Integer = 3000)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, Optional ByVal time As Integer = 3000)
        GTA.Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    Private Sub keyDown(sender As System.Object, e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Not bModOK OrElse Not bModLoaded Then
            Exit Sub
        End If
        fakeKeyDown(e.Key)
    End Sub

    ''' <summary>
    ''' Reached from real key presses and from general_tick, which feeds Enter when mMenu.main_tick
    ''' returns true. The menu is handled first, and the hotkey checks below run whether or not the
    ''' menu is open.
    ''' </summary>
    Private Sub fakeKeyDown(key As Keys)
        If Not bModOK OrElse Not bModLoaded Then
            Exit Sub
        End If
        If mMenu.bMenuON Then
            ' The selected item is acted on only when the menu consumes the key; otherwise
            ' Backspace closes the menu.
            If mMenu.keydown(key) Then
                If mMenu.actualItem.name = "close" Then
                    mMenu.Hide()
                ElseIf mMenu.actualItem.name = "equip" Then
                    createAFW()
                ElseIf mMenu.actualItem.name = "lightUp" Then
                    lightUp()
                ElseIf mMenu.actualItem.name = "putOnGround" Then
                    startPutOnGround()
                ElseIf mMenu.actualItem.name = "bShootFireworks" Then
                    ' The toggled value is written back as "1" or "0" and shown beside the item
                    ' label.
                    bShootFireworks = Not bShootFireworks
                    If bShootFireworks Then
                        myNative.mainSettings.WriteINI("bShootFireworks", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bShootFireworks", "general", "0")
                    End If
                    mMenu.actualItem.descriptionAdd = CStr(bShootFireworks)
                ElseIf mMenu.actualItem.name = "bOtherPedsShootFireworks" Then
                    bOtherPedsShootFireworks = Not bOtherPedsShootFireworks
                    If bOtherPedsShootFireworks Then
                        myNative.mainSettings.WriteINI("bOtherPedsShootFireworks", "general", "1")
                    Else
                        myNative.mainSettings.WriteINI("bOtherPedsShootFireworks", "general", "0")
                    End If
                    mMenu.actualItem.descriptionAdd = CStr(bOtherPedsShootFireworks)
                End If
            ElseIf key = Keys.Back Then
                mMenu.Hide()
            End If
        End If
        If key = hkEquip Then
            createAFW()
        End If
        If key = hkLightUp Then
            lightUp()
        End If
        If key = hkPutOnGround Then
            startPutOnGround()
        End If
        ' The left mouse button throws the held firework.
        If key = Keys.LButton Then
            thrown()
        End If
    End Sub

    ''' <summary>
    ''' Refuses while in a vehicle, when nothing is held, or while any action or this animation is
    ''' already playing. The progress flag takes whatever securePlayAnim returns, so a failed start
    ''' leaves it false; general_tick places the firework when the animation ends.
    ''' </summary>
    Private Sub startPutOnGround()
        If Exists(Player.Character.CurrentVehicle) Then
            Exit Sub
        End If
        If playerHoldingFW AndAlso Not bPutOngroundInProgress AndAlso Not bLightUpInProgress AndAlso Not bThrowInProgress AndAlso Not Player.Character.Animation.isPlaying(animSet, "anim_putOnGround") Then
            bPutOngroundInProgress = myNative.securePlayAnim(Nothing, animSet, "anim_putOnGround", 7, 1, 500)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same guards as startPutOnGround; general_tick lights the fuse once anim_lightup
    ''' ends.
    ''' </summary>
    Private Sub lightUp()
        If Exists(Player.Character.CurrentVehicle) Then
            Exit Sub
        End If
        If playerHoldingFW AndAlso Not bPutOngroundInProgress AndAlso Not bLightUpInProgress AndAlso Not bThrowInProgress AndAlso Not Player.Character.Animation.isPlaying(animSet, "anim_lightup") Then
            bLightUpInProgress = myNative.securePlayAnim(Nothing, animSet, "anim_lightup", 7, 1 + 256 + 1024, 500)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same guards; general_tick detaches and hurls the fireworks once the throw animation
    ''' ends.
    ''' </summary>
    Private Sub thrown()
        If Exists(Player.Character.CurrentVehicle) Then
            Exit Sub
        End If
        If playerHoldingFW AndAlso Not bPutOngroundInProgress AndAlso Not bLightUpInProgress AndAlso Not bThrowInProgress AndAlso Not Player.Character.Animation.isPlaying(animsetCreate, "grenade_throw_short") Then
            bThrowInProgress = myNative.securePlayAnim(Nothing, animsetCreate, "grenade_throw_short", 8, 1, 500)
        End If
    End Sub

    ''' <summary>
    ''' Without bLaunch, puts a new firework into the player's hand; with bLaunch, spawns one on the
    ''' shooter and launches it at once. Passing pedLauncher makes that ped the shooter instead of
    ''' the player.
    ''' </summary>
    Private Sub createAFW(Optional ByVal bLaunch As Boolean = False, Optional pedLauncher As Ped = Nothing)
        ' Hand spawns are refused during an action, but gun launches are not.
        If Not bLaunch Then
            If bPutOngroundInProgress OrElse bLightUpInProgress OrElse bThrowInProgress Then
                Exit Sub
            End If
        End If
        If Not bLaunch AndAlso Player.Character.Weapons.Current = Weapon.Unarmed AndAlso Not Player.Character.Animation.isPlaying(animsetCreate, "unholster") Then
            myNative.securePlayAnim(Nothing, animsetCreate, "unholster", 8, 1 + 256 + 1024, 500)
        End If
        Dim TFW As New TFireworks()
        ' initialize has already added the firework to fireworksList; if creation failed, there is
        ' nothing to attach.
        If TFW.initialize Then
            ' Attachment order is the shooting ped's bone, then the player's gun object when armed
            ' and launching, and otherwise the player's hand bone.
            If Exists(pedLauncher) Then
                TFW.launcher.AttachToPed(pedLauncher, CType(1205, Bone), New Vector3(0, 0.5, -0.2), New Vector3(0, Helper.DegreeToRadian(45), 0))
            ElseIf Not Player.Character.Weapons.Current = Weapon.Unarmed AndAlso bLaunch AndAlso Exists(playerGunObject) Then
                GTA.Native.Function.Call("attach_object_to_object", TFW.launcher, playerGunObject, False, 1.0, 0, 0.1, 0, 0, 0)
            Else
                TFW.launcher.AttachToPed(Player.Character, CType(1232, Bone), New Vector3(0.18, 0, 0.1), New Vector3(0, Helper.DegreeToRadian(45), 0))
            End If
            ' A held firework is recorded for camTick's crosshair.
            If Not bLaunch Then
                tmpLauncherInHands = TFW.launcher
                playerHoldingFW = True
            Else
                ' After a short wait the firework is lit and launched; launch reads tmpLaunchDir,
                ' so that field is set just before.
                SomeNativeCalls.waitEx(25)
                TFW.lightUp()
                If Not Exists(pedLauncher) Then
                    tmpLaunchDir = Game.CurrentCamera.Direction
                Else
                    ' Takes the direction between two of the ped's bones, raised by 0.05, then
                    ' replaces its X and Y with the ped's facing and keeps the vertical part from
                    ' the bones.
                    tmpLaunchDir = Vector3.Normalize(pedLauncher.GetBonePosition(CType(1232, Bone)) + (Vector3.WorldUp * 0.05) - pedLauncher.GetBonePosition(CType(1224, Bone)))
                    tmpLaunchDir.X = pedLauncher.Direction.X
                    tmpLaunchDir.Y = pedLauncher.Direction.Y
                End If
                TFW.launch()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lights, detaches and freezes every firework that is still attached, then stands it 0.1 above
    ''' the ground with a random tilt of -25 to 24 and a heading of 0 to 359. Only fireworksList(0)
    ''' goes under the hand bone; the others land within 0.2 of a point 0.5 in front of the player,
    ''' which spreads them out.
    ''' </summary>
    Private Sub putOnGround()
        For Each TFW As TFireworks In fireworksList
            If TFW.launcher.isAttachedSomewhere Then
                TFW.lightUp()
                TFW.launcher.Detach()
                TFW.launcher.FreezePosition = True
                If fireworksList.IndexOf(TFW) = 0 Then
                    TFW.launcher.Position = Player.Character.GetBonePosition(CType(1232, Bone)).ToGround + Vector3.WorldUp * 0.1
                Else
                    TFW.launcher.Position = (Player.Character.Position + Player.Character.Direction * 0.5).Around(0.2).ToGround + Vector3.WorldUp * 0.1
                End If
                TFW.launcher.Rotation = New Vector3(TRandom.Next(-25, 25), 0, TRandom.Next(0, 360))
            End If
        Next
    End Sub

    Private Sub keyUp(sender As System.Object, e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If Not bModOK OrElse Not bModLoaded Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Until loading is done, each tick only tries loadMod.
    ''' </summary>
    Private Sub general_tick(sender As System.Object, e As EventArgs) Handles Me.Tick
        If Not bModLoaded Then
            loadMod()
            Exit Sub
        End If

        If Not bModOK OrElse Not bModLoaded Then
            Exit Sub
        End If

        ' main_tick returning true is handled as an Enter press on the menu.
        If mMenu.main_tick() Then
            fakeKeyDown(Keys.Enter)
        End If

        ' Walks backwards so that a firework can leave fireworksList during the pass, as finish
        ' does, without the next one being skipped.
        For TFWN As Integer = fireworksList.Count - 1 To 0 Step -1
            fireworksList(TFWN).tick()
        Next

        ' Launches one firework on every tick the player fires a weapon outside the melee and
        ' thrown slots.
        If bShootFireworks Then
            If Player.Character.isShooting AndAlso Not Player.Character.Weapons.Current.Slot = WeaponSlot.Melee AndAlso Not Player.Character.Weapons.Current.Slot = WeaponSlot.Thrown Then
                createAFW(True)
            End If
        End If

        ' Only one action is handled per tick. While any action is in progress, the aiming, ped
        ' and one-second work below is skipped.
        If bLightUpInProgress Then
            ' When isPlayingAnim with the 0.57 argument returns false, the flag drops and every
            ' attached firework is lit; lightUp ignores those already lit.
            If Not myNative.isPlayingAnim(Player.Character, animSet.Name, "anim_lightup", 0.57) Then
                bLightUpInProgress = False
                For Each TFW As TFireworks In fireworksList
                    If TFW.launcher.isAttachedSomewhere Then
                        TFW.lightUp()
                    End If
                Next
            End If
        ElseIf bThrowInProgress Then
            If Not myNative.isPlayingAnim(Player.Character, animsetCreate.Name, "grenade_throw_short", 0.39) Then
                bThrowInProgress = False
                For Each TFW As TFireworks In fireworksList
                    If TFW.launcher.isAttachedSomewhere Then
                        TFW.launcher.Detach()
                        ' Each detached firework is sent along the camera direction with a speed
                        ' of 20.
                        TFW.launcher.Velocity = Game.CurrentCamera.Direction * 20.0
                    End If
                Next
            Else
                ' While the throw plays, the player keeps turning to the camera heading.
                Player.Character.Heading = Game.CurrentCamera.Heading
            End If
        ElseIf bPutOngroundInProgress Then
            If Not myNative.isPlayingAnim(Player.Character, animSet.Name, "anim_putOnGround", 0.52) Then
                bPutOngroundInProgress = False
                putOnGround()
            End If
        Else
            ' Once the middle button has been held for more than a second, a firework is spawned
            ' and placed every 400 ms; a 2.1 s hold gives placements at about 1.0, 1.4 and 1.8 s.
            If Game.isKeyPressed(Keys.MButton) Then
                If (Now.Subtract(timerMButtonDown).TotalMilliseconds > 1000) AndAlso (Now.Subtract(timerSinceLastAutoCreate).TotalMilliseconds > 400) Then
                    timerSinceLastAutoCreate = Now
                    createAFW()
                    putOnGround()
                End If
            Else
                timerMButtonDown = Now
            End If

            ' Aiming is handled only on foot and only while holding a firework or already aiming;
            ' playerHoldingFW is refreshed from the attachments first.
            If (playerHoldingFW OrElse keepCamActive) AndAlso Not Exists(Player.Character.CurrentVehicle) Then
                playerHoldingFW = False
                For Each TFW As TFireworks In fireworksList
                    If TFW.launcher.isAttachedSomewhere Then
                        playerHoldingFW = True
                        Exit For
                    End If
                Next
                ' While game key 87 is held, nearby peds are made never-targeted and recorded for
                ' later restoring.
                If Game.isGameKeyPressed(CType(87, GameKey)) Then
                    For Each Ped1 As Ped In pedsAroundList
                        Try
                            If Exists(Ped1) AndAlso Ped1 <> Player.Character AndAlso Not pedsToRestoreTarget.Contains(Ped1) Then
                                pedsToRestoreTarget.Add(Ped1)
                                GTA.Native.Function.Call("SET_CHAR_NEVER_TARGETTED", Ped1, True)
                            End If
                        Catch
                        End Try
                    Next
                    ' While game key 1 is not pressed, a held firework drives the aim animation
                    ' and camTick draws the crosshair.
                    If Not Game.isGameKeyPressed(CType(1, GameKey)) Then
                        If playerHoldingFW Then
                            If Not Player.Character.Animation.isPlaying(animSet, "anim_aim") Then
                                myNative.securePlayAnim(Nothing, animSet, "anim_aim", 8, 1 + 256 + 1024, 0)
                            Else
                                ' The animation is frozen and scrubbed by camera pitch: pitch
                                ' clamped to -60..60 maps linearly onto 0..1, capped at 0.98.
                                ' Pitch 30 gives (30+60)/120 = 0.75, while pitch 80 clamps to 60,
                                ' which gives 1.0 and then 0.98.
                                Dim deltaCnt As Double = Game.CurrentCamera.Rotation.X
                                deltaCnt = Math.Min(60, deltaCnt)
                                deltaCnt = Math.Max(-60, deltaCnt)
                                deltaCnt = (deltaCnt + 60) / 120
                                deltaCnt = Math.Min(0.98, deltaCnt)
                                deltaCnt = Math.Max(0, deltaCnt)
                                myNative.setAnimSpeed(Nothing, animSet.Name, "anim_aim", 0.0001)
                                myNative.setAnimPercent(Nothing, animSet.Name, "anim_aim", deltaCnt)
                            End If
                            cancelAimAnim = True
                        Else
                            If cancelAimAnim Then
                                cancelAimAnim = False
                                Player.Character.Task.ClearAll()
                            End If
                        End If
                        keepCamActive = True
                        camTick()
                    Else
                        If cancelAimAnim Then
                            cancelAimAnim = False
                            Player.Character.Task.ClearAll()
                        End If
                    End If
                Else
                    ' Leaving aim ends the aim animation, restores ped targeting and resets
                    ' tmpLaunchDir, so launch falls back to the launcher's own axis.
                    keepCamActive = False
                    If cancelAimAnim Then
                        cancelAimAnim = False
                        Player.Character.Task.ClearAll()
                    End If
                    restorePedsTarget()
                    tmpLaunchDir = Vector3.Zero
                End If
            Else
                ' Runs the same cleanup once, through cancelAimAnim, when no firework is held and
                ' the player is not aiming.
                If cancelAimAnim Then
                    cancelAimAnim = False
                    keepCamActive = False
                    Player.Character.Task.ClearAll()
                    restorePedsTarget()
                    tmpLaunchDir = Vector3.Zero
                End If
            End If

            ' Peds' gunfire spawns fireworks only while fewer than 15 exist, and each shooting ped
            ' may launch one per tick.
            If bOtherPedsShootFireworks AndAlso fireworksList.Count < 15 Then
                For Each Ped1 As Ped In pedShootingList
                    Try
                        If Exists(Ped1) AndAlso Ped1.Health >= 0 AndAlso Ped1 <> Player.Character AndAlso Not Ped1.Weapons.Current = Weapon.Unarmed AndAlso Ped1.isShooting Then
                            createAFW(True, Ped1)
                        End If
                    Catch
                    End Try
                Next
            End If

            ' Once a second, this rebuilds the ped lists, lets spotting peds react, resets the
            ' ignore lists on every tenth pass and refreshes the gun object.
            If Now.Subtract(timerOneSec).TotalMilliseconds > 1000 Then
                timerOneSec = Now
                pedsAroundList.Clear()
                pedShootingList.Clear()

                ' Peds react only when the player holds a launcher while unarmed, holds game key
                ' 87 and the camera pitch is under 15.
                Dim bToCreatePedsList As Boolean = (Exists(tmpLauncherInHands) AndAlso GTA.Game.LocalPlayer.Character.Weapons.Current = Weapon.Unarmed AndAlso GTA.Game.isGameKeyPressed(CType(87, GameKey)) AndAlso ((GTA.Game.CurrentCamera.Rotation.X) < 15.0))

                ' Every ped found within 50 goes into pedShootingList, but only those within 25 go
                ' into pedsAroundList and may react.
                Dim PedsAll As Ped() = GTA.World.GetPeds(Player.Character.Position, 50.0F)
                For NumChar As Integer = 0 To PedsAll.Length - 1
                    Dim Ped1 As Ped = PedsAll(NumChar)
                    Try
                        If Exists(Ped1) AndAlso Ped1 <> Player.Character Then
                            If Ped1.Position.DistanceTo(Player.Character.Position) <= 25 Then
                                pedsAroundList.Add(Ped1)
                                If bToCreatePedsList AndAlso GTA.Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR_IN_FRONT", Ped1, Player.Character) Then
                                    ' A spotting ped of type 2 raises the wanted level. A ped with
                                    ' melee, shotgun or handgun ammo fights the player with a
                                    ' duration of 15000, and any other ped flees on foot or drives
                                    ' away.
                                    If Ped1.PedType = CType(2, PedType) Then
                                        myNative.changeWantedLevel(1, True)
                                    ElseIf Ped1.Weapons.AnyMelee.Ammo > 0 OrElse Ped1.Weapons.AnyShotgun.Ammo > 0 OrElse Ped1.Weapons.AnyHandgun.Ammo > 0 Then
                                        Ped1.Task.FightAgainst(Player.Character, 15000)
                                    Else
                                        If Ped1.CurrentVehicle Is Nothing Then
                                            Ped1.Task.FleeFromChar(Player.Character)
                                        Else
                                            Ped1.Task.CruiseWithVehicle(Ped1.CurrentVehicle, 30, False)
                                        End If
                                    End If
                                End If
                            End If
                            pedShootingList.Add(Ped1)
                        End If
                    Catch
                    End Try
                Next

                ' The ignore lists are cleared on every tenth pass, so roughly every ten seconds.
                timeCounter += 1
                If timeCounter >= 10 Then
                    timeCounter = 0
                    For Each TFW As TFireworks In fireworksList
                        TFW.ignorePedsList.Clear()
                    Next
                End If

                ' Cleared first, so an unarmed player or a failed lookup leaves no stale gun
                ' object.
                playerGunObject = Nothing
                Try
                    If Not Player.Character.Weapons.Current = Weapon.Unarmed Then
                        playerGunObject = myNative.getPedWeaponObject(Player.Character, Nothing)
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Undoes SET_CHAR_NEVER_TARGETTED only for peds recorded while aiming, skipping any that no
    ''' longer exist, then empties the list.
    ''' </summary>
    Private Sub restorePedsTarget()
        For Each Ped1 As Ped In pedsToRestoreTarget
            Try
                If Exists(Ped1) AndAlso Ped1 <> Player.Character Then
                    GTA.Native.Function.Call("SET_CHAR_NEVER_TARGETTED", Ped1, False)
                End If
            Catch
            End Try
        Next
        pedsToRestoreTarget.Clear()
    End Sub

    ''' <summary>
    ''' Acts only when unarmed. It turns the player to the camera heading plus 30, or plus 5 while
    ''' game key 1090 is held, wrapped by Mod 360 (350 + 30 gives 20). With a firework in hand,
    ''' tmpLaunchDir moves 10% toward the camera direction per call, so from Zero toward (0,1,0) it
    ''' becomes (0,0.1,0) and then (0,0.19,0); the crosshair is drawn 50 units along it from the
    ''' launcher.
    ''' </summary>
    Private Sub camTick()
        If Player.Character.Weapons.Current = Weapon.Unarmed Then
            Dim spk As Boolean = Game.isGameKeyPressed(CType(1090, GameKey))
            If spk Then
                Player.Character.Heading = (Game.CurrentCamera.Heading + 5) Mod 360
            Else
                Player.Character.Heading = (Game.CurrentCamera.Heading + 30) Mod 360
            End If
            If playerHoldingFW AndAlso Exists(tmpLauncherInHands) Then
                Dim launcherPos As Vector3 = tmpLauncherInHands.GetOffsetPosition(Vector3.Zero)
                tmpLaunchDir += (Game.CurrentCamera.Direction - tmpLaunchDir) * 0.1
                myNative.drawGameCrosshair(myNative.CoordToScreen(launcherPos + (tmpLaunchDir * 50)), 1.0, Color.White)
            End If
        End If
    End Sub

    ''' <summary>
    ''' "?" prints the command, and the command name itself opens the menu.
    ''' </summary>
    Private Sub console_CMD(sender As System.Object, e As ConsoleEventArgs) Handles Me.ConsoleCommand
        If Not bModOK OrElse Not bModLoaded Then
            Exit Sub
        End If
        Select Case e.Command
            Case "?"
                Game.Console.Print(scriptCommandLine & " - Show " & scriptDisplayName & " menu")
            Case scriptCommandLine
                showMenu()
        End Select
    End Sub

    ''' <summary>
    ''' Once loaded, DisplayMessage ticks even when the mod is disabled, so the multiplayer warning
    ''' shows; the menu is drawn only when bModOK is true.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles Me.PerFrameDrawing
        If bModLoaded Then
            DisplayMessage.Tick(e)
            If bModOK Then
                mMenu.Tick(e.Graphics)
            End If
        End If
    End Sub

    Partial Private Class TFireworks
        ''' <summary>
        ''' One firework: a launcher object and an optional separate projectile, with fuse, flight
        ''' and explosion timing, sounds and effects. Model and timings are drawn from the shared
        ''' TRandom when the object is built.
        ''' </summary>
        Dim startPos As Vector3
        Public launcher As GTA.Object = Nothing
        Public projectile As GTA.Object = Nothing
        ''' <summary>
        ''' Picks a model from 1 to 8; for example, 999 Mod 8 + 1 = 8.
        ''' </summary>
        Public launcherModel As String = "fw_buscape_c" & (TRandom.Next(0, 1000) Mod 8 + 1)
        Public projectileModel As String = ""
        ''' <summary>
        ''' Random times: prelaunch 2800–3799 and flight 700–1199.
        ''' </summary>
        Public prelaunchTime As Double = TRandom.Next(2800, 3800)
        Public flightTime As Double = TRandom.Next(700, 1200)
        Public explosionForce As Double = 0.1
        Public explosionFXSize As Double = 1.0
        Public explosionPTFX As String = ""
        Public afterExplosionLifeTime As Double = 2500
        Public propelerOnTime As Double = 3000
        Dim timerPrelaunch As Date = Now
        Dim timerFlight As Date = Now
        Dim timerLifetime As Date = Now
        Dim timerPropelerOn As Date = Now
        Dim fuseOnFire, launched, exploded As Boolean
        Public launchSound As String = ""
        Public flightSound As String = ""
        ''' <summary>
        ''' launch skips empty sound and effect names, and every one defaults to empty here except
        ''' explosionSound.
        ''' </summary>
        Public explosionSound As String = "explosions_main"
        ''' <summary>
        ''' -1 means no sound ID is held.
        ''' </summary>
        Dim soundID_FuseOn As Int32 = -1
        Dim soundID_Flight As Int32 = -1
        Public flightPTFX As String = ""
        Public flightFXID As Int32 = -1
        Public flightFXSize As Double = 0.2
        Dim sExplodeAnim As String = "small"
        Dim flightDir As Vector3
        Dim timerSparks As Date = Now
        Dim fuseLight As Light
        Dim animSpeed As Double = 5.0
        Dim maxAnimSpeed As Double = 5.0
        Public ignorePedsList As New List(Of Ped)

        Sub New()
        End Sub

        ''' <summary>
        ''' Creates the launcher at SomeNativeCalls.getCreationPos(15). With an empty
        ''' projectileModel, the default, projectile is the launcher itself, so both fields name one
        ''' object. The firework adds itself to fireworksList only when both exist, but picks its
        ''' explosion effect either way.
        ''' </summary>
        Function initialize() As Boolean
            launcher = World.CreateObject(launcherModel, SomeNativeCalls.getCreationPos(15))
            If Not projectileModel = "" Then
                projectile = World.CreateObject(projectileModel, SomeNativeCalls.getCreationPos(15))
                If Not projectile Is Nothing Then
                    GTA.Native.Function.Call("attach_object_to_object", projectile, launcher, False, 0, 0, 0.1, 0, 0, 0)
                End If
            Else
                projectile = launcher
            End If
            Dim bRet As Boolean = (Not launcher Is Nothing AndAlso Not projectile Is Nothing)
            If bRet Then
                fireworksList.Add(Me)
            End If
            sExplodeAnim = Fireworks.sortAEffect()
            Return bRet
        End Function

        ''' <summary>
        ''' Stops the fuse sound, marks the firework launched, resets the timers and starts any
        ''' optional sounds and effects. An attached firework is detached and flies along
        ''' tmpLaunchDir with a 0.03 upward nudge; if that shared field is Zero, it is first set
        ''' from the projectile's up axis and keeps that value. A free-standing firework flies along
        ''' its own up axis, so the tilts set in putOnGround decide its path.
        ''' </summary>
        Sub launch()
            fuseOnFire = False
            If soundID_FuseOn > -1 Then
                SomeNativeCalls.stopSound(soundID_FuseOn)
            End If
            launched = True
            timerFlight = Now
            If Not launchSound = "" Then
                SomeNativeCalls.playSoundFromObject(launchSound, launcher, -1)
            End If
            If Not flightSound = "" Then
                soundID_Flight = SomeNativeCalls.getSoundID()
                If soundID_Flight > -1 Then
                    SomeNativeCalls.playSoundFromObject(flightSound, projectile, soundID_Flight)
                End If
            End If
            If Not flightPTFX = "" Then
                flightFXID = SomeNativeCalls.startPTFXOnObject(flightPTFX, projectile, Vector3.Zero, Vector3.Zero, flightFXSize)
            End If

            launcher.FreezePosition = False
            If launcher.isAttachedSomewhere Then
                projectile.Detach()
                If tmpLaunchDir = Vector3.Zero Then
                    tmpLaunchDir = Vector3.Normalize(projectile.GetOffsetPosition(Vector3.RelativeTop) - projectile.GetOffsetPosition(Vector3.Zero))
                End If
                flightDir = tmpLaunchDir + (Vector3.WorldUp * 0.03)
            Else
                flightDir = Vector3.Normalize(projectile.GetOffsetPosition(Vector3.RelativeTop) - projectile.GetOffsetPosition(Vector3.Zero))
            End If

            projectile.Visible = True
            startPos = projectile.Position
            SomeNativeCalls.object_setRecordCollisions(projectile, False)
            SomeNativeCalls.object_setRecordCollisions(projectile, True)
            timerPropelerOn = Now
        End Sub

        ''' <summary>
        ''' A firework that is lit, launched or exploded is ignored, so repeated calls over all
        ''' attached fireworks change nothing. Otherwise this starts the prelaunch timer, a fuse
        ''' sound placed 20 below the launcher and a small orange light at the launcher.
        ''' </summary>
        Public Sub lightUp()
            If fuseOnFire OrElse launched OrElse exploded Then
                Exit Sub
            End If
            fuseOnFire = True
            timerPrelaunch = Now
            soundID_FuseOn = SomeNativeCalls.getSoundID()
            If soundID_FuseOn > -1 Then
                SomeNativeCalls.playSoundFromPos("water_hose_jet", launcher.Position + (Vector3.WorldDown * 20), soundID_FuseOn)
            End If

            fuseLight = New Light()
            fuseLight.Intensity = 10
            fuseLight.Range = 0.25
            fuseLight.Color = Color.FromArgb(255, 255, 200, 50)
            fuseLight.Enabled = True
            fuseLight.Position = launcher.Position

            GTA.Native.Function.Call("set_object_lights", launcher, 0)
            GTA.Native.Function.Call("SET_OBJECT_ALPHA", projectile, 150)

            ' A lit firework's animation speed drops from the default 5 to 3.
            maxAnimSpeed = 3.0
            animSpeed = maxAnimSpeed
        End Sub

        ''' <summary>
        ''' Disables the fuse light, releases any held sound IDs, moves the projectile to the origin
        ''' and deletes it, with each object step wrapped so that a vanished object does not stop
        ''' the rest. It then removes the firework from fireworksList. When projectile is the
        ''' launcher, the launcher is deleted too.
        ''' </summary>
        Private Sub finish()
            fuseLight.Enabled = False
            GTA.Native.Function.Call("set_object_lights", projectile, 0)
            If soundID_Flight > -1 Then
                GTA.Native.Function.Call("RELEASE_SOUND_ID", soundID_Flight)
            End If
            If soundID_FuseOn > -1 Then
                GTA.Native.Function.Call("RELEASE_SOUND_ID", soundID_FuseOn)
            End If
            projectile.NoLongerNeeded()
            Try
                projectile.Position = Vector3.Zero
            Catch
            End Try
            Try
                projectile.Delete()
            Catch
            End Try

            fireworksList.Remove(Me)
        End Sub
    End Class

End Class

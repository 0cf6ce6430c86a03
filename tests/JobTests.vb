' One short test a job of shared/JOBS.md, through the example's host over the stand-in game.
' The tests share the script's and the game's state, so they run one at a time, in one class.

Public Class JobTests
    ''' <summary>
    ''' Begin rewrites or deletes this file before each load, so options flipped in one test are not
    ''' read back by the next test's load.
    ''' </summary>
    ReadOnly iniFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts", "Fireworks.ini")

    ''' <summary>
    ''' A new world with Fireworks loaded from the given INI text (Nothing: no INI); returns what
    ''' the load printed.
    ''' </summary>
    Function Begin(Optional ByVal ini As String = Nothing, Optional ByVal network As String = "off") As String
        ' WriteAllText throws if the scripts folder is missing, so the folder is made first.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(iniFile))
        ' Deleting a file that does not exist does not throw, so Nothing works on a fresh folder
        ' and makes the load write its defaults.
        If ini Is Nothing Then IO.File.Delete(iniFile) Else IO.File.WriteAllText(iniFile, ini)
        Program.Start()
        ' The 800 ms wait is the same one the load test uses, so by return the script has finished
        ' loading and its printed lines are in the result.
        Return Play("network " & network, "wait 800")
    End Function

    ''' <summary>Plays the example's actions and returns what the game printed.</summary>
    Function Play(ByVal ParamArray actions() As String) As String
        Dim out As New IO.StringWriter
        Dim before As IO.TextWriter = Console.Out
        ' Host.Print writes through Console.WriteLine, so capturing Console.Out collects every
        ' line the actions print, native calls included; Finally puts the old writer back even
        ' when an action throws.
        Console.SetOut(out)
        Try
            For Each action As String In actions
                Program.Act(action)
            Next
        Finally
            Console.SetOut(before)
        End Try
        Return out.ToString
    End Function

    Function Rockets() As List(Of GTA.Object)
        ' Rockets are found by model name, and the prefix matches the eight fw_buscape_c models
        ' that the load test expects in clothes.ide.
        Return World.Objects.FindAll(Function(o) o.Model.StartsWith("fw_buscape_c"))
    End Function

    Function Frame() As String
        ' Host.Frame is cleared and refilled on every pass of Host.Run, so this reads what the
        ' latest pass drew; it is an empty string when nothing was drawn.
        Play("frame")
        Return String.Join(vbLf, Host.Frame)
    End Function

    ''' <summary>The seconds printed before the first line that holds the text.</summary>
    Function TimeOf(ByVal said As String, ByVal text As String) As Double
        ' Host.Print puts the seconds in a six-character field, so a line such as "  3.25 native
        ' ..." gives 3.25; First throws if no line holds the text.
        Return CDbl(said.Split(vbLf).First(Function(l) l.Contains(text)).Substring(0, 6))
    End Function

    Sub AssertAlong(ByVal expected As Vector3, ByVal actual As Vector3)
        ' The tolerance is an absolute distance of 0.01, not a relative one, so it is stricter for
        ' faster rockets.
        Assert.True(expected.DistanceTo(actual) < 0.01, "expected " & expected.ToString & ", got " & actual.ToString)
    End Sub

    <Fact>
    Sub Load_WritesDefaults_RegistersModels_AndClearsLeftRockets()
        Program.Start()
        ' The rocket is made before the load's wait, so the load is what must delete it.
        Dim left As GTA.Object = World.CreateObject("fw_buscape_c3", Vector3.Zero)
        IO.File.Delete(iniFile)
        Dim said As String = Play("wait 800")
        Dim ini As String = IO.File.ReadAllText(iniFile)
        For Each entry As String In {"hkEquip=D0", "hkLightUp=E", "hkPutOnGround=G", "bShootFireworks=0", "bOtherPedsShootFireworks=0", "how-to-customize-keyboard-controls", "how-to-customize-xbox-controlls"}
            Assert.Contains(entry, ini)
        Next
        Assert.Contains("mods list: added Fireworks", said)
        Assert.True(left.Deleted)
        ' REQUEST_ANIMS in the stub appends a set only once, so this also checks the order of the
        ' first requests.
        Assert.Equal({"fireworks", "throw_grenade"}, Host.LoadedAnimSets)
        Assert.True(IO.Directory.Exists("Fireworks files"))
        Dim ide() As String = IO.File.ReadAllLines(IO.Path.Combine("common", "data", "clothes.ide"))
        ' The first comma-separated field of each line must be c1 to c8, in order.
        Assert.Equal(Enumerable.Range(1, 8).Select(Function(d) "fw_buscape_c" & d), ide.Select(Function(l) l.Split(","c)(0)))
    End Sub

    <Fact>
    Sub Load_HotkeySetInIni_ReplacesDefault()
        ' The INI holds only hkEquip, so the other hotkeys still come from the defaults.
        Begin("[hotkeys]" & vbLf & "hkEquip=F")
        Play("key D0")
        Assert.Empty(Rockets)
        Play("key F")
        Assert.Single(Rockets)
    End Sub

    <Fact>
    Sub Refusal_InNetworkSession_NothingActs()
        Dim said As String = Begin(network:="on")
        said &= Play("key D0", "command menu", "console ?", "console Fireworks", "wait 500")
        Assert.Empty(Rockets)
        Assert.DoesNotContain("Show Fireworks menu", said)
        ' The load ends once refused: the line is said once, and the frame shows the message alone.
        Assert.Equal(2, Split(said, "You can't use this script in multiplayer").Length)
        Assert.Contains("only in party mode", Frame)
        Assert.Single(Host.Frame)
    End Sub

    <Fact>
    Sub Menu_OpensShowsItems_FlipsOption_AndCloses()
        Begin()
        Play("command menu")
        Dim drawn As String = Frame()
        Assert.Equal(7, Host.Frame.Count)
        Assert.Contains("""> Pickup a Rocket Firework (D0)""", drawn)
        Assert.Contains("Other peds shoot fireworks with guns: False", drawn)
        ' The cursor starts on the first item, so three Downs reach the fourth item, which Enter
        ' flips to True and saves at once.
        Play("key Down", "key Down", "key Down", "key Enter")
        Assert.Contains("""> Shoot fireworks with guns: True""", Frame)
        Assert.Contains("bShootFireworks=1", IO.File.ReadAllText(iniFile))
        Play("key Down", "hold 18", "wait 30", "release 18")
        Assert.Contains("bOtherPedsShootFireworks=1", IO.File.ReadAllText(iniFile))
        ' Enter on the next item closes the menu, so the frame draws nothing.
        Play("key Down", "key Enter")
        Assert.Equal("", Frame)
        Play("command menu", "key Back")
        Assert.Equal("", Frame)
        Play("console Fireworks")
        Assert.NotEqual("", Frame)
        Play("command closemenu")
        Assert.Equal("", Frame)
        ' The next load reads the options back.
        Program.Start()
        Play("wait 800", "command menu")
        Assert.Contains("Shoot fireworks with guns: True", Frame)
    End Sub

    <Fact>
    Sub Equip_AttachesRocketToHand_AndUnholsters()
        Begin()
        Play("key D0")
        Assert.True(Rockets.Single.isAttachedSomewhere)
        Assert.Equal("unholster", Game.LocalPlayer.Character.Animation.Name)
    End Sub

    <Fact>
    Sub LightUp_FuseAt57Percent_LaunchAlongCamera_Explode_AndRemove()
        Begin()
        ' No sound has started after 450 ms, but one has by 700 ms; this brackets when the fuse
        ' starts.
        Play("key D0", "camera 0 45", "hold 87", "key E", "wait 450")
        Assert.Empty(Host.Sounds)
        Play("wait 250")
        Assert.Equal("water_hose_jet", Host.Sounds.Values.Single)
        Dim rocket As GTA.Object = Rockets.Single
        Dim said As String = Play("wait 5000")
        Assert.False(rocket.isAttachedSomewhere)
        ' The expected direction is not normalized: for a unit camera direction d, the velocity is
        ' 30·d plus 0.9 on Z, so its speed is a little over 30.
        Dim eased As Vector3 = Game.CurrentCamera.Direction + Vector3.WorldUp * 0.03
        AssertAlong(eased * 30, rocket.Velocity)
        Assert.Contains("PLAY_OBJECT_ANIM(" & rocket.Name, said)
        said &= Play("wait 3200")
        Assert.True(rocket.Deleted)
        ' Printed times have two decimals, so this gap between the explosion effect and the
        ' deletion is only known to about 0.01 s.
        Assert.InRange(TimeOf(said, rocket.Name & " deleted") - TimeOf(said, "explosions_main, " & rocket.Name), 2.45, 2.75)
    End Sub

    <Fact>
    Sub SetOnGround_FreezesTiltsAndLights_ThenLaunchesAlongOwnUpAxis()
        Begin()
        Play("key D0", "key G", "wait 600")
        Dim rocket As GTA.Object = Rockets.Single
        Assert.False(rocket.isAttachedSomewhere)
        Assert.True(rocket.FreezePosition)
        Assert.Equal(0.1F, rocket.Position.Z, 3)
        Assert.NotEmpty(Host.Sounds)
        ' The up axis is taken while the rocket is still frozen and tilted, before launch changes
        ' its orientation.
        Dim up As Vector3 = Vector3.Normalize(rocket.GetOffsetPosition(Vector3.RelativeTop) - rocket.Position)
        Play("wait 3900")
        AssertAlong(up * 30, rocket.Velocity)
    End Sub

    <Fact>
    Sub Throw_LeavesHandAt20AlongCamera()
        Begin()
        ' The rocket is still in the hand 300 ms after the click and gone by 500 ms, and leaves at
        ' 20 along the camera with no upward easing.
        Play("key D0", "camera 90 10", "key LButton", "wait 300")
        Assert.True(Rockets.Single.isAttachedSomewhere)
        Play("wait 200")
        Assert.False(Rockets.Single.isAttachedSomewhere)
        AssertAlong(Game.CurrentCamera.Direction * 20, Rockets.Single.Velocity)
    End Sub

    <Fact>
    Sub AutoPlace_AfterOneSecondHeld_SetsDownEvery400ms()
        Begin()
        Play("hold MButton", "wait 900")
        Assert.Empty(Rockets)
        Play("wait 1000", "release MButton")
        ' After 1 s of holding and then one rocket every 400 ms, about 1.9 s of holding gives 2 or
        ' 3 rockets, depending on where the 10 ms passes and ticks fall.
        Assert.InRange(Rockets.Count, 2, 3)
        Assert.All(Rockets, Sub(r) Assert.True(r.FreezePosition AndAlso Not r.isAttachedSomewhere))
    End Sub

    <Fact>
    Sub ShootFireworks_OnEachGunShot_LaunchesAtOnce()
        Begin("[general]" & vbLf & "bShootFireworks=1")
        ' A knife shot does not count as a gun shot, so no rocket may appear.
        Play("weapon Knife", "shoot on", "wait 600", "shoot off")
        Assert.Empty(Rockets)
        Play("weapon Pistol", "wait 1100", "shoot on", "wait 100", "shoot off")
        Dim rocket As GTA.Object = Rockets.Single
        AssertAlong((Game.CurrentCamera.Direction + Vector3.WorldUp * 0.03) * 30, rocket.Velocity)
        ' With precision 1, X must round to 1.0 at one decimal place.
        Assert.Equal(1.0F, rocket.Position.X, 1)
    End Sub

    <Fact>
    Sub OtherPeds_ShootingNearby_LaunchFromTheirHand()
        Begin("[general]" & vbLf & "bOtherPedsShootFireworks=1")
        Play("ped Pistol 0 shoots", "wait 1600")
        Assert.NotEmpty(Rockets)
        ' Precision 0 compares X to 5 after rounding to a whole number.
        Assert.All(Rockets, Sub(r) Assert.Equal(5.0F, r.Position.X, 0))
        Assert.All(Rockets, Sub(r) Assert.True(r.Velocity.Z > 0))
    End Sub

    <Fact>
    Sub Aim_UntargetablePeds_PoseTurnAndCrosshair_RestoredOnRelease()
        Begin()
        Play("ped Unarmed 0", "key D0", "camera 200 30")
        Dim said As String = Play("hold 87", "wait 1100")
        Assert.Contains("SET_CHAR_NEVER_TARGETTED(ped#", said)
        Assert.Contains("DRAW_RECT", said)
        ' The camera heading is 200 and the expected heading is 230, so the aim pose turns the
        ' player 30 degrees from the camera.
        Assert.Equal(230.0F, Game.LocalPlayer.Character.Heading)
        Assert.True(Game.LocalPlayer.Character.Animation.isPlaying("fireworks", "anim_aim"))
        Assert.Equal(0.75, Game.LocalPlayer.Character.Animation.CurrentTime, 2)
        said = Play("release 87", "wait 30")
        ' Releasing the aim key must lead to a native call whose last argument is False, which
        ' puts back what aiming changed.
        Assert.Contains(", False)", said)
    End Sub

    <Fact>
    Sub PedsReact_WhenTheySpotThePlayerAiming()
        Begin()
        ' The expected results are read from World.Peds by index in the order the actions added
        ' the peds: index 2 must fight, index 3 must flee and index 4 must keep no task.
        Play("ped Unarmed 2 spots", "ped Knife 0 spots", "ped Unarmed 0 spots", "ped Unarmed 0", "key D0", "camera 0 10", "hold 87", "wait 1100")
        Assert.Equal(1, Game.LocalPlayer.WantedLevel)
        Assert.StartsWith("fight", World.Peds(2).Task.Current)
        Assert.StartsWith("flee", World.Peds(3).Task.Current)
        Assert.Equal("", World.Peds(4).Task.Current)
    End Sub

    <Fact>
    Sub Console_QuestionMark_PrintsTheCommand()
        Begin()
        Assert.Contains("console: Fireworks - Show Fireworks menu", Play("console ?"))
    End Sub
End Class

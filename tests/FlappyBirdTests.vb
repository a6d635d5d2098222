Public Class FlappyBirdTests
    Inherits ScriptDriver

    Private Const Title As String = "Flappy IV - Select mode:"

    <Fact>
    Public Sub AFirstStartWritesEveryDefaultWithEncryptedScores()
        ' Load with no ini text and keepIni False deletes the file first, so the script has to
        ' write every default itself.
        Load()

        Assert.Contains("Flappy Bird script v1.1 by PelriRia and Torvaren", Host.ConsoleLines)
        Dim lines As String() = IO.File.ReadAllLines(IniPath)
        For Each line As String In {"hkShowMenu=k", "hkFlap=Space", "hkGiveUp=G", "XB_ShowMenu=-1", "XB_Flap=16", "XB_GiveUp=17", "sMaskModel=ec_so_light", "mouseSensitive=1"}
            Assert.Contains(line, lines)
        Next
        For Each score As String In {"bestScore_m1", "bestScore_m2", "bestScore_m3"}
            ' A stored best of zero must not be readable as a plain "0" in the file; it equals "0"
            ' only after Decrypt.
            Assert.NotEqual("0", IniValue(score))
            Assert.Equal("0", New SomeNativeCalls().Decrypt(IniValue(score)))
        Next
    End Sub

    <Fact>
    Public Sub Settings_IniKeysAreUsedUnknownOnesFallBackAndMissingOnesAreWritten()
        ' hkShowMenu=M replaces the default k. hkFlap names no key, so flapping falls back to
        ' Space. sMaskModel changes the mask model, and the missing hkGiveUp must be added to the
        ' file.
        Load("[hotkeys]" & vbLf & "hkShowMenu=M" & vbLf & "hkFlap=NoSuchKey" & vbLf & "[general]" & vbLf & "sMaskModel=my_mask")
        ' M opens the menu and Enter picks the first entry; the tick that follows starts the
        ' flight.
        Press(Keys.M, Keys.Enter)
        Ticks(1)

        Assert.NotNull(ObjectOf("my_mask"))
        Dim climb As Single = Flier.Velocity.Z
        Flap()
        Assert.Equal(climb + 10, Flier.Velocity.Z, 2)
        ' The unknown key name stays in the file as written and is not overwritten with the
        ' fallback.
        Assert.Equal("NoSuchKey", IniValue("hkFlap"))
        Assert.Equal("G", IniValue("hkGiveUp"))
    End Sub

    <Fact>
    Public Sub MenuShowsTheModesWrapsClosesAndAnswersCommands()
        Load()
        Press(Keys.K)
        ' Frame returns Host.Texts, which DoPerFrameDrawing clears first, so the list holds only
        ' this frame's texts.
        Dim texts As List(Of String) = Frame()
        For Each text As String In {Title, "One chance", "Time limit", "Free mode", "Give up!", "Hit anything that is not a pedestrian and you lose.", "Best score: 0"}
            Assert.Contains(text, texts)
        Next

        ' Down moves from One chance to Time limit. Two Ups then wrap past the top to Give up!,
        ' and Down wraps from the last entry back to One chance.
        Press(Keys.Down)
        Assert.Contains("The time is your limit, hit pedestrians to increase your time left.", Frame())
        Press(Keys.Up, Keys.Up)
        Assert.Contains("Cancel actual flappy mode.", Frame())
        Press(Keys.Down)
        Assert.Contains("Hit anything that is not a pedestrian and you lose.", Frame())
        ' While the menu is open, the player loses control of the character after one tick.
        Ticks(1)
        Assert.False(Host.Player.CanControlCharacter)

        ' Back closes the menu and returns control. The console command "flappy" and the script
        ' commands mainMenuClose and mainMenuShow open and close it the same way.
        Press(Keys.Back)
        Assert.DoesNotContain(Title, Frame())
        Assert.True(Host.Player.CanControlCharacter)
        script.DoConsoleCommand("flappy")
        Assert.Contains(Title, Frame())
        script.DoScriptCommand(Nothing, "mainMenuClose")
        Assert.DoesNotContain(Title, Frame())
        script.DoScriptCommand(Nothing, "mainMenuShow")
        Assert.Contains(Title, Frame())
    End Sub

    <Fact>
    Public Sub ChoosingAModeStartsAFlightWithTheMaskOn()
        Load()
        ' StartMode(0) opens the menu, presses Enter on One chance, ticks once and returns the
        ' cabinet object.
        StartMode(0)

        Assert.True(OnFlier())
        Dim mask As GTA.Object = ObjectOf("ec_so_light")
        Assert.True(mask.Visible)
        ' The mask must be within 1 unit of the head bone.
        Assert.True(mask.Position.DistanceTo(PlayerPed.GetBonePosition(Bone.Head)) < 1)
        Assert.Contains("Mode: One chance", Frame())

        ' A reloaded script takes the cabinet left in the world instead of adding another.
        script = New FlappyBird()
        StartMode(0)
        ' Load was not called again, so the first cabinet is still in Host.Objects; a second
        ' cabinet would make Assert.Single fail.
        Assert.Single(World.GetAllObjects("cj_fileing_cab_1"))
        Assert.True(OnFlier())
    End Sub

    <Fact>
    Public Sub NoFlightInsideAVehicle()
        Load()
        ' With the player seated in a vehicle, no cabinet may be created, and only the warning is
        ' drawn, not the mode panel.
        PlayerPed.CurrentVehicle = Host.AddVehicle(Vector3.Zero)
        StartMode(0)

        Assert.Null(Flier)
        Dim texts As List(Of String) = Frame()
        Assert.Contains("You can't do this inside a vehicle...", texts)
        Assert.DoesNotContain("Mode: One chance", texts)
    End Sub

    <Fact>
    Public Sub FlapsAreLimitedTheMouseSteersAndTheCameraFollows()
        Load()
        Dim flier As GTA.Object = StartMode(2)
        Dim climb As Single = flier.Velocity.Z
        Flap()
        Assert.Equal(climb + 10, flier.Velocity.Z, 2)
        ' Flap moved timeWaitFlapAgain a second back, but this immediate second Space falls inside
        ' the new wait and must leave the climb unchanged.
        Press(Keys.Space)
        Assert.Equal(climb + 10, flier.Velocity.Z, 2)

        Dim heading As Single = flier.Rotation.Z
        ' With the default mouseSensitive=1, 10 pixels of sideways movement must lower the heading
        ' by 5 degrees in one tick.
        Host.MouseMovement = New Point(10, 0)
        Ticks(1)
        Assert.Equal(heading - 5, flier.Rotation.Z, 2)
        Assert.NotSame(Host.GameCamera, Game.CurrentCamera)
        ' The script camera must follow the player at a distance of about 8 units, checked to one
        ' decimal place.
        Assert.Equal(8, Game.CurrentCamera.Position.DistanceTo(PlayerPed.Position), 1)
        Assert.Contains(Host.NativeLog, Function(l) l.StartsWith("SET_CHAR_ANIM_CURRENT_TIME"))
    End Sub

    <Fact>
    Public Sub PadButtonAFlapsAndTheLeftStickSteers()
        Load()
        Dim flier As GTA.Object = StartMode(2)
        ' This clears the flap wait as Flap does, but here the flap must come from pad button A
        ' instead of Space.
        SetField("timeWaitFlapAgain", Now.AddSeconds(-1))
        Dim climb As Single = flier.Velocity.Z, heading As Single = flier.Rotation.Z
        Host.PadInUse = True
        Host.PadButtons.Add(New XControls().BUTTON_A)
        ' A left stick at 100 on X must lower the heading by 2 degrees in one tick.
        Host.LeftStick = New Point(100, 0)
        Ticks(1)

        Assert.True(flier.Velocity.Z > climb + 9)
        Assert.Equal(heading - 2, flier.Rotation.Z, 2)
    End Sub

    <Fact>
    Public Sub HittingACopScoresItsBonusTakesItsMoneyAndHeals()
        Load()
        Dim cop As Ped = Host.AddPed(New Vector3(0, 40, 0), PedType.Cop)
        cop.Money = 30
        PlayerPed.Health = 50
        StartMode(0)
        ' HitWith puts the cop 1 unit below the cabinet and ticks; the extra tick here lets the
        ' script act on the recorded touch.
        HitWith(cop)
        Ticks(1)

        Dim texts As List(Of String) = Frame()
        ' A cop hit is worth 2: one point for the hit plus the one-point cop bonus.
        Assert.Contains("Score: 2", texts)
        Assert.Contains("+1 Cop bonus", texts)
        Assert.Contains(Host.NativeLog, Function(l) l.StartsWith("draw_sprite"))
        Assert.Contains(Host.NativeLog, Function(l) l.StartsWith("TRIGGER_PTFX bang_blood"))
        ' The cop's 30 money moves to the player, and the player's health rises from 50 to 60.
        Assert.Equal(30, Host.Player.Money)
        Assert.Equal(0, cop.Money)
        Assert.True(cop.isRagdoll)
        Assert.Equal(60, PlayerPed.Health)
        Assert.True(OnFlier())
    End Sub

    <Fact>
    Public Sub ScoringAddsTheFallSpeedAndComboBonuses()
        Load()
        Dim first As Ped = Host.AddPed(New Vector3(0, 40, 0), PedType.Civilian)
        Dim second As Ped = Host.AddPed(New Vector3(5, 40, 0), PedType.Civilian)
        StartMode(2)
        HitWith(first)
        Assert.Contains("Score: 1", Frame())

        ' After 15 ticks, a fall speed of -25 makes the second hit worth 1 + 1 fall speed bonus +
        ' 2 combo bonus = 4, so the score goes from 1 to 5.
        Ticks(15)
        Flier.Velocity = New Vector3(0, 0, -25)
        Ticks(1)
        HitWith(second)
        Dim texts As List(Of String) = Frame()
        Assert.Contains("Score: 5", texts)
        Assert.Contains("+1 Fall speed bonus +2 Combo bonus", texts)
    End Sub

    <Fact>
    Public Sub ACrashOnACarDamagesItAndEndsOneChance()
        Load()
        StartMode(0)
        ' The car is placed just under the cabinet. In One chance the crash must leave the car
        ' below 1000 health and throw the player off as a ragdoll, and the next tick ends the mode
        ' while its panel stays drawn.
        Dim car As Vehicle = Host.AddVehicle(Flier.Position - New Vector3(0, 0, 1))
        Ticks(1)

        Assert.True(car.Health < 1000)
        Assert.False(OnFlier())
        Assert.True(PlayerPed.isRagdoll)
        Ticks(1)
        Assert.False(CBool(GetField("bFlappyModeOn")))
        Assert.Contains("Mode: One chance", Frame())
    End Sub

    <Fact>
    Public Sub FreeModeGoesOnWithAFlapOnceThePlayerIsUp()
        Load()
        ' Falling at 200 downwards throws the player off the cabinet on the next tick.
        StartMode(2).Velocity = New Vector3(0, 0, -200)
        Ticks(1)
        Assert.False(OnFlier())

        ' Holding Space does nothing while the ped's ragdollUntil is still ahead; once it is set
        ' to now, the next tick puts the player back on.
        Host.KeysDown.Add(Keys.Space)
        Ticks(2)
        Assert.False(OnFlier())
        SetField("ragdollUntil", Now, PlayerPed)
        Ticks(1)
        Assert.True(OnFlier())
    End Sub

    <Fact>
    Public Sub TimeLimitCountsDownFromTheLastHitAndEndsTheRun()
        Load()
        Dim ped As Ped = Host.AddPed(New Vector3(0, 40, 0), PedType.Civilian)
        StartMode(1)
        ' timeLimit 11 seconds in the past leaves 4 of the 15 seconds, and the countdown sound is
        ' played.
        SetField("timeLimit", Now.AddSeconds(-11))
        Ticks(1)
        Assert.Contains("Time left: 4", Frame())
        Assert.Contains(Host.NativeLog, Function(l) l.Contains("frontend_other_countdown_mt_tickwrap"))

        ' A hit resets the count to 15. Moving timeLimit 16 seconds back then ends the run and
        ' keeps the score of 1.
        HitWith(ped)
        Ticks(1)
        Assert.Contains("Time left: 15", Frame())
        SetField("timeLimit", Now.AddSeconds(-16))
        Ticks(1)
        Assert.False(CBool(GetField("bFlappyModeOn")))
        Assert.Contains("Score: 1", Frame())
    End Sub

    <Fact>
    Public Sub TheSecondCopHitArmsCopsOnceAndTheirRocketEndsTheFlight()
        Load()
        Dim first As Ped = Host.AddPed(New Vector3(0, 40, 0), PedType.Cop)
        Dim second As Ped = Host.AddPed(New Vector3(5, 40, 0), PedType.Cop)
        Dim near As Ped = Host.AddPed(New Vector3(15, 0, 0), PedType.Cop)
        Dim far As Ped = Host.AddPed(New Vector3(0, -30, 0), PedType.Cop)
        StartMode(2)
        HitWith(first)
        Ticks(15)
        ' The first cop hit leaves the wanted level at 0; the second raises it to 2 and fills
        ' specialCops with 3 cops.
        Assert.Equal(0, Host.WantedLevel)
        HitWith(second)

        Assert.Equal(2, Host.WantedLevel)
        Dim cops As IList = DirectCast(GetField("specialCops"), IList)
        Assert.Equal(3, cops.Count)
        Ticks(15)
        For Each cop As Object In cops
            ' The rocket timers of every armed cop and the retask timer are set in the past, and
            ' the cabinet is stopped. On the next tick the near cop must flee, the far cop must
            ' fire one rocket (100 ammo down to 99) and the player must fall off, yet the mode
            ' stays on.
            SetField("timeSinceLastRocketShoot", Now.AddSeconds(-10), cop)
        Next
        SetField("timeRetaskSpecialCops", Now.AddSeconds(-2))
        Flier.Velocity = Vector3.Zero
        Ticks(1)

        Assert.True(Native.Function.Call(Of Boolean)("IS_PED_FLEEING", near))
        Assert.Equal(99, far.Weapons.RocketLauncher.Ammo)
        Assert.False(OnFlier())
        Assert.True(CBool(GetField("bFlappyModeOn")))
    End Sub

    <Fact>
    Public Sub FreeModeFlapsFrom75ScareArmAndMakeNearPedsDive()
        Load()
        Dim nearPed As Ped = Host.AddPed(New Vector3(2, 2, 0), PedType.Civilian)
        Dim farPed As Ped = Host.AddPed(New Vector3(0, 25, 0), PedType.Civilian)
        StartMode(2)
        ' At a score of 75, a Free mode flap must make the ped 25 units away flee with 100 rockets
        ' and fill specialCops with 2. A second flap must make the ped 2 units away, but not the
        ' far one, play an ev_dives avoid animation.
        SetField("actualScore", 75)
        Flap()

        Assert.True(Native.Function.Call(Of Boolean)("IS_PED_FLEEING", farPed))
        Assert.Equal(100, farPed.Weapons.RocketLauncher.Ammo)
        Assert.Equal(2, DirectCast(GetField("specialCops"), IList).Count)
        Flap()
        Dim dives As String() = {"avoid_lb", "avoid_rb", "avoid_fl", "avoid_bl"}
        Assert.Contains(dives, Function(d) nearPed.Animation.isPlaying(New AnimationSet("ev_dives"), d))
        Assert.DoesNotContain(dives, Function(d) farPed.Animation.isPlaying(New AnimationSet("ev_dives"), d))
    End Sub

    <Fact>
    Public Sub ANewBestIsSavedEncryptedAndReadBackAtTheNextStart()
        Load()
        Dim ped As Ped = Host.AddPed(New Vector3(0, 40, 0), PedType.Civilian)
        StartMode(0)
        HitWith(ped)
        Ticks(15)
        ' A fall at 500 after one hit ends One chance with a score of 1, which becomes the best.
        ' The file must hold that best as something other than a plain "1", and a reload with
        ' keepIni must show it in the menu.
        Flier.Velocity = New Vector3(0, 0, -500)
        Ticks(2)

        Dim texts As List(Of String) = Frame()
        Assert.Contains("Score: 1", texts)
        Assert.Contains("Best score: 1", texts)
        Assert.NotEqual("1", IniValue("bestScore_m1"))
        Load(keepIni:=True)
        Press(Keys.K)
        Assert.Contains("Best score: 1", Frame())
    End Sub

    <Fact>
    Public Sub RetryWaitsOneAndAHalfSecondsThenSpaceRestartsAndGGivesUp()
        Load()
        StartMode(0).Velocity = New Vector3(0, 0, -200)
        ' After the crash, holding Space does not restart while timeSinceLastTry is recent; moving
        ' it 2 seconds back passes the wait, and the next tick restarts the flight.
        Ticks(2)
        Host.KeysDown.Add(Keys.Space)
        Ticks(1)
        Assert.False(OnFlier())
        SetField("timeSinceLastTry", Now.AddSeconds(-2))
        Ticks(1)
        Assert.True(OnFlier())

        ' For the second crash, Space is released and G is held once the wait is over, so the run
        ' is given up and the panel is no longer drawn.
        Host.KeysDown.Clear()
        Flier.Velocity = New Vector3(0, 0, -200)
        Ticks(2)
        SetField("timeSinceLastTry", Now.AddSeconds(-2))
        Host.KeysDown.Add(Keys.G)
        Ticks(1)
        Assert.DoesNotContain("Mode: One chance", Frame())
    End Sub

    <Fact>
    Public Sub DeathEndsTheRunAndARespawnClearsThePanel()
        Load()
        StartMode(2)
        ' Health -1 counts as death: two ticks end the mode while its panel stays drawn, and
        ' health back at 100 clears the panel.
        PlayerPed.Health = -1
        Ticks(2)
        Assert.False(CBool(GetField("bFlappyModeOn")))
        Assert.Contains("Mode: Free mode", Frame())

        PlayerPed.Health = 100
        Ticks(1)
        Assert.DoesNotContain("Mode: Free mode", Frame())
    End Sub

    <Fact>
    Public Sub GiveUpFromTheMenuDropsThePlayer()
        Load()
        Dim flier As GTA.Object = StartMode(0)
        Ticks(2)
        ' K opens the menu, Up wraps to Give up! and Enter chooses it. The player leaves the
        ' cabinet, the mask is hidden, the game camera returns, and the ped keeps the cabinet's
        ' vertical speed less 0.5.
        Press(Keys.K, Keys.Up, Keys.Enter)

        Assert.False(OnFlier())
        Assert.False(ObjectOf("ec_so_light").Visible)
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        Assert.Equal(flier.Velocity.Z - 0.5, PlayerPed.Velocity.Z, 3)
        Assert.DoesNotContain("Mode: One chance", Frame())
    End Sub

    <Fact>
    Public Sub TheBoxShowsEachModesBestAndOnlyTimeLimitShowsTheTimeLeft()
        Dim natives As New SomeNativeCalls
        ' Each mode keeps its own encrypted best in bestScore_m1 to bestScore_m3, and the box must
        ' show the best of the chosen mode: 4 for Time limit and 5 for Free mode.
        Dim ini As String = "[general]" & vbLf & "bestScore_m1=" & natives.Encrypt("3") & vbLf & "bestScore_m2=" & natives.Encrypt("4") & vbLf & "bestScore_m3=" & natives.Encrypt("5")
        Load(ini)
        StartMode(1)
        Dim texts As List(Of String) = Frame()
        For Each text As String In {"Mode: Time limit", "Score: 0", "Best score: 4", "Time left: 15"}
            Assert.Contains(text, texts)
        Next

        Load(ini)
        StartMode(2)
        texts = Frame()
        Assert.Contains("Best score: 5", texts)
        ' Of the modes checked here, only Time limit draws a time-left line.
        Assert.DoesNotContain(texts, Function(t) t.StartsWith("Time left"))
    End Sub
End Class

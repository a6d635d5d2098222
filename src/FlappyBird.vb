' Turns the player into a steerable flying bird. The character is attached to an invisible physics
' object that is pushed forward every tick and lifted by a flap key. Ramming pedestrians scores
' points, and hitting anything else crashes the flight. The hotkey, the console command and the
' bound script commands all open the mode menu through showMenu, and choosing a mode calls
' startFlappyMode. general_tick then steers the object, drives the camera and animation, and calls
' collisionTick, which either scores a hit and keeps flying or ends the flight by clearing
' bFlappyOK. cancelFlappyMode tears the session down, showScore saves the best score for the mode
' and opens a retry screen, and GraphicsEventHandler draws everything from the fields the tick
' code sets.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

Public Class FlappyBird
    Inherits Script

    ''' <summary>
    ''' Shared so that the tSpecialCop field initializer can use it. It is seeded from the current
    ''' millisecond, so the seed only ranges over 0 to 999.
    ''' </summary>
    Private Shared TRandom As New Random(Now.Millisecond)
    Shared myNative As New SomeNativeCalls
    Shared myControl As New XControls
    Shared DisplayMessage As New SomeNativeCalls.TDisplayMsg

    ''' <summary>
    ''' Every handler checks this gate first, and the constructor sets it before any setup runs.
    ''' </summary>
    Private bModOK As Boolean = False
    ''' <summary>
    ''' True while a session runs, from the end of startFlappyMode until cancelFlappyMode. In
    ''' time-limit and free mode it stays True across crashes so the player can relaunch.
    ''' </summary>
    Private bFlappyModeOn As Boolean = False
    ''' <summary>
    ''' True only while the player is actually airborne. collisionTick clears it on a crash but
    ''' leaves bFlappyModeOn set, which is how general_tick tells flying apart from down and waiting
    ''' to relaunch.
    ''' </summary>
    Private bFlappyOK As Boolean = False
    Private soundFlap, soundFail, soundWoof, soundPlin As SomeNativeCalls.NIBSoundPlayer
    ''' <summary>
    ''' Holds the countdown second whose tick sound last played. Comparing it with sTimeLeft makes
    ''' each of the final seconds tick only once.
    ''' </summary>
    Private lastTickNumber As String = ""
    ''' <summary>
    ''' Invisible physics body that carries the player. All steering forces act on it, and it is
    ''' reused between flights instead of being recreated.
    ''' </summary>
    Private flappyObject As GTA.Object = Nothing
    ''' <summary>
    ''' Chase camera. general_tick creates it on first need and attaches it 8 units behind the
    ''' player.
    ''' </summary>
    Private camAux As Camera
    Shared OH As ObjectsHandler

    ''' <summary>
    ''' Handle of the hud texture dictionary, -1 until loaded. iconTexture is looked up only when
    ''' this handle is positive.
    ''' </summary>
    Private hudTXD As Integer = -1
    Private iconTexture As Integer = -1
    ''' <summary>
    ''' Scale of the hit sprite and score popup. A hit sets it to 1.0 and each tick takes 0.075 off,
    ''' so the popup lasts about 14 ticks.
    ''' </summary>
    Private iconSize As Double = 1.0
    ''' <summary>
    ''' Scale of the bonus text. It stays at 1.0 for 750 ms after timeKeepBonus, then bFadeBonus is
    ''' set and it shrinks by 0.095 per tick, about 11 ticks.
    ''' </summary>
    Private bonusSize As Double = 1.0
    Private timeKeepBonus As Date = Now
    Private bFadeBonus As Boolean = False

    Private sMaskModel As String
    Private mask As GTA.Object = Nothing
    ''' <summary>
    ''' Multiplier on horizontal mouse or stick movement when turning, read from the settings file.
    ''' </summary>
    Private mouseSensitive As Double = 1.0
    ''' <summary>
    ''' Alive state from the previous tick. A change from dead to alive cancels any session.
    ''' </summary>
    Private bWasAlive As Boolean = True

    Private animSetDive As New AnimationSet("ev_dives")
    ''' <summary>
    ''' Filled with four dive clip names on the first flap in free mode. The count check in
    ''' fakeKeyDown needs it to hold exactly four.
    ''' </summary>
    Private animsDive As New List(Of String)

    Private hkShowMenu, hkFlap, hkGiveUp As Keys
    Private XB_ShowMenu, XB_Flap, XB_GiveUp As Single

    Private timeLimit As Date = Now
    ''' <summary>
    ''' Best scores for modes 0, 1 and 2. They are stored encrypted in the settings file under
    ''' "general".
    ''' </summary>
    Private bestScore_m1, bestScore_m2, bestScore_m3 As Integer
    Private actualScore As Integer
    ''' <summary>
    ''' Time of the last accepted flap. Flaps within 100 ms of it are ignored.
    ''' </summary>
    Private timeWaitFlapAgain As Date = Now
    ''' <summary>
    ''' Same value as the menu index: 0 is one chance, 1 is time limit and 2 is free mode.
    ''' </summary>
    Private flappyMode As Int16 = 0
    Private sFlappyMode As String = ""
    ''' <summary>
    ''' Score thresholds for free mode. Reaching each one makes flapping scare more peds. The bonus
    ''' text announces a level only when the score lands exactly on the threshold.
    ''' </summary>
    Private difficult_1 = 25, _
            difficult_2 = 50, _
            difficult_3 = 75

    ''' <summary>
    ''' Weight of the downward pull. A flap sets it to 0 and each flying tick adds 0.05, so the full
    ''' pull returns after about 20 ticks.
    ''' </summary>
    Private downForce As Double = 1.0

    ''' <summary>
    ''' Accumulated heading in degrees. It starts from the game camera's heading and changes with
    ''' mouse or stick X each tick.
    ''' </summary>
    Private zRotation As Double

    Private animSetFlyIdle As New AnimationSet("climb_std")
    Private animFlyIdle As String = "fall_fall"
    ''' <summary>
    ''' Position within the flying clip. It idles between 0.9 and 1.0, and a flap sets it to 0 so
    ''' the clip plays from the start.
    ''' </summary>
    Private animTime As Double = 1.0
    ''' <summary>
    ''' Step size for the idle sway. Its sign flips whenever animTime leaves the range 0.9 to 1.0.
    ''' </summary>
    Private animTimeCoef As Double = 0.005
    ''' <summary>
    ''' While this is set, animTime advances 0.1 per tick until it passes 0.9. From 0 that takes
    ''' about 10 ticks and plays the flap motion once.
    ''' </summary>
    Private bFinishAnim As Boolean = False
    ''' <summary>
    ''' Object velocity from the last tick without a collision, so on a crash it still holds the
    ''' speed before impact. It feeds the fall-speed bonus, the car damage and the throw of the
    ''' player.
    ''' </summary>
    Private lastVelocity As Vector3

    ''' <summary>
    ''' Set by a ped hit. general_tick then rolls the object 30 degrees per tick and skips normal
    ''' steering until the spin ends.
    ''' </summary>
    Private bSpinObject As Boolean = False
    Private spinValue As Double = 0.0

    ''' <summary>
    ''' Combo flag. Each flap sets it and each hit or crash clears it, so a hit with no flap since
    ''' the last hit earns the +2 combo bonus. startFlappyMode sets it, so the first hit never
    ''' counts as a combo.
    ''' </summary>
    Private bPressedFlap As Boolean = True
    ''' <summary>
    ''' Whole seconds left in time-limit mode. It is kept as a string and compared with numbers
    ''' through late binding.
    ''' </summary>
    Private sTimeLeft As String = ""
    ''' <summary>
    ''' When set, general_tick plays a second plin sound 200 ms after timePlayPlinSoundAgain to mark
    ''' a bonus.
    ''' </summary>
    Private bPlayPlinSoundAgain As Boolean = False
    Private timePlayPlinSoundAgain As Date = Now
    Private timerReloadVictimsList As Date = Now
    Private bUsingController As Boolean = False

    Private Class tVictim
        Public victim As Ped = Nothing
        Public timeOfLife As Date
        Sub New(ByVal p As Ped)
            victim = p
            timeOfLife = Now
        End Sub
    End Class
    Private tmpVictim As tVictim

    ''' <summary>
    ''' True while the score screen is shown. general_tick then waits for the retry or give-up
    ''' input.
    ''' </summary>
    Private bDrawScore As Boolean = False
    ''' <summary>
    ''' Start of the current flight or of the score screen. The score screen ignores input during
    ''' its first 1500 ms.
    ''' </summary>
    Private timeSinceLastTry As Date = Now

    ''' <summary>
    ''' Cop armed with a rocket launcher. specialCopsTick makes it fire at the flying object
    ''' whenever its own random interval has passed.
    ''' </summary>
    Private Class tSpecialCop
        Public cop As Ped
        Public timeSinceLastRocketShoot As Date
        ''' <summary>
        ''' Milliseconds between rocket shots, from 3000 to 4999, because Random.Next excludes its
        ''' upper bound.
        ''' </summary>
        Public timeForNextShoot As Int16 = TRandom.Next(3000, 5000)

        Sub New(ByVal p As Ped)
            cop = p
            timeSinceLastRocketShoot = Now
        End Sub
    End Class
    ''' <summary>
    ''' Each armed cop is added once, by the code that arms it.
    ''' </summary>
    Shared specialCops As New List(Of tSpecialCop)
    ''' <summary>
    ''' Cop hit counter, capped at 6. Once it is above 1 it becomes the wanted level to raise to.
    ''' </summary>
    Dim copsCont As Int16 = 0
    ''' <summary>
    ''' Peds already hit, so each ped scores only once. Beyond 100 entries the oldest are dropped.
    ''' </summary>
    Dim affectedPedsList As New List(Of Ped)

    Private timeRetaskSpecialCops As Date = Now

    Private mMenu As Menuz

    ''' <summary>
    ''' Hit position as screen fractions from 0 to 1, for draw_sprite. tmpEffectPosAux keeps the
    ''' pixel position for the score text.
    ''' </summary>
    Private tmpEffectPos As Vector2
    Private tmpEffectPosAux As Vector2
    Private tmpEffectPed As Ped = Nothing
    Private bDrawEffect As Boolean = False

    ''' <summary>
    ''' Bottom band for the bonus text, 75 px high and the full screen width.
    ''' </summary>
    Private bonusPosY As Double
    Private bonusWidth As Double

    Private mainFont As New GTA.Font(20, FontScaling.Pixel)
    Private scoreFont As New GTA.Font(100, FontScaling.Pixel)
    Private bonusFont As New GTA.Font(100, FontScaling.Pixel)

    ''' <summary>
    ''' Top-left anchor of the in-flight HUD box. It sits at 30 % of screen height while the menu is
    ''' open and at 10 % otherwise.
    ''' </summary>
    Private displayPos As Vector2
    Private displayScorePos As Vector2

    ''' <summary>
    ''' Strength of the HUD flash. A hit sets it to 1.0 and each tick lowers it by 0.1. The box's
    ''' red channel is 200 times this value.
    ''' </summary>
    Private scoreEffect As Double = 0.0
    Private sBonusMsg As String

    Sub New()
        ' The script ticks every 10 ms. The force ramps, spins and fades in this class are all
        ' counted in these ticks.
        Interval = 10
        Wait(500)

        bModOK = True

        myNative = New SomeNativeCalls

        If Not bModOK Then
            msg(myNative.scriptName & ": You can't use this script in this kind of MP mode, only in party mode.", 3000)
            Game.Console.Print(myNative.scriptName & ": You can't use this script in multiplayer because this is considered cheating.")
        Else
            ' Sound files load from a folder relative to the game directory.
            Dim path As String = ".\scripts\flappy bird files\flap.wav"
            soundFlap = New SomeNativeCalls.NIBSoundPlayer(path, "flap")

            path = ".\scripts\flappy bird files\fail_hit.wav"
            soundFail = New SomeNativeCalls.NIBSoundPlayer(path, "fail")

            path = ".\scripts\flappy bird files\woof.wav"
            soundWoof = New SomeNativeCalls.NIBSoundPlayer(path, "woof")

            path = ".\scripts\flappy bird files\plin.wav"
            soundPlin = New SomeNativeCalls.NIBSoundPlayer(path, "plin")

            'load texture dictionary & sprites
            hudTXD = Native.Function.Call(Of Integer)("load_txd", "hud")

            If hudTXD > 0 Then
                iconTexture = Native.Function.Call(Of Integer)("GET_TEXTURE", hudTXD, "watermark_rockstar")
            End If

            'Initialize the game menu
            mMenu = New Menuz("Flappy IV - Select mode:", Player)
            ' Items 0 to 2 select a mode by their index. Item 3, the last one, is treated as give
            ' up in keyDown.
            mMenu.full_descriptionPos = Menuz.descrPosition.bottom

            mMenu.addItem("0", "One chance", "", "", "", Nothing)
            mMenu.addItem("1", "Time limit", "", "", "", Nothing)
            mMenu.addItem("2", "Free mode", "", "", "", Nothing)
            mMenu.addItem("3", "Give up!", "", "", "", Nothing)

            mMenu.findItem("0").description_full.Add("Hit anything that is not a pedestrian and you lose. (Best score: " & bestScore_m1 & ")")
            mMenu.findItem("1").description_full.Add("The time is your limit, hit pedestrians to increase your time left. (Best score: " & bestScore_m2 & ")")
            mMenu.findItem("2").description_full.Add("Death is the limit. (Best score: " & bestScore_m3 & ")")
            mMenu.findItem("3").description_full.Add("Cancel actual flappy mode.")

            mMenu.textSelBackColor = Color.FromArgb(255, 0, 200, 255)
            mMenu.textSelColor = Color.FromArgb(255, 0, 200, 255)
            mMenu.textShadowColor = Color.FromArgb(255, 0, 200, 255)
            mMenu.textBorderColor = Color.FromArgb(255, 0, 150, 150)
            mMenu.useBorderInsteadOfShadow(True)

            ' Menu layout is scaled by the screen's width and height factors.
            mMenu.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())

            ' These script commands let other scripts open and close the menu.
            BindScriptCommand("mainMenuShow", AddressOf mainMenuShow)
            BindScriptCommand("mainMenuClose", AddressOf mainMenuClose)

            ' Hotkeys come from the "hotkeys" section of the settings file. K, Space and G are the
            ' fallbacks.
            hkShowMenu = Helper.StringToKey(myNative.settingsGetString("hkShowMenu", "hotkeys", "k"), Keys.K)
            hkFlap = Helper.StringToKey(myNative.settingsGetString("hkFlap", "hotkeys", "Space"), Keys.Space)
            hkGiveUp = Helper.StringToKey(myNative.settingsGetString("hkGiveUp", "hotkeys", "G"), Keys.G)

            ' Controller button codes. The menu button defaults to -1, and flap and give up
            ' default to the A and B buttons.
            XB_ShowMenu = myNative.settingsGetString("XB_ShowMenu", "hotkeys", -1)
            XB_Flap = myNative.settingsGetString("XB_Flap", "hotkeys", myControl.BUTTON_A)
            XB_GiveUp = myNative.settingsGetString("XB_GiveUp", "hotkeys", myControl.BUTTON_B)

            ' Stored scores are encrypted text, and a missing entry defaults to an encrypted "0".
            bestScore_m1 = myNative.Decrypt(myNative.settingsGetString("bestScore_m1", "general", myNative.Encrypt("0")))
            bestScore_m2 = myNative.Decrypt(myNative.settingsGetString("bestScore_m2", "general", myNative.Encrypt("0")))
            bestScore_m3 = myNative.Decrypt(myNative.settingsGetString("bestScore_m3", "general", myNative.Encrypt("0")))

            ' The HUD sits at 9 % of screen width and 10 % of height, while the score screen is
            ' centred.
            displayPos.X = Game.Resolution.Width * 0.09
            displayPos.Y = Game.Resolution.Height * 0.1

            displayScorePos.X = Game.Resolution.Width * 0.5
            displayScorePos.Y = Game.Resolution.Height * 0.5

            sMaskModel = myNative.settingsGetString("sMaskModel", "general", "ec_so_light")
            mouseSensitive = myNative.settingsGetString("mouseSensitive", "general", "1")

            Settings.Save()

            Game.Console.Print("Flappy Bird script v1.1 by PelriRia and Torvaren")
        End If
    End Sub

    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As GTA.ObjectCollection)
        showMenu()
    End Sub

    ''' <summary>
    ''' Restores the HUD's normal height before hiding the menu, as every path that closes the menu
    ''' here does.
    ''' </summary>
    Private Sub mainMenuClose(ByVal sender As Script, ByVal Parameter As GTA.ObjectCollection)
        displayPos.Y = Game.Resolution.Height * 0.1
        mMenu.Hide()
    End Sub

    ''' <summary>
    ''' Shared so callers without an instance can post messages. DisplayMessage.Tick in
    ''' GraphicsEventHandler draws the text.
    ''' </summary>
    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    ''' <summary>
    ''' Ends the flight or session. It frees the player from the object, parks the object and mask,
    ''' hands the camera back and clears both flight flags. It also runs with no session active, for
    ''' example on respawn, and each step checks that its object exists first.
    ''' </summary>
    Private Sub cancelFlappyMode()
        Dim localVelocity As Vector3
        If Exists(flappyObject) Then
            If Native.Function.Call(Of Boolean)("IS_PED_ATTACHED_TO_OBJECT", Player.Character, flappyObject) Then
                Player.Character.Detach()
            End If

            ' Keeps the object's speed so the player carries on moving at it after release. It
            ' stays zero when the object no longer exists.
            localVelocity = flappyObject.Velocity
            flappyObject.Collision = False
            flappyObject.FreezePosition = True
        End If

        If Exists(mask) Then
            mask.Visible = False
            mask.Collision = False
            mask.Detach()
            mask.FreezePosition = True
        End If

        If Exists(camAux) Then
            camAux.Deactivate()
        End If

        ' If the flying clip is still playing, it is restarted at speed 2 so it runs out.
        ' Otherwise it would stay nearly stopped at the speed general_tick sets.
        If Player.Character.Animation.isPlaying(animSetFlyIdle, animFlyIdle) Then
            Player.Character.Animation.Play(animSetFlyIdle, animFlyIdle, 8)
            myNative.setAnimSpeed(Player.Character, animSetFlyIdle.Name, animFlyIdle, 2)
        End If

        If bFlappyModeOn Then
            ' When the player is more than 5 units above the ground, they scream and ragdoll is
            ' allowed so the fall plays out.
            If Player.Character.Position.DistanceTo(Player.Character.Position.ToGround) > 5.0F Then
                Native.Function.Call("HIGH_FALL_SCREAM", Player.Character)
                Player.Character.PreventRagdoll = False
            End If

            soundWoof.play(True)
        End If

        ' Adds a small downward push of 0.5 to the object's last velocity.
        Player.Character.Velocity = localVelocity + Vector3.WorldDown * 0.5F

        ' Clearing both flags stops general_tick's flight branch and its relaunch branch.
        bFlappyModeOn = False
        bFlappyOK = False
    End Sub

    ''' <summary>
    ''' Rebuilds the descriptions on every opening so the best scores shown are current. It also
    ''' lowers the HUD to 30 % of the height while the menu is up.
    ''' </summary>
    Private Sub showMenu()
        displayPos.Y = Game.Resolution.Height * 0.3

        mMenu.findItem("0").description_full.Clear()
        mMenu.findItem("0").description_full.Add("Hit anything that is not a pedestrian and you lose.")
        mMenu.findItem("0").description_full.Add("Best score: " & bestScore_m1)

        mMenu.findItem("1").description_full.Clear()
        mMenu.findItem("1").description_full.Add("The time is your limit, hit pedestrians to increase your time left.")
        mMenu.findItem("1").description_full.Add("Best score: " & bestScore_m2)

        mMenu.findItem("2").description_full.Clear()
        mMenu.findItem("2").description_full.Add("Only death can stop you.")
        mMenu.findItem("2").description_full.Add("Best score: " & bestScore_m3)

        mMenu.Show()
    End Sub

    ''' <summary>
    ''' The menu hotkey opens the menu while the player is alive. Otherwise an open menu gets the
    ''' key first, and during a session the key also goes to fakeKeyDown, so the flap key works even
    ''' with the menu open.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Not bModOK Then Exit Sub

        If e.Key = hkShowMenu AndAlso Player.Character.Health >= 0 Then
            bDrawScore = False
            showMenu()
        Else
            If mMenu.bMenuON Then
                ' Health below zero means dead here and in general_tick. A dead player's menu
                ' closes without acting.
                If Player.Character.Health < 0 Then
                    displayPos.Y = Game.Resolution.Height * 0.1
                    mMenu.Hide()

                    Exit Sub
                End If

                ' When keydown returns True, the current index is taken as the chosen item.
                If mMenu.keydown(e.Key) Then
                    ' The last item means give up, so the session ends without a new one starting.
                    If mMenu.index = mMenu.items.Count - 1 OrElse Player.Character.Health < 0 Then
                        cancelFlappyMode()
                        displayPos.Y = Game.Resolution.Height * 0.1
                        mMenu.Hide()

                        Exit Sub
                    End If

                    displayPos.Y = Game.Resolution.Height * 0.1
                    mMenu.Hide()

                    ' When switching modes mid-session, the old flight is cancelled and the code
                    ' waits a second before the new one starts.
                    If bFlappyModeOn Then
                        cancelFlappyMode()
                        myNative.waitEx(1000)
                    End If

                    flappyMode = mMenu.index

                    If flappyMode = 0 Then
                        sFlappyMode = "One chance"
                    ElseIf flappyMode = 1 Then
                        sFlappyMode = "Time limit"
                    ElseIf flappyMode = 2 Then
                        sFlappyMode = "Free mode"
                    End If

                    ' Passing True resets the score, the timer, the cop counter and the armed
                    ' cops.
                    startFlappyMode(True)
                ElseIf e.Key = Keys.Back Then
                    displayPos.Y = Game.Resolution.Height * 0.1
                    mMenu.Hide()
                End If
            End If

            If bFlappyModeOn Then fakeKeyDown(e.Key)
        End If
    End Sub

    ''' <summary>
    ''' Flap logic shared by the keyboard key and the controller button, which general_tick forwards
    ''' as hkFlap. It acts only while the player is flying.
    ''' </summary>
    Private Sub fakeKeyDown(ByVal key As Keys)
        If key = hkFlap AndAlso bFlappyOK Then
            ' Flaps within 100 ms of the last accepted one are dropped, so key repeats can't stack
            ' impulses.
            If Now.Subtract(timeWaitFlapAgain).TotalMilliseconds > 100 Then
                timeWaitFlapAgain = Now
                ' A flap removes the downward pull for a while (see downForce) and gives an upward
                ' impulse of 10.
                downForce = 0
                flappyObject.ApplyForce(Vector3.WorldUp * 10)
                soundFlap.play(True)
                bFinishAnim = True
                ' Restarts the clip from its beginning, and general_tick then plays it forward
                ' once.
                animTime = 0.0
                bPressedFlap = True

                ' Free mode only: the higher the score, the wider and stronger the area of peds
                ' each flap scares.
                If flappyMode = 2 Then
                    ' The bands are checked from the top, so only one applies. At a score of 80
                    ' the 75 band runs, and the 25 band's copsCont = 3 does not.
                    If actualScore >= difficult_3 Then
                        ' At 75 and above, peds within 30 units of the ground point are scared.
                        ' Every unlisted ped there is also armed with a rifle and a rocket
                        ' launcher and added as a special cop, so specialCopsTick starts them
                        ' firing.
                        myNative.scarePeds(flappyObject.Position.ToGround, 30.0, 6)

                        ' Generate special cops
                        For Each p As Ped In World.GetPeds(flappyObject.Position.ToGround, 30.0F)
                            If Exists(p) AndAlso p <> Player.Character AndAlso Not Exists(findSpecialCop(p)) Then
                                p.Weapons.RemoveAll()
                                p.Weapons.AssaultRifle_M4.Ammo = 100
                                p.Weapons.RocketLauncher.Ammo = 100
                                p.Weapons.RocketLauncher.Select()
                                p.Accuracy = 100
                                specialCops.Add(New tSpecialCop(p))
                            End If
                        Next
                    ElseIf actualScore >= difficult_2 Then
                        myNative.scarePeds(flappyObject.Position.ToGround, 20.0, 3)
                    ElseIf actualScore >= difficult_1 Then
                        myNative.scarePeds(flappyObject.Position.ToGround, 10.0, 0)

                        'more chance to smash cops
                        copsCont = 3
                    End If

                    ' From a score of 25, scared peds within 5 units of the object that are not
                    ' already diving play one of the four dive clips at random.
                    If actualScore >= difficult_1 Then
                        If animsDive.Count = 4 Then
                            For Each scared As Ped In myNative.scaredPedsList
                                If Exists(scared) AndAlso _
                                   scared.Position.DistanceTo(flappyObject.Position) < 5.0 AndAlso _
                                   Not (scared.Animation.isPlaying(animSetDive, animsDive.Item(0)) OrElse _
                                   scared.Animation.isPlaying(animSetDive, animsDive.Item(1)) OrElse _
                                   scared.Animation.isPlaying(animSetDive, animsDive.Item(2)) OrElse _
                                   scared.Animation.isPlaying(animSetDive, animsDive.Item(3))) Then

                                    scared.Animation.Play(animSetDive, animsDive.Item(TRandom.Next(0, 4)), 8.0F, AnimationFlags.Unknown01)

                                End If
                            Next
                        End If
                    End If

                    ' The dive list is filled only after the first free-mode flap, so the count
                    ' check above fails and that flap skips the dive step.
                    If animsDive.Count <> 4 Then
                        animsDive.Clear()
                        animsDive.Add("avoid_lb")
                        animsDive.Add("avoid_rb")
                        animsDive.Add("avoid_fl")
                        animsDive.Add("avoid_bl")
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If Not bModOK Then Exit Sub
    End Sub

    ''' <summary>
    ''' Sets up a flight. It finds or creates the carrier object and the mask, attaches the player
    ''' and gives the first upward push. With bReset it zeroes the score. With bReset False, which
    ''' is a relaunch after a crash in modes 1 and 2, the score and armed cops carry over.
    ''' </summary>
    Private Sub startFlappyMode(ByVal bReset As Boolean)
        If Exists(Player.Character.CurrentVehicle) Then
            msg("You can't do this inside a vehicle...", 5000)
            Exit Sub
        End If

        ' An existing object of this model is reused first. Only if none exists is a new one
        ' created 3 units ahead of the player.
        If Not Exists(flappyObject) Then
            'cj_fileing_cab_1
            For Each obj As GTA.Object In World.GetAllObjects("cj_fileing_cab_1")
                If Exists(obj) Then
                    obj.Detach()
                    flappyObject = obj
                    Exit For
                End If
            Next

            If Not Exists(flappyObject) Then flappyObject = World.CreateObject("cj_fileing_cab_1", Player.Character.Position + Player.Character.Direction * 3.0F)

            If Exists(flappyObject) Then
                flappyObject.Visible = False
                flappyObject.Collision = True
                Player.Character.Detach()
                ' The object is attached to the head with zero offset and released after 100 ms,
                ' which moves it to the player.
                flappyObject.AttachToPed(Player.Character, Bone.Head, Vector3.Zero, Vector3.Zero)
                myNative.waitEx(100)
                flappyObject.Detach()
                flappyObject.Collision = True
            End If
        End If

        ' Nothing else can run without the object, so the session stays off.
        If Not Exists(flappyObject) Then
            Game.Console.Print("Error creating objects, try again...")
            msg("Error creating objects, try again...", 5000)
            bFlappyModeOn = False
            Exit Sub
        End If

        ' The mask is found or created the same way. A new one is placed 50 units behind the
        ' camera.
        If Not Exists(mask) Then
            For Each obj As GTA.Object In World.GetAllObjects(sMaskModel)
                If Exists(obj) Then
                    obj.Detach()
                    mask = obj
                    Exit For
                End If
            Next

            If Not Exists(mask) Then
                mask = World.CreateObject(sMaskModel, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 50.0F)
            End If
        End If

        If Exists(mask) Then
            mask.Visible = True
            mask.Collision = False
            mask.FreezePosition = False
            ' The mask is fixed 0.6 above the head and rotated -90 degrees on two axes.
            mask.AttachToPed(Player.Character, Bone.Head, New Vector3(-0.01, 0.0, 0.6), New Vector3(Helper.DegreeToRadian(-90), 0.0, Helper.DegreeToRadian(-90)))
        End If

        soundWoof.play(True)

        ' The player is frozen with collision off while the object moves 1 unit above and turns to
        ' face the camera's direction. The player is then attached, and freezing and collision are
        ' restored.
        Player.Character.Task.ClearAllImmediately()
        Player.Character.FreezePosition = True
        myNative.setPedCollision(Player.Character, False)
        flappyObject.Collision = True
        flappyObject.FreezePosition = True
        flappyObject.Rotation = myNative.game_camera.Rotation
        flappyObject.Position = Player.Character.Position + Vector3.WorldUp

        ' The zero arguments attach the player with no offset and no rotation.
        Native.Function.Call("ATTACH_PED_TO_OBJECT", Player.Character, _
                                                    flappyObject, _
                                                    False, _
                                                    0, _
                                                    0, _
                                                    0, _
                                                    0, _
                                                    0, _
                                                    False, _
                                                    False)


        Player.Character.FreezePosition = False
        myNative.setPedCollision(Player.Character, True)
        flappyObject.FreezePosition = False
        bFinishAnim = False
        animTime = 1.0
        lastVelocity = Vector3.Zero
        bSpinObject = False
        spinValue = 0.0
        ' The heading starts from the camera, so the flight begins in the direction the player is
        ' looking.
        zRotation = myNative.game_camera.Rotation.Z
        flappyObject.ApplyForce(Vector3.WorldUp * 10)
        soundFlap.play(True)
        bFlappyOK = True
        Player.Character.Animation.Play(animSetFlyIdle, animFlyIdle, 8.0F, AnimationFlags.Unknown05)

        timeSinceLastTry = Now

        displayPos.Y = Game.Resolution.Height * 0.1

        ' bFlappyModeOn is set only at the very end, after this pause, so the tick code never sees
        ' a half-built session.
        Wait(100)

        If bReset Then
            timeLimit = Now
            actualScore = 0
            copsCont = 0
            specialCops.Clear()
        Else
            ' On a relaunch, surviving armed cops switch back to rockets, because collisionTick
            ' set them to rifles on the crash. Errors on a cop are swallowed so one bad entry
            ' can't stop the loop.
            For Each sc As tSpecialCop In specialCops
                Try
                    If Exists(sc.cop) Then
                        sc.cop.Weapons.RocketLauncher.Ammo = 100
                        sc.cop.Weapons.RocketLauncher.Select()
                    End If
                Catch
                End Try
            Next
        End If

        scoreEffect = 0.0

        bPressedFlap = True

        ' Collision recording is switched off and back on so collisionTick's collided check starts
        ' fresh for this flight. The same toggle follows each ped hit.
        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", flappyObject, False)
        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", flappyObject, True)

        timeWaitFlapAgain = Now
        bFlappyModeOn = True
    End Sub

    ''' <summary>
    ''' Per-tick driver. It handles respawn, the score screen, effect fades and the time limit, then
    ''' steering, camera, animation and collision, and finally the relaunch or end after a crash.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        If Not bModOK Then Exit Sub

        mMenu.main_tick()

        Dim tmpHealth As Int16
        Dim tmpVector As Vector3
        Dim tmpVector2 As Point
        tmpHealth = Player.Character.Health

        ' Back alive after being dead: the score screen closes and everything is cleaned up.
        If Not bWasAlive AndAlso tmpHealth >= 0 Then
            bDrawScore = False
            cancelFlappyMode()
        End If

        bWasAlive = tmpHealth >= 0

        If bDrawScore Then
            ' The first 1500 ms of the score screen ignore input, so a flap still held from the
            ' crash doesn't restart at once.
            If Now.Subtract(timeSinceLastTry).TotalMilliseconds > 1500 Then
                ' Flap restarts with a reset score, and give up ends the session. Otherwise the
                ' prompt is posted every tick with a 100 ms life, and the rest of the tick is
                ' skipped.
                If tmpHealth >= 0 AndAlso Player.CanControlCharacter AndAlso hkFlapDown() Then
                    bDrawScore = False
                    startFlappyMode(True)
                    Exit Sub
                End If

                If tmpHealth >= 0 AndAlso hkGiveUpDown() Then
                    bDrawScore = False
                    cancelFlappyMode()
                Else
                    If tmpHealth >= 0 Then
                        msg("Press " & hkFlap.ToString & " to try again or " & hkGiveUp.ToString & " to give up.", 100)
                    End If

                    Exit Sub
                End If
            End If

        End If


        ' The sprite fade runs only while the hit ped still exists.
        If iconSize > 0 AndAlso Exists(tmpEffectPed) Then
            iconSize -= 0.075
            bDrawEffect = True
        Else
            bDrawEffect = False
        End If

        If bonusSize > 0 Then
            If Not bFadeBonus Then
                If Now.Subtract(timeKeepBonus).TotalMilliseconds > 750 Then
                    bFadeBonus = True
                End If
            Else
                bonusSize -= 0.095
            End If
        End If

        If bFlappyModeOn Then
            specialCopsTick()

            ' The second plin sound for a bonus plays 200 ms after the first.
            If bPlayPlinSoundAgain Then
                If Now.Subtract(timePlayPlinSoundAgain).TotalMilliseconds > 200 Then
                    bPlayPlinSoundAgain = False

                    soundPlin.play(True)
                End If
            End If

            If flappyMode = 1 Then
                ' Remaining time is rounded to whole seconds. For example, 10.3 s elapsed gives
                ' 4.7, shown as 5. The tick sound then plays once for each second from 5 down to
                ' 0.
                sTimeLeft = Math.Round(15.0 - Now.Subtract(timeLimit).TotalSeconds, 0)
                If sTimeLeft <= 5.0 AndAlso lastTickNumber <> sTimeLeft Then
                    'tick
                    lastTickNumber = sTimeLeft
                    myNative.playSoundFromPos("frontend_other_countdown_mt_tickwrap", Player.Character.Position, -1)
                End If

                ' Each ped hit sets timeLimit to now, so a hit refills the full 15 seconds. The
                ' clock keeps running while the player is down after a crash.
                If Now.Subtract(timeLimit).TotalMilliseconds > 15000 Then
                    showScore()
                    cancelFlappyMode()
                End If
            End If

            If bFlappyOK Then
                ' With a controller, a fresh press of the flap button goes through fakeKeyDown,
                ' and the stick values are scaled and rounded into the integer Point. With a
                ' mouse, the raw pixel movement is used.
                bUsingController = myControl.usingController

                If bUsingController Then
                    If myControl.isButtonJustPressed(XB_Flap, 0) Then
                        fakeKeyDown(hkFlap)
                    End If


                    myControl.UpdateAnalogueSticksData(0)

                    tmpVector2.X = myControl.leftStick_x.Value * 0.04
                    tmpVector2.Y = myControl.leftStick_y.Value * 0.02
                Else
                    tmpVector2 = Game.Mouse.MovementPixel
                End If

                If Not Exists(camAux) Then
                    camAux = New Camera
                    camAux.FOV = 50.0F
                End If

                ' For example, moving the mouse 10 px right with sensitivity 1 turns the heading
                ' by -5 degrees.
                zRotation += tmpVector2.X * -0.5 * mouseSensitive


                tmpVector.Z = zRotation
                tmpVector.Y = 0.0

                ' With a mouse, pitch follows the game camera. With a controller, pitch is the
                ' chase camera's pitch plus stick Y, clamped to between -45 and 25 degrees.
                If Not bUsingController Then
                    tmpVector.X = myNative.game_camera.Rotation.X
                Else
                    tmpVector.X += camAux.Rotation.X + tmpVector2.Y

                    If tmpVector.X > 25 Then tmpVector.X = 25
                    If tmpVector.X < -45 Then tmpVector.X = -45
                End If

                ' There is a constant forward push of 0.3 along the heading, plus a downward 0.3
                ' scaled by downForce. Right after a flap the push is purely forward.
                flappyObject.ApplyForce((Helper.RotationToDirection(tmpVector) * 0.3F) + Vector3.WorldDown * 0.3F * downForce)

                ' After a hit, successive ticks set the pitch to 0, 30 and so on up to 330, with a
                ' small upward push each time. On the 13th tick spinValue passes 360 and the
                ' camera is reattached behind the player. Each spin tick returns early and skips
                ' the camera, animation and collision steps.
                If bSpinObject Then
                    tmpVector.X = spinValue
                    spinValue += 30.0

                    If spinValue > 360.0 Then
                        bSpinObject = False
                        spinValue = 0.0

                        Native.Function.Call("ATTACH_CAM_TO_PED", camAux, Player.Character)

                        Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, 0, -8.0, 0)
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)

                        Exit Sub
                    Else
                        camAux.LookAt(flappyObject)

                        flappyObject.Rotation = tmpVector
                        flappyObject.Velocity = Vector3.WorldUp * 0.02F
                        flappyObject.ApplyForce(Vector3.WorldUp * 15)

                        Exit Sub
                    End If
                Else
                    ' In normal flight the object takes the current heading and pitch, and the
                    ' downward pull recovers.
                    flappyObject.Rotation = tmpVector

                    If downForce < 1.0 Then downForce += 0.05
                End If

                ' The first activation attaches the camera 8 units behind the player, relative to
                ' them. Later ticks only copy the object's rotation.
                If Exists(camAux) Then
                    If Not camAux.isActive Then
                        camAux.Rotation = flappyObject.Rotation

                        Native.Function.Call("ATTACH_CAM_TO_PED", camAux, Player.Character)

                        Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, 0, -8.0, 0)
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)

                        camAux.Activate()
                    Else
                        camAux.Rotation = flappyObject.Rotation
                    End If
                End If

                ' The clip is almost stopped at speed 0.001, and its position is set by hand each
                ' tick from animTime.
                If Not Player.Character.Animation.isPlaying(animSetFlyIdle, animFlyIdle) Then
                    Player.Character.Animation.Play(animSetFlyIdle, animFlyIdle, 8.0F, AnimationFlags.Unknown05)
                Else
                    myNative.setAnimSpeed(Player.Character, animSetFlyIdle.Name, animFlyIdle, 0.001)

                    If bFinishAnim Then
                        animTime += 0.1
                        If animTime > 0.9 Then
                            bFinishAnim = False
                        End If
                    Else
                        ' Idle sway: animTime stays near the range 0.9 to 1.0 and reverses
                        ' direction whenever it steps outside.
                        If animTime < 0.9 OrElse animTime > 1.0 Then animTimeCoef *= -1

                        animTime += animTimeCoef
                    End If
                    myNative.setAnimPercent(Player.Character, animSetFlyIdle.Name, animFlyIdle, animTime)
                End If

                ' The collision check ends the flying branch. It may clear bFlappyOK, and then the
                ' next tick takes the relaunch branch below.
                collisionTick()

            ElseIf tmpHealth >= 0 Then
                ' The player is down after a crash. In one-chance mode the run ends. In time-limit
                ' and free mode the code waits for a flap once the ragdoll ends, then relaunches
                ' and keeps the score.
                If flappyMode = 0 Then
                    showScore()
                    cancelFlappyMode()
                ElseIf flappyMode = 1 Then
                    If Not Player.Character.isRagdoll AndAlso hkFlapDown() Then
                        startFlappyMode(False)
                    End If
                ElseIf flappyMode = 2 Then
                    If Not Player.Character.isRagdoll AndAlso hkFlapDown() Then
                        startFlappyMode(False)
                    End If
                End If
            Else
                ' Dying during a session shows the score and ends the session.
                showScore()
                cancelFlappyMode()
            End If
        End If

        If scoreEffect > 0.0 Then
            scoreEffect -= 0.1

            If scoreEffect < 0.0 Then scoreEffect = 0.0
        End If
    End Sub

    ''' <summary>
    ''' True while the flap key is held, or while the flap button is held with a controller in use.
    ''' It reports a held button, unlike general_tick's controller path, which reacts to a fresh
    ''' press.
    ''' </summary>
    Private Function hkFlapDown() As Boolean
        If Game.isKeyPressed(hkFlap) Then
            Return True
        ElseIf myControl.usingController Then
            If myControl.isButtonDown(XB_Flap, 0) Then Return True
        End If

        Return False
    End Function

    Private Function hkGiveUpDown() As Boolean
        If Game.isKeyPressed(hkGiveUp) Then
            Return True
        ElseIf myControl.usingController Then
            If myControl.isButtonDown(XB_GiveUp, 0) Then Return True
        End If

        Return False
    End Function

    Private Function findVictim(ByVal p As Ped) As tVictim
        Return Nothing
    End Function

    Private Sub victimsTick()
        If Now.Subtract(timerReloadVictimsList).TotalMilliseconds > 500 Then
            timerReloadVictimsList = Now

            Try
                For Each tmpPed As Ped In World.GetPeds(Player.Character.Position, 300)
                    Try
                        If Exists(tmpPed) AndAlso _
                           Not tmpPed.Health < 0 AndAlso _
                           Not Exists(findVictim(tmpPed)) Then

                            tmpVictim = New tVictim(tmpPed)
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Saves a new best for the current mode, where any mode other than 0 and 1 uses the mode-2
    ''' slot, then opens the score screen. The blank 10 ms message replaces any prompt still
    ''' showing.
    ''' </summary>
    Private Sub showScore()
        If flappyMode = 0 Then
            If actualScore > bestScore_m1 Then
                bestScore_m1 = actualScore
                Settings.SetValue("bestScore_m1", "general", myNative.Encrypt(bestScore_m1))
                Settings.Save()
            End If
        ElseIf flappyMode = 1 Then
            If actualScore > bestScore_m2 Then
                bestScore_m2 = actualScore
                Settings.SetValue("bestScore_m2", "general", myNative.Encrypt(bestScore_m2))
                Settings.Save()
            End If
        Else
            If actualScore > bestScore_m3 Then
                bestScore_m3 = actualScore
                Settings.SetValue("bestScore_m3", "general", myNative.Encrypt(bestScore_m3))
                Settings.Save()
            End If
        End If

        bDrawEffect = False

        timeSinceLastTry = Now
        msg("", 10)
        bDrawScore = True
    End Sub

    ''' <summary>
    ''' Called on every flying tick. A collision, the player's death or an explosion within 3 units
    ''' triggers a check. Touching a live, on-foot ped not hit before counts as a hit and the flight
    ''' continues; otherwise the flight crashes.
    ''' </summary>
    Private Sub collisionTick()
        Dim pos As Vector3 = flappyObject.Position

        If Native.Function.Call(Of Boolean)("has_object_collided_with_anything", flappyObject) _
           OrElse (Player.Character.Health < 0) OrElse _
           Native.Function.Call(Of Boolean)("IS_EXPLOSION_IN_SPHERE", -1, pos.X, pos.Y, pos.Z, 3.0) Then

            ' The wanted level is read once, so every comparison in this check uses the level
            ' before any change.
            Dim wantedLevel As Int16 = myNative.getWantedLevel
            For Each p As Ped In World.GetPeds(flappyObject.Position, 10.0F)
                ' Looks at peds within 10 units and skips ones already hit, the player, dead peds
                ' and peds in vehicles.
                If Exists(p) AndAlso Not affectedPedsList.Contains(p) AndAlso p <> Player.Character AndAlso Not p.Health < 0 AndAlso Not Exists(p.CurrentVehicle) Then

                    If p.isTouching(flappyObject) Then
                        Dim hitOK As Boolean = True
                        If hitOK Then
                            Player.Money += p.Money
                            p.Money = 0
                        End If

                        ' Recording is reset so the same contact is not reported again on the next
                        ' tick.
                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", flappyObject, False)
                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", flappyObject, True)

                        If hitOK Then
                            p.PreventRagdoll = False
                            p.ForceRagdoll(2000, False)
                            p.ApplyForce(flappyObject.Velocity * 0.25F)

                            myNative.triggerPTFX("bang_blood", p.Position, Vector3.Zero, 2.0)


                            myNative.triggerPTFX("muz_pistol_large", p.GetBonePosition(Bone.Head), New Vector3(90, -90, 0), 1.0)

                        End If

                        bSpinObject = True
                        spinValue = 0.0

                        If hitOK Then
                            soundPlin.play(True)

                            tmpEffectPed = p
                            iconSize = 1.0

                            ' The head position is projected to pixels, then divided by the screen
                            ' size into fractions. At 1920×1080, pixel (960, 540) becomes (0.5,
                            ' 0.5).
                            tmpEffectPos = myNative.CoordToScreen(tmpEffectPed.GetBonePosition(Bone.Head))
                            tmpEffectPosAux = tmpEffectPos

                            bonusPosY = Game.Resolution.Height - 75
                            bonusWidth = Game.Resolution.Width

                            tmpEffectPos.X = (((tmpEffectPos.X * 100) / Game.Resolution.Width) / 100)
                            tmpEffectPos.Y = (((tmpEffectPos.Y * 100) / Game.Resolution.Height) / 100)
                        End If

                        ' The camera is unattached and turned toward the player for the spin.
                        Native.Function.Call("UNATTACH_CAM", camAux)

                        camAux.LookAt(Player.Character)

                        ' Heals 10 when health is below 100, so health can reach up to 109.
                        If hitOK AndAlso Player.Character.Health < 100 Then
                            Player.Character.Health += 10
                        End If

                        timeLimit = Now

                        ' A hit scores 1, plus 1 for a cop, plus 1 if lastVelocity's length is at
                        ' least 22, plus 2 if there was no flap since the last hit. For example,
                        ' hitting a cop at speed 25 without flapping gives 5.
                        If hitOK Then
                            actualScore += 1
                            sBonusMsg = ""

                            If p.PedType = PedType.Cop Then
                                actualScore += 1
                                sBonusMsg = "+1 Cop bonus"
                                timePlayPlinSoundAgain = Now
                                bPlayPlinSoundAgain = True

                                ' Cop hits count up to 6. From the second one on, the wanted level
                                ' is raised to the count, and every unlisted live cop within 100
                                ' units becomes a special cop.
                                If copsCont < 6 Then
                                    copsCont += 1
                                End If

                                If copsCont > 1 Then
                                    If wantedLevel < copsCont Then
                                        myNative.changeWantedLevel(copsCont, True)
                                    End If

                                    For Each cop As Ped In World.GetPeds(flappyObject.Position, 100.0F)
                                        If Exists(cop) AndAlso Not Exists(findSpecialCop(cop)) AndAlso cop.Health >= 0 AndAlso cop.PedType = PedType.Cop Then
                                            cop.Weapons.RemoveAll()
                                            cop.Weapons.AssaultRifle_M4.Ammo = 100
                                            cop.Weapons.RocketLauncher.Ammo = 100
                                            cop.Weapons.RocketLauncher.Select()
                                            cop.Accuracy = 100
                                            specialCops.Add(New tSpecialCop(cop))
                                        End If
                                    Next
                                End If
                            End If

                            If lastVelocity.Length >= 22.0 Then
                                actualScore += 1
                                timePlayPlinSoundAgain = Now
                                bPlayPlinSoundAgain = True
                                If sBonusMsg.Length = 0 Then
                                    sBonusMsg = "+1 Fall speed bonus"
                                Else
                                    sBonusMsg &= " +1 Fall speed bonus"
                                End If
                            End If

                            If Not bPressedFlap Then
                                actualScore += 2
                                timePlayPlinSoundAgain = Now
                                bPlayPlinSoundAgain = True

                                If sBonusMsg.Length = 0 Then
                                    sBonusMsg = "+2 Combo bonus"
                                Else
                                    sBonusMsg &= " +2 Combo bonus"
                                End If
                            End If

                            ' A level message needs the score exactly at a threshold, and it
                            ' replaces any bonus text. A jump from 24 to 26 skips "Difficult + 1".
                            If flappyMode = 2 Then
                                If actualScore = difficult_1 Then
                                    sBonusMsg = "Difficult + 1"
                                ElseIf actualScore = difficult_2 Then
                                    sBonusMsg = "Difficult + 2"
                                ElseIf actualScore = difficult_3 Then
                                    sBonusMsg = "Total madness"
                                End If
                            End If

                            ' The bonus text shows only when some bonus applied; otherwise it is
                            ' hidden at once.
                            If sBonusMsg <> "" Then
                                bonusSize = 1.0
                                bFadeBonus = False
                                timeKeepBonus = Now
                            Else
                                bonusSize = 0.0
                            End If

                            scoreEffect = 1.0

                            myNative.playSoundFromPed("anim_melee_light_punch_to_torso", Player.Character, -1)
                            Native.Function.Call("damage_char", p, 220, 0)

                            ' Once the list passes 100 entries, the oldest is dropped before the
                            ' new one is added, so it holds at most 101.
                            If affectedPedsList.Count > 100 Then affectedPedsList.RemoveAt(0)
                            affectedPedsList.Add(p)

                            ' Cleared so the next hit scores a combo unless the player flaps
                            ' first.
                            bPressedFlap = False
                        End If

                        myNative.scarePeds(Player.Character.Position, 10.0, 2)

                        ' A hit ends the check, but bFlappyOK stays set, so the flight goes on.
                        Exit Sub
                    Else
                        ' Nearby peds that were not touched react: civilians flee, and cops raise
                        ' the wanted level to 1 if it was 0.
                        If p.PedType <> PedType.Cop Then
                            p.Task.FleeFromChar(Player.Character)
                        ElseIf wantedLevel < 1 Then
                            myNative.changeWantedLevel(1, True)
                        End If
                    End If
                End If
            Next

            ' Reaching this point means no ped was hit, so the flight crashes.
            bPressedFlap = False

            ' The first vehicle touching the object takes damage from force = -5 × vertical speed,
            ' with a minimum of 3. Falling at Z = -4 gives 20, which means damage of 400 and a
            ' downward push of 2. Rising or slow falls use 3.
            For Each v As Vehicle In World.GetVehicles(flappyObject.Position, 7.0F)
                If Exists(v) AndAlso Native.Function.Call(Of Boolean)("IS_VEHICLE_TOUCHING_OBJECT", v, flappyObject) Then
                    pos = flappyObject.Position
                    Dim force As Double = lastVelocity.Z * -5.0F

                    If force < 3 Then force = 3
                    Native.Function.Call("DAMAGE_CAR", v, pos.X, pos.Y, pos.Z, force * 20.0, 100.0)
                    v.ApplyForce(Vector3.WorldDown * force * 0.1F)

                    myNative.scarePeds(Player.Character.Position, 5.0, 2)

                    Exit For
                End If
            Next

            ' The player is released, ragdolled for 2 s and thrown with the speed from before
            ' impact, and the object is parked.
            Player.Character.Detach()
            Player.Character.PreventRagdoll = False
            Player.Character.ForceRagdoll(2000, False)
            Player.Character.Velocity = lastVelocity

            flappyObject.Collision = False
            flappyObject.FreezePosition = True
            soundFail.play(True)

            If Exists(camAux) Then camAux.Deactivate()

            ' Armed cops switch to rifles while the player is down. startFlappyMode gives them
            ' back their rockets on a relaunch.
            For Each sc As tSpecialCop In specialCops
                Try
                    If Exists(sc.cop) Then
                        sc.cop.Weapons.AssaultRifle_M4.Ammo = 100
                        sc.cop.Weapons.AssaultRifle_M4.Select()
                    End If
                Catch
                End Try
            Next

            ' On the next tick, general_tick takes the not-flying branch, which relaunches, ends
            ' the session or shows the score.
            bFlappyOK = False
        Else
            ' Stored only on ticks without a collision, as described for lastVelocity.
            lastVelocity = flappyObject.Velocity
        End If
    End Sub

    ''' <summary>
    ''' Linear search by ped that returns Nothing when the ped is not listed.
    ''' </summary>
    Private Function findSpecialCop(ByVal p As Ped) As tSpecialCop
        For Each item As tSpecialCop In specialCops
            If Exists(item.cop) AndAlso item.cop = p Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs once per second. It drops dead or vanished cops and makes on-foot cops within 20 units
    ''' (2D) flee. Cops farther away fire at where the object is heading, or keep aiming at the
    ''' player until their next shot.
    ''' </summary>
    Private Sub specialCopsTick()
        If Now.Subtract(timeRetaskSpecialCops).TotalMilliseconds > 1000 Then
            timeRetaskSpecialCops = Now

            ' The target is the position plus the velocity, which is where the object would be
            ' about a second later at constant speed.
            Dim targetPos As Vector3 = flappyObject.Position + flappyObject.Velocity
            ' Walks the list backwards so RemoveAt doesn't skip the next entry.
            For index As Int16 = specialCops.Count - 1 To 0 Step -1
                If Not Exists(specialCops.Item(index).cop) OrElse specialCops.Item(index).cop.Health < 0 Then
                    specialCops.RemoveAt(index)
                ElseIf Not Exists(specialCops.Item(index).cop.CurrentVehicle) Then
                    If specialCops.Item(index).cop.Position.DistanceTo2D(Player.Character.Position) < 20.0F Then
                        If Not Native.Function.Call(Of Boolean)("IS_PED_FLEEING", specialCops.Item(index).cop) Then
                            specialCops.Item(index).cop.Task.ClearAll()
                            specialCops.Item(index).cop.Task.FleeFromChar(Player.Character, False)
                        End If
                    Else
                        Native.Function.Call("SET_PED_DONT_DO_EVASIVE_DIVES", specialCops.Item(index).cop, 1)

                        ' The interval is checked only once per second. A 3200 ms interval
                        ' therefore fires at the first check after it passes, up to a second late.
                        If Now.Subtract(specialCops.Item(index).timeSinceLastRocketShoot).TotalMilliseconds > specialCops.Item(index).timeForNextShoot Then
                            specialCops.Item(index).timeForNextShoot = TRandom.Next(3000, 5000)
                            specialCops.Item(index).timeSinceLastRocketShoot = Now
                            Native.Function.Call("FIRE_PED_WEAPON", specialCops.Item(index).cop, targetPos.X, targetPos.Y, targetPos.Z)
                        Else
                            specialCops.Item(index).cop.Task.AimAt(Player.Character, 4000)
                        End If
                    End If

                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Typing "flappy" in the console opens the menu, like the hotkey does.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs) Handles MyBase.ConsoleCommand
        If Not bModOK Then Exit Sub

        If e.Command = "flappy" Then
            bDrawScore = False
            showMenu()
        End If
    End Sub

    ''' <summary>
    ''' Draws each frame from state the tick code sets: messages, the menu, the score screen, the
    ''' HUD, the hit sprite with its shrinking score, and the bonus text.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles MyBase.PerFrameDrawing
        DisplayMessage.Tick(e)

        mMenu.Tick(e.Graphics)

        If bDrawScore Then
            ' The score screen box is centred on the screen. Its best score depends on the mode,
            ' and any mode other than 0 and 2 shows mode 1's.
            e.Graphics.DrawRectangle(displayScorePos.X, displayScorePos.Y - 13, 200.0, 85.0, Color.FromArgb(200, 0, 150, 255))
            e.Graphics.DrawRectangle(displayScorePos.X, displayScorePos.Y - 13, 208.0, 93.0, Color.FromArgb(50, 0, 0, 0))

            e.Graphics.DrawText("Mode: " & sFlappyMode, displayScorePos.X - 95, displayScorePos.Y - (12 * 4), mainFont)
            e.Graphics.DrawText("Score: " & actualScore, displayScorePos.X - 95, displayScorePos.Y - (12 * 2), mainFont)

            If flappyMode = 0 Then
                e.Graphics.DrawText("Best score: " & bestScore_m1, displayScorePos.X - 95, displayScorePos.Y, mainFont)
            ElseIf flappyMode = 2 Then
                e.Graphics.DrawText("Best score: " & bestScore_m3, displayScorePos.X - 95, displayScorePos.Y, mainFont)
            Else
                e.Graphics.DrawText("Best score: " & bestScore_m2, displayScorePos.X - 95, displayScorePos.Y, mainFont)
            End If
        End If

        If bFlappyModeOn Then
            If flappyMode = 1 Then
                ' The time-limit HUD is taller, with an extra time-left line. Its red channel
                ' flashes with scoreEffect.
                e.Graphics.DrawRectangle(displayPos.X, displayPos.Y - 5.0, 200.0, 100.0, Color.FromArgb(200, 200 * scoreEffect, 150, 255))
                e.Graphics.DrawRectangle(displayPos.X, displayPos.Y - 5.0, 208.0, 108.0, Color.FromArgb(50, 0, 0, 0))

                e.Graphics.DrawText("Mode: " & sFlappyMode, displayPos.X - 95, displayPos.Y - (12 * 4), mainFont)
                e.Graphics.DrawText("Score: " & actualScore, displayPos.X - 95, displayPos.Y - (12 * 2), mainFont)
                e.Graphics.DrawText("Best score: " & bestScore_m2, displayPos.X - 95, displayPos.Y, mainFont)
                e.Graphics.DrawText("Time left: " & sTimeLeft, displayPos.X - 95, displayPos.Y + (12 * 2) - 2, mainFont)

            Else
                e.Graphics.DrawRectangle(displayPos.X, displayPos.Y - 13.0, 200.0, 85.0, Color.FromArgb(200, 200 * scoreEffect, 150, 255))
                e.Graphics.DrawRectangle(displayPos.X, displayPos.Y - 13.0, 208.0, 93.0, Color.FromArgb(50, 0, 0, 0))

                e.Graphics.DrawText("Mode: " & sFlappyMode, displayPos.X - 95, displayPos.Y - (12 * 4), mainFont)
                e.Graphics.DrawText("Score: " & actualScore, displayPos.X - 95, displayPos.Y - (12 * 2), mainFont)

                If flappyMode = 0 Then
                    e.Graphics.DrawText("Best score: " & bestScore_m1, displayPos.X - 95, displayPos.Y, mainFont)
                ElseIf flappyMode = 2 Then
                    e.Graphics.DrawText("Best score: " & bestScore_m3, displayPos.X - 95, displayPos.Y, mainFont)
                End If
            End If
        End If

        If bDrawEffect AndAlso iconSize > 0.0 AndAlso iconTexture > 0 Then
            ' The sprite is drawn at the hit's screen fractions and shifts up and left by 0.5 -
            ' iconSize/2 as it shrinks. At iconSize 0.5 the shift is 0.25 and the size is 0.05 ×
            ' 0.0765.
            Native.Function.Call("draw_sprite", iconTexture, tmpEffectPos.X - (0.5 - (iconSize * 0.5)), tmpEffectPos.Y - (0.5 - (iconSize * 0.5)), 0.1 * iconSize, 0.153 * iconSize, 0, 255, 235, 0, 100)

            Try
                ' The score font is rebuilt every frame at 100 × iconSize pixels, and the previous
                ' one is disposed. Any error while building the font or drawing is swallowed.
                If Exists(scoreFont) Then scoreFont.Dispose()

                scoreFont = New GTA.Font(100.0 * iconSize, FontScaling.Pixel)
                scoreFont.Effect = FontEffect.Outline
                scoreFont.EffectSize = 1
                scoreFont.EffectColor = Color.FromArgb(255, 255, 128, 0)
                scoreFont.Color = Color.White
                e.Graphics.DrawText(actualScore, tmpEffectPosAux.X, tmpEffectPosAux.Y, scoreFont)
            Catch
            End Try
        End If

        If bonusSize > 0.0 AndAlso sBonusMsg <> "" Then
            If Exists(bonusFont) Then bonusFont.Dispose()
            ' The bonus font is 35 × bonusSize pixels, and the text is centred in the bottom band.
            bonusFont = New GTA.Font(35.0 * bonusSize, FontScaling.Pixel)
            bonusFont.Effect = FontEffect.Outline
            bonusFont.EffectSize = 1
            bonusFont.EffectColor = Color.FromArgb(255, 255, 128, 0)
            bonusFont.Color = Color.White

            If sBonusMsg <> "" Then e.Graphics.DrawText(sBonusMsg, New RectangleF(0, bonusPosY, bonusWidth, 75.0), TextAlignment.Center, bonusFont)
        End If
    End Sub
End Class

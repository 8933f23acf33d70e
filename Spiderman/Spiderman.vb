' Sets up and switches a game script that gives the player character extra powers, plus the menus
' used to control it. The constructor first decides whether the mod may run at all. If so, it
' reads hotkeys, pad buttons and flags from the settings file and builds three menu pages: main,
' controls and suits. It then loads animation sets, sounds and textures, binds the game events,
' and registers with an external mod menu through script commands. togglePowers turns the powers
' on or off: it swaps the player model through changePlayerModel, resets health, and recreates the
' web objects. Most runtime state lives in the fields below, which event handlers and other
' partial-class methods share.
Imports GTA
Imports GTA.Native
Imports NAudio
Imports NAudio.Wave
Imports SomeNativeCalls

Partial Public Class Spiderman
    Inherits Script

    ''' <summary>
    ''' Set only in the constructor. When it is False, the constructor returns before any handler is
    ''' bound, and keyDown exits at once.
    ''' </summary>
    Private bModOK As Boolean
    ''' <summary>
    ''' Seeded with Now.Millisecond, so the seed is one of only 1000 values (0 to 999).
    ''' </summary>
    Private Shared TRandom As Random

    ''' <summary>
    ''' Its mainSettings supplies every hotkey, pad button, flag and the initial suit read in the
    ''' constructor.
    ''' </summary>
    Private Shared myNative As SomeNativeCalls
    Private Shared OH As ObjectsHandler
    Private Shared myControl As XControls

    ''' <summary>
    ''' Shared so that the Shared msg method can reach it without an instance.
    ''' </summary>
    Private Shared DisplayMessage As New TDisplayMsg
    'Sound
    Private Shared webSounds As New List(Of NIBSoundPlayer)
    Private Shared webSoundsRandomList As New List(Of NIBSoundPlayer)

    ''' <summary>
    ''' The three menu pages. mainMenuClose hides all three together.
    ''' </summary>
    Private mMenu, mControls, mSuits As Menuz

    'AnimSet
    Private Shared animSetMain, animSetDamage As AnimationSet

    'Main Mod flags
    Private bPowersOn, bInvincible, bStartWithPowersOn, bVideoEditorFix, useLeftStickForAirCamera, bUsePlayerShakeFix As Boolean

    'Keys
    Private hkActivate, hkWebShoot, hkWebSwing, hkPunchAttack, hkKickAttack, hkDisarm, hkWebStun, hkJumpToSpot, hkThrowVehicle, hkTakePhotoMode, hkTakePhoto As System.Windows.Forms.Keys
    ''' <summary>
    ''' Pad button numbers, parsed from settings with CShort. A non-numeric value throws
    ''' InvalidCastException inside the constructor.
    ''' </summary>
    Private xhkWebShoot, xhkWebSwing, xhkPunchAttack, xhkKickAttack, xhkDisarm, xhkWebStun, xhkJumpToSpot, xhkJump, xhkThrowVehicle, xhkTakePhotoMode, xhkTakePhoto As Short

    'Menu and dll flags
    Private bAddedToModsList As Boolean

    'Suits
    Dim mPlayerModel As GTA.Model
    ''' <summary>
    ''' Built from the "initial_suit" setting and left Nothing when that setting is empty.
    ''' togglePowers applies it when the powers come on.
    ''' </summary>
    Private initialSuit As TSuit

    'Falls
    Private timeDeletingPhoto As DateTime
    Private bPlayLandAnim As Boolean
    Private lastPlayerZVel As Double
    Private timeMovingInZ As DateTime
    Private bAvoidIdleAnim As Boolean
    Private nextJumpIdleAnimTime As Double, nextJumpIdleAnimCoef As Short, nextJumpIdleAnimStartTime As Double
    Private fallTimeCoef As Double

    'Car over player
    Private carsAroundPlayer As List(Of GTA.Vehicle)

    Private timer100Ms As DateTime

    Private tmpIsInAir As Boolean

    'Force Relative Offset
    Private bResetPlayerFreezePos As Boolean

    Private bBeingArrested As Boolean
    Private timeInRagdoll As DateTime

    'Enter/leave car
    Private timeEnteringCar As DateTime

    'Helicopter hang on
    Private helicopterHangOn As GTA.Vehicle
    Private helicopterHangOnStartup As Boolean
    Private helicopterHangOnAttachOffset As GTA.Vector3
    Private helicopterHangOnStartDist As Double
    Private timeNotHelicopterHangOn As DateTime

    Private playerCar As GTA.Vehicle

    'TakePhoto
    Private bWasTakePhotoDown, bWasScreenShotDown As Boolean
    Private photoSound As NIBSoundPlayer
    Private bTakeAPhotoInProcess As Boolean
    Private timeWaitTakeAPhoto As DateTime
    Private photoFileName As String
    Shared photos As New List(Of TPhoto)

    'Main menu
    Private bDrawHUD As Boolean

    'Helicopter First Person Fix
    Dim ripDriverExcludeList As List(Of Integer)

    'SpiderSense
    Private spiderSenseSounds As List(Of NIBSoundPlayer)
    Private spiderSenseSoundsRandomList As List(Of NIBSoundPlayer)
    Private screenFadeAmount As Short
    Private bSpiderSenseScreenEffect As Boolean

    'WebStunAttack
    Private bWebStunInProgress As Boolean
    Private webStunAnim As String
    Private bWebStunWaitFinish As Boolean
    Private webStunPlaySpeed As Double
    Private bResetWeb As Boolean
    Private Shared webStunObjList As New List(Of TWebStunObj)
    Private Shared webStunIdleObjects As New List(Of GTA.Object)
    Private Shared enemyList As New List(Of TEnemy)

    ''' <summary>
    ''' Model name used for the left and right swing web objects that togglePowers fetches.
    ''' </summary>
    Private Shared sWebObject As String = "gb_comb01"

    'PedEnemyRadar
    Private counterReloadcarsAroundPlayer As Short

    'CheckBuildingsCollision
    Private counterCheckBuildings As Short

    'NormalizePlayerHeading
    Private isTouchingVehicle As Boolean
    Private touchedVehicle As GTA.Vehicle
    Private touchedVehicleHeight As Double

    'Check for enemyAround
    Private timeSinceLastSpiderSenseWarn As DateTime
    Private lastSpiderSenseWarnLocation As GTA.Vector3
    Private checkEnemyCounter As Short

    'Player self heal
    Private healCounter As Short

    'SpidermanFootStepsInWater
    Private timeIsInWater As DateTime

    'PlayerThrowsVehicle
    Private vehToThrow As GTA.Vehicle

    'WebSwing
    Private playerInWall As Boolean
    Private timeIgnoreWall As DateTime
    Private bCancelCrawlAnim As Boolean
    Private lastCrawlAnim As String
    Private lastCrawlAnimAux As String
    Private lastCrawlAnimPercent As Double
    Private lastPlayerPosInCrawl As GTA.Vector3
    Private timeSinceLastCrawl As DateTime
    Private timePushPlayerAgainstWall As DateTime
    Private wallCheckObject As GTA.Object
    Private wallCheckObjectStartup As Boolean
    Private timeSinceLastWallDetect As DateTime
    Private wallCollisionCount As Short
    Private bResetUnfreePlayerOnWall As Boolean
    Private buildingRoofPos As GTA.Vector3
    Private groundDistance As Double

    'AirObject
    Private airObject As GTA.Object
    Private timeSinceLastAirObjectCheck, timeKeepAirObject As DateTime
    Private bResetAirObject As Boolean

    'SoundStream
    Private windSoundID As Integer
    Private bStartWindSound As Boolean

    'PhotoMode
    Private camAux As GTA.Camera
    Private camRotation As GTA.Vector3
    Private camFOV, camDist As Double
    Private bAttachPlayer, bResetTakePhoto As Boolean
    Private takePhotoZoom As Double

    Private timeRestoreRagdoll As DateTime

    Private bResetTimeScale As Boolean
    Private Shared currentTimeScale As Double = 1.0

    Private bWebSwingInProcess As Boolean
    Private webSwingVelocity As Double
    Private webSwingNextTargetPos, webSwingNextTargetDir As GTA.Vector3
    Private webSwingZLowLimit As Double
    Private webSwingSetMidPos As Boolean
    Private webSwingDistance As Double
    Private webSwingModelLeft, webSwingModelRight, webObjectRightAux As GTA.Object
    Private timeWaitNextWebSwing As DateTime
    Private webSwingAccVelocity As GTA.Vector3
    Private bPlayWebSwingEndAnim As Boolean

    Private bPlayerInWater As Boolean
    Private currentSwingAnim, currentSwingLaunchAnim As String
    Private swingExtraDir As GTA.Vector3
    Private swingRunTries As Short
    Private afterSwingAnimsRandomList As List(Of String)
    Private afterSwingAnims As List(Of String)

    'Camera fix
    Private bSecondCameraMode As Boolean
    Private bUseHeadingFix As Boolean

    'UsePunchKick
    Private timeSinceLastPunch, timeSinceLastKick As DateTime
    Private punchAnimName, kickAnimName As String
    Private punchAttackDown, kickAttackDown As Boolean
    Private comboCounter As Short
    Private lastPedAttacked As GTA.Ped
    Private timeClearLastPedAttacked As DateTime
    Private bClearLastPedAttacked As Boolean

    'JumpAfterHighfalls
    Private bJumpFromHigh As Boolean

    Private bSprintJumpInProcess As Boolean
    Private bStartBigFallAnim, bBigFallInProgress, bPlayDive_LoopAnim As Boolean
    Private randomAnimAfterWebSwing As String
    Private timeEndrandomAnimAfterWebSwing As Double
    Private randomAnimAfterWebSwingSpeed As Double
    Private playerVelInAir As GTA.Vector3
    Private timeKeepSmallFallAnim, timeKeepCamActive As DateTime
    Private midAirAnim As String
    Private timeInWebSwing As DateTime

    Private counterFindTarget As Short
    Private counterReloadPossibleTargets As Short
    Private targetGround As GTA.Vector3
    Private targetPed As GTA.Ped
    Private targetVeh As GTA.Vehicle
    Private possiblePedTargets As List(Of GTA.Ped)
    Private possibleVehTargets As List(Of GTA.Vehicle)
    Private target2dPos, targetSize As GTA.Vector2
    Private bDrawTarget As Boolean
    Private targetColor As System.Drawing.Color
    Private targetTexture As GTA.Texture
    ''' <summary>
    ''' Counts of timer100MsTick calls, not DateTimes. They are set to 10 and 2 in the constructor.
    ''' </summary>
    Private timeReloadTargets, timeSetTargets As Short
    ''' <summary>
    ''' Set in the constructor to 100 for vehicles, 20 for peds and 50 for ground.
    ''' </summary>
    Private maxDistTargetVehicles, maxDistTargetPed, maxDistTargetGround As Double
    Private headingFix As Double

    Private timeInCombat As DateTime
    Private combatStyle As TCombatStyle

    Private Shared protectedObjectsList As New List(Of GTA.Object)

    Private bMoveForward, bMoveBackward, bMoveLeft, bMoveRight, bSprint, bCrouched, bJumpToSpotDown, bTakePhotoDown, bCancelMoveAnim As Boolean
    Private desiredPlayerHeading As Double
    Private timeAvoidAnims, timeToSprint As DateTime
    Private sprintSpeedDecrease As Double

    'Controls
    Private texTarget, texTargetG, texCrosshair As GTA.Texture
    ''' <summary>
    ''' Stays False if any of the three texture files fails to load. All three are read in one Try,
    ''' so a failure on the second file also marks the first as unusable.
    ''' </summary>
    Private bTexturesOk As Boolean
    ''' <summary>
    ''' Half the resolution, computed with floating-point division: 1280x720 gives (640, 360), and
    ''' an odd width of 1365 gives 682.5.
    ''' </summary>
    Private screenCenter As GTA.Vector2
    Private targetFont As GTA.Font

    'Current Photo On screen
    Private actualPhotoOnScreen As TPhoto
    ''' <summary>
    ''' Example at 1280x720: 0.7 * 1280 = 896 and 0.5 * 720 = 360, so the preview anchors at (896,
    ''' 360) with a size of 640x360.
    ''' </summary>
    Private photoPos As GTA.Vector2
    Private photoSize As GTA.Vector2
    Private photoPreviewFullScreenMode As Boolean
    Private photoFont As GTA.Font

    'Constructor
    Public Sub New()

        'Set tick interval, close to the 10 ms steps the Wait loops use
        Me.Interval = 10

        'Create random generator
        TRandom = New Random(Now.Millisecond)

        'Get my Hash
        SomeNativeCalls.getMyHash()

        'Check if is online
        bModOK = Not (Native.Function.Call(Of Boolean)("IS_NETWORK_SESSION") AndAlso Not Native.Function.Call(Of Boolean)("IS_PARTY_MODE") AndAlso Not Native.Function.Call(Of Boolean)("IS_IN_LAN_MODE"))
        ' bModOK, computed just above, is False only in a network session that is neither party
        ' mode nor LAN mode. Offline, IS_NETWORK_SESSION is False, the inner And is False, and
        ' bModOK becomes True. These two helpers are created before the early return, so they
        ' exist even when the mod is inactive.
        myNative = New SomeNativeCalls
        myControl = New XControls
        ' When inactive nothing is loaded and no handler is bound.
        If Not bModOK Then
            Return
        End If

        'Keys, written as key names (e.g. "F6")
        hkActivate = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkActivate", "hotkeys", "F6", True))
        ' Enum.Parse with two arguments is case-sensitive and returns Object, which is converted
        ' implicitly to Keys. An unknown name throws ArgumentException and aborts the rest of the
        ' constructor, so no handlers get bound.
        hkWebShoot = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkWebShoot", "hotkeys", "E", True))
        hkWebSwing = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkWebSwing", "hotkeys", "X", True))
        hkPunchAttack = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkPunchAttack", "hotkeys", "R", True))
        hkKickAttack = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkKickAttack", "hotkeys", "T", True))
        hkDisarm = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkDisarm", "hotkeys", "G", True))
        hkWebStun = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkWebStun", "hotkeys", "V", True))
        hkJumpToSpot = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkJumpToSpot", "hotkeys", "B", True))
        hkThrowVehicle = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkThrowVehicle", "hotkeys", "H", True))
        hkTakePhotoMode = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkTakePhotoMode", "hotkeys", "P", True))
        hkTakePhoto = [Enum].Parse(GetType(System.Windows.Forms.Keys), myNative.mainSettings.settingsGetString("hkTakePhoto", "hotkeys", "K", True))

        'Pad buttons, written as XControls button numbers (0 = A, 1 = B, 2 = X, 3 = Y, 4 = LB, 5 = RB...)
        xhkWebShoot = CShort(myNative.mainSettings.settingsGetString("xhkWebShoot", "xbox_buttons", "7", True))
        ' Each value is read as a string and converted with CShort, so "7" becomes 7. A value such
        ' as "A" throws here.
        xhkWebSwing = CShort(myNative.mainSettings.settingsGetString("xhkWebSwing", "xbox_buttons", "5", True))
        xhkPunchAttack = CShort(myNative.mainSettings.settingsGetString("xhkPunchAttack", "xbox_buttons", "1", True))
        xhkKickAttack = CShort(myNative.mainSettings.settingsGetString("xhkKickAttack", "xbox_buttons", "3", True))
        xhkDisarm = CShort(myNative.mainSettings.settingsGetString("xhkDisarm", "xbox_buttons", "4", True))
        xhkWebStun = CShort(myNative.mainSettings.settingsGetString("xhkWebStun", "xbox_buttons", "6", True))
        xhkJumpToSpot = CShort(myNative.mainSettings.settingsGetString("xhkJumpToSpot", "xbox_buttons", "11", True))
        xhkJump = CShort(myNative.mainSettings.settingsGetString("xhkJump", "xbox_buttons", "2", True))
        xhkThrowVehicle = CShort(myNative.mainSettings.settingsGetString("xhkThrowVehicle", "xbox_buttons", "10", True))
        xhkTakePhotoMode = CShort(myNative.mainSettings.settingsGetString("xhkTakePhotoMode", "xbox_buttons", "14", True))
        xhkTakePhoto = CShort(myNative.mainSettings.settingsGetString("xhkTakePhoto", "xbox_buttons", "0", True))

        'Flags, kept as "1" or "0" like the menu writes them back
        bUsePlayerShakeFix = (myNative.mainSettings.settingsGetString("bUsePlayerShakeFix", "general", "0", True) = "1")
        ' Only the exact string "1" enables a flag. "true", "yes" or "1 " all read as False.
        bUseHeadingFix = (myNative.mainSettings.settingsGetString("bUseHeadingFix", "general", "0", True) = "1")
        bVideoEditorFix = (myNative.mainSettings.settingsGetString("bVideoEditorFix", "general", "0", True) = "1")
        bStartWithPowersOn = (myNative.mainSettings.settingsGetString("bStartWithPowersOn", "general", "0", True) = "1")
        useLeftStickForAirCamera = (myNative.mainSettings.settingsGetString("useLeftStickForAirCamera", "general", "0", True) = "1")

        'Main menu
        mMenu = New Menuz("Spiderman IV")
        ' bPowersOn and bInvincible are still False at this point, so both rows start with
        ' "False". togglePowers later rewrites the "modon" row through findItem. The first
        ' argument is the id that findItem and menu handling look up, and rows given "" have no
        ' id.
        mMenu.addItem("modon", "Powers", "Turns the spider powers on or off.", CStr(bPowersOn), "", Nothing)
        mMenu.addItem("invincible", "Invincible", "No damage while on.", CStr(bInvincible), "", Nothing)
        mMenu.addItem("suits", "Suits", "Pick a suit, Z sets it as the initial suit.", "", "", Nothing)
        mMenu.addItem("photos", "Photos", "Left/Right browse, F full screen, hold Delete 3 sec. to delete.", "", "", Nothing)
        mMenu.addItem("controls", "Controls", "Keys and pad buttons.", "", "", Nothing)
        mMenu.addItem("bUsePlayerShakeFix", "Player shake fix", "", CStr(bUsePlayerShakeFix), "", Nothing)
        mMenu.addItem("bUseHeadingFix", "Heading fix", "", CStr(bUseHeadingFix), "", Nothing)
        mMenu.addItem("videoEditorFix", "Video editor fix", "Hides the web object.", CStr(bVideoEditorFix), "", Nothing)
        mMenu.addItem("bStartWithPowersOn", "Start with powers on", "", CStr(bStartWithPowersOn), "", Nothing)
        mMenu.addItem("close", "Close", "", "", "", Nothing)

        'Controls page, key / pad button
        mControls = New Menuz("Controls")
        ' Each row joins the key name and the pad button name with " / ", for example "E / "
        ' followed by the name XControls gives button 7.
        mControls.addItem("", "Web shoot", "", hkWebShoot.ToString() & " / " & myControl.getButtonName(xhkWebShoot), "", Nothing)
        mControls.addItem("", "Web swing", "", hkWebSwing.ToString() & " / " & myControl.getButtonName(xhkWebSwing), "", Nothing)
        mControls.addItem("", "Punch", "", hkPunchAttack.ToString() & " / " & myControl.getButtonName(xhkPunchAttack), "", Nothing)
        mControls.addItem("", "Kick", "", hkKickAttack.ToString() & " / " & myControl.getButtonName(xhkKickAttack), "", Nothing)
        mControls.addItem("", "Disarm, rip driver", "", hkDisarm.ToString() & " / " & myControl.getButtonName(xhkDisarm), "", Nothing)
        mControls.addItem("", "Web stun", "", hkWebStun.ToString() & " / " & myControl.getButtonName(xhkWebStun), "", Nothing)
        mControls.addItem("", "Jump to spot", "", hkJumpToSpot.ToString() & " / " & myControl.getButtonName(xhkJumpToSpot), "", Nothing)
        ' Only the pad button is shown, because no keyboard field exists for jump.
        mControls.addItem("", "Jump (game's jump key)", "", myControl.getButtonName(xhkJump), "", Nothing)
        mControls.addItem("", "Throw vehicle", "", hkThrowVehicle.ToString() & " / " & myControl.getButtonName(xhkThrowVehicle), "", Nothing)
        mControls.addItem("", "Photo mode", "", hkTakePhotoMode.ToString() & " / " & myControl.getButtonName(xhkTakePhotoMode), "", Nothing)
        mControls.addItem("", "Take photo", "", hkTakePhoto.ToString() & " / " & myControl.getButtonName(xhkTakePhoto), "", Nothing)
        mControls.addItem("back", "Back", "", "", "", Nothing)

        'Suits page; close goes after the suits, so loadSuits counts only suits
        mSuits = New Menuz("Suits")
        ' loadSuits numbers unnamed suits from mSuits.count(). Adding "close" afterwards keeps
        ' that count limited to suits and makes the "add sample" branch fire only when no suit
        ' loaded.
        loadSuits()
        mSuits.addItem("close", "Close", "", "", "", Nothing)
        ' The model the player had when the script started. Both powers-off and a suit with
        ' playerPed set switch back to it.
        mPlayerModel = Player.Model
        Dim sInitialSuit As String = myNative.mainSettings.settingsGetString("initial_suit", "general", "", True)
        If sInitialSuit <> "" Then initialSuit = New TSuit(sInitialSuit)

        'Lists
        carsAroundPlayer = New List(Of GTA.Vehicle)
        ripDriverExcludeList = New List(Of Integer)
        spiderSenseSounds = New List(Of NIBSoundPlayer)
        spiderSenseSoundsRandomList = New List(Of NIBSoundPlayer)
        afterSwingAnims = New List(Of String)
        afterSwingAnimsRandomList = New List(Of String)
        possiblePedTargets = New List(Of GTA.Ped)
        possibleVehTargets = New List(Of GTA.Vehicle)

        'AnimSet
        animSetMain = New AnimationSet("spiderman")
        animSetDamage = New AnimationSet("spiderman_damage")

        'Sounds
        For i As Short = 1 To 5
            ' Short i joined with & gives the names web1.wav to web5.wav, so five players are
            ' made. The spider-sense loop below makes four.
            webSounds.Add(New NIBSoundPlayer(".\Scripts\Spiderman Files\Sounds\web" & i & ".wav"))
        Next
        For i As Short = 1 To 4
            spiderSenseSounds.Add(New NIBSoundPlayer(".\Scripts\Spiderman Files\Sounds\spidersense" & i & ".wav"))
        Next
        photoSound = New NIBSoundPlayer(".\Scripts\Spiderman Files\Sounds\shutter.wav")

        'Textures, drawn as text when missing
        Try
            ' ReadAllBytes throws on a missing or unreadable file, which jumps to the Catch and
            ' skips any texture not yet loaded.
            texTarget = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\Spiderman Files\Textures\target.png"))
            texTargetG = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\Spiderman Files\Textures\target_ground.png"))
            texCrosshair = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\Spiderman Files\Textures\crosshair.png"))
            bTexturesOk = True
        Catch ex As Exception
            bTexturesOk = False
        End Try

        'Screen
        targetFont = New GTA.Font(20.0F)
        photoFont = New GTA.Font(24.0F)
        screenCenter = New GTA.Vector2(Game.Resolution.Width / 2, Game.Resolution.Height / 2)
        ' The photo preview fills half the screen, right of the menu.
        photoSize = New GTA.Vector2(Game.Resolution.Width * 0.5, Game.Resolution.Height * 0.5)
        photoPos = New GTA.Vector2(Game.Resolution.Width * 0.7, Game.Resolution.Height * 0.5)

        'Targets: the ped and vehicle spheres sit one radius ahead, so they reach twice as far
        maxDistTargetPed = 20
        maxDistTargetVehicles = 100
        maxDistTargetGround = 50
        ' Counted in timer100MsTick calls: candidates every second, the target every 200 ms.
        timeReloadTargets = 10
        timeSetTargets = 2
        ' Set to 10 here, once, in the constructor.
        webSwingDistance = 10

        'Others
        helicopterHangOnStartup = True
        windSoundID = -1
        bStartWindSound = True
        nextJumpIdleAnimStartTime = 0.8
        nextJumpIdleAnimTime = 0.9
        nextJumpIdleAnimCoef = 1

        'Events
        AddHandler MyBase.Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler MyBase.ConsoleCommand, AddressOf console_CMD
        AddHandler MyBase.PerFrameDrawing, AddressOf GraphicsEventHandler

        'Mod menu
        BindScriptCommand("modMenuAdded", AddressOf modMenuAdded)
        BindScriptCommand("mainMenuShow", AddressOf mainMenuShow)
        BindScriptCommand("mainMenuClose", AddressOf mainMenuClose)
        ' Blocks the constructor for up to about one second.
        waitForModMenuResponse()

        ' bPowersOn is False here, so the toggle turns the powers on. Passing True shows the
        ' loading message and waits 500 ms first.
        If bStartWithPowersOn Then togglePowers(True)

    End Sub

    ''' <summary>
    ''' Fills the suits page from suit_*.ini files and writes a sample file when none yields a suit.
    ''' </summary>
    Private Sub loadSuits()
        Try
            ' The folder is created if missing, so GetFiles below runs on an empty folder instead
            ' of throwing.
            If Not System.IO.Directory.Exists(".\Scripts\Spiderman Files\Suits\") Then System.IO.Directory.CreateDirectory(".\Scripts\Spiderman Files\Suits\")
            Dim d As New System.IO.DirectoryInfo(".\Scripts\Spiderman Files\Suits\")

            ' Windows pattern matching ignores case, so the sample written as Suit_sample.ini is
            ' also found on later runs.
            Dim dInfoArray() As System.IO.FileInfo = d.GetFiles("suit_*.ini")

            For Each foundFile As System.IO.FileInfo In dInfoArray
                ' A per-file Try, so a broken ini file skips only that suit.
                Try
                    Dim ini As New CustomIniFile(foundFile.FullName)

                    ' Files with an empty name are skipped.
                    If ini.settingsGetString("name", "suit", "", True) <> "" Then
                        Dim newSuit As New TSuit(ini.settingsGetString("model", "suit", "", True))
                        ' Suits whose TSuit reports bOK False are not listed.
                        If newSuit.bOK Then
                            ' An unnamed suit gets "Suit N", where N is the current count plus
                            ' one: with two suits listed, the next becomes "Suit 3". The image
                            ' defaults to suit.png, and the TSuit object is stored as the item's
                            ' data.
                            mSuits.addItem("", ini.settingsGetString("name", "suit", "Suit " & (mSuits.count() + 1), True), "", "", ini.settingsGetString("image", "suit", "suit.png", True), newSuit)
                        End If
                    End If
                Catch
                End Try
            Next

            'Zero suits found, add sample
            If mSuits.count = 0 Then
                Dim ini As New CustomIniFile(".\Scripts\Spiderman Files\Suits\Suit_sample.ini")
                ini.settingsGetString("name", "suit", "Suit sample (Playerped.rpf, use in missions)", True)
                ini.settingsGetString("model", "suit", "", True)
                ini.settingsGetString("image", "suit", "", True)

                ' Unlike the loop, the sample suit is added without checking bOK.
                Dim newSuit As New TSuit(ini.settingsGetString("model", "suit", "", True))
                mSuits.addItem("", ini.settingsGetString("name", "suit", "Suit " & (mSuits.count() + 1), True), "", "", ini.settingsGetString("image", "suit", "suit.png", True), newSuit)
            End If
        Catch ex As Exception
            ' Catches folder-level errors such as failing to create or read the directory.
            debugMsg("Error loading suits: " & ex.Message, 5000, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a loading message, pauses 500 ms, empties the photo list and the current preview, then
    ''' scans photo_*.jpg. Errors for single files and for the folder are swallowed.
    ''' </summary>
    Private Sub loadPhotos()
        msg("Loading photos...", 5000)
        waitEx(500)

        ' The preview reference is dropped together with the list, so nothing points at a cleared
        ' photo.
        actualPhotoOnScreen = Nothing
        photos.Clear()

        Try
            If Not System.IO.Directory.Exists(".\Scripts\Spiderman Files\Photos\") Then System.IO.Directory.CreateDirectory(".\Scripts\Spiderman Files\Photos\")
            Dim d As New System.IO.DirectoryInfo(".\Scripts\Spiderman Files\Photos\")
            Dim dInfoArray() As System.IO.FileInfo = d.GetFiles("photo_*.jpg")

            For Each foundFile As System.IO.FileInfo In dInfoArray
                Dim photo As TPhoto
                Try
                    photo = New TPhoto(foundFile.FullName)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        ' A blank message for 100 ms replaces the loading text.
        msg("", 100)
    End Sub

    ''' <summary>
    ''' Hides every world object of the given model: each is detached, released to the game and made
    ''' invisible. A per-object Try keeps one failing object from stopping the rest.
    ''' </summary>
    Private Sub clearObject(ByVal sModel As String)
        Dim arrayObjects() As GTA.Object

        arrayObjects = GTA.World.GetAllObjects(sModel)

        For Each o As GTA.Object In arrayObjects
            Try
                If Exists(o) Then
                    o.Detach()
                    o.NoLongerNeeded()
                    o.Visible = False
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sets this script's GUID so the menu can address replies, then resends "add" every 100 ms
    ''' until modMenuAdded sets bAddedToModsList or 1000 ms pass. That is roughly ten attempts at
    ''' most.
    ''' </summary>
    Private Sub waitForModMenuResponse()
        Try
            Me.GUID = New System.Guid("eef58aaf-df9e-4713-ac2b-246019d8c9a5")

            Dim timeout As DateTime = Now

            While bAddedToModsList = False AndAlso Now.Subtract(timeout).TotalMilliseconds < 1000
                Me.SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString(), "Spiderman IV", ".\Scripts\Spiderman Files\icon.png")

                ' Wait yields to the script host between attempts instead of spinning.
                Wait(100)
            End While
        Catch ex As Exception
            debugMsg(myNative.getScriptName & " error adding menu item: " & ex.Message, 5000, True, True)
        End Try
    End Sub

    'EVENTS
    Private Sub modMenuAdded(sender As Script, Parameter As GTA.ObjectCollection)
        bAddedToModsList = True
    End Sub

    Private Sub mainMenuShow(sender As Script, Parameter As GTA.ObjectCollection)
        showMenu()
    End Sub

    ''' <summary>
    ''' Hides all three pages, whichever was open, and drops the photo preview.
    ''' </summary>
    Private Sub mainMenuClose(sender As Script, Parameter As GTA.ObjectCollection)
        mMenu.Hide()
        mControls.Hide()
        mSuits.Hide()

        actualPhotoOnScreen = Nothing
    End Sub

    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        ' Unlike msg, this prints directly through a game native. The time is in milliseconds.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    ''' <summary>
    ''' Every key press is passed to fakeKeyDown, but only while bModOK is True.
    ''' </summary>
    Private Sub keyDown(sender As Object, e As GTA.KeyEventArgs)
        'Cheat control
        If bModOK = False Then
            Exit Sub
        End If

        fakeKeyDown(e.Key)
    End Sub

    ''' <summary>
    ''' Linear in distance: 10 gives 0.155 / 2.49 ≈ 0.062, and 100 gives about 0.622.
    ''' </summary>
    Private Function getWebMaxAnimTime(ByVal distance As Double) As Double
        Return (distance * 0.0155) / 2.49
    End Function

    ''' <summary>
    ''' Health and camera heading are captured first and restored after the model swap. The screen
    ''' fades to black only when the model actually changes, and doFade records this so the
    ''' fade-back at the end matches.
    ''' </summary>
    Private Sub changePlayerModel(ByVal suit As TSuit)
        Dim doFade As Boolean = False
        Dim playerHealth As Integer
        Dim camHeading As Double

        playerHealth = Player.Character.Health
        camHeading = GTA.Game.CurrentCamera.Heading

        Try
            ' A suit with playerPed set means the start-up model, so mPlayerModel is restored and
            ' its components reset.
            If suit.playerPed = True Then
                If Player.Model.Hash <> mPlayerModel.Hash Then
                    fadeScreenToBlack(500)
                    waitEx(500)
                    doFade = True

                    Player.Model = mPlayerModel
                End If

                'Restore char skin and rekop
                Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character)

            Else
                If Player.Model.Hash <> suit.mModel.Hash Then
                    msgEx("", 100)
                    msg("Loading model...", 3000)
                    ' Requests the model, then polls every 10 ms. After 3000 ms bTimeout ends the
                    ' loop, and after a one-second pause with a message the swap is attempted
                    ' anyway.
                    Native.Function.Call("REQUEST_MODEL", suit.mModel.Hash)

                    Dim timeout As DateTime = Now
                    Dim bTimeout As Boolean = False
                    While Not Native.Function.Call(Of Boolean)("HAS_MODEL_LOADED", suit.mModel.Hash)
                        Wait(10)
                        bTimeout = (Now.Subtract(timeout).TotalMilliseconds > 3000)
                        If bTimeout Then
                            Exit While
                        End If
                    End While
                    msg("", 100)

                    If bTimeout Then
                        debugMsg("Error loading model, trying anyway...", 5000, True, True)
                        waitEx(1000)
                    End If

                    fadeScreenToBlack(500)
                    waitEx(500)
                    doFade = True

                    Player.Model = suit.mModel
                Else
                    ' Choosing the current suit changes nothing and causes no fade.
                    msg("You already is using this suit.", 3000)
                End If
            End If

        Catch ex As Exception
            debugMsg("Error setting Suit: " & ex.Message, 5000, True, True)
        End Try

        ' MaxHealth is raised to 500 before health is restored so that values above 100 fit. For
        ' example, 450 before the swap and a lower value after leads back to 450.
        If Player.Character.Health <> playerHealth Then
            Player.MaxHealth = 500
            Player.Character.Health = playerHealth
        End If

        ' The heading was read in degrees, and this native is given radians through
        ' DegreeToRadian.
        Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(camHeading))

        ' Runs even if the swap threw, because the Catch above does not leave the method. A black
        ' fade is therefore undone whenever one was started.
        If doFade Then fadeScreenBackToNormal(500)
    End Sub

    ''' <summary>
    ''' Hides and freezes the object instead of deleting it. The Try also absorbs a Nothing
    ''' argument, which happens on the first power-on before any web object exists.
    ''' </summary>
    Private Sub deleteObject(ByVal o As GTA.Object)
        Try
            o.Detach()
            o.Collision = False
            o.FreezePosition = True
            o.Position = o.Position.ToGround()
            o.Visible = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Flips bPowersOn, then resets shared state for both directions: heading fix, animation set,
    ''' unfrozen player, hidden air object, menu text and the old web objects. The branch for the
    ''' new state follows.
    ''' </summary>
    Private Sub togglePowers(Optional ByVal bStartup As Boolean = False)
        bPowersOn = Not bPowersOn

        deactivateCamAux()
        If bPowersOn = True Then
            'Intro message
            If bStartup Then
                debugMsg("Loading SpidermanIV...", 5000, True, True)
                waitEx(500)
            End If
        End If

        'Change model
        Try
            setHeadingFix()

            Player.Character.Animation.Play(animSetMain, "", 8.0, GTA.AnimationFlags.Unknown0x01)
            Player.Character.FreezePosition = False

            hideAirObject()

            ' Keeps the "modon" menu row showing the new state.
            mMenu.findItem("modon").descriptionAdd = CStr(bPowersOn)

            ' The previous web and wall objects are hidden on every toggle. On power-on, fresh
            ' ones are fetched further down.
            deleteObject(webObjectRightAux)
            deleteObject(webSwingModelLeft)
            deleteObject(webSwingModelRight)
            deleteObject(wallCheckObject)

            If bPowersOn Then
                msg("Powers On...", 3000)
                ' Powers-on sets health to the full 500 with 100 armor, whatever the health was
                ' before.
                Player.MaxHealth = 500
                Player.Character.Health = 500
                Player.Character.Armor = 100

                getAObject(webSwingModelLeft, sWebObject)
                getAObject(webSwingModelRight, sWebObject)
                getAObject(webObjectRightAux, "cj_cash_pile_1")

                'Default Player Model
                If Exists(initialSuit) Then changePlayerModel(initialSuit)
            Else
                msg("Powers Off...", 3000)

                ' Powers-off mirrors changePlayerModel: it captures health and heading, restores
                ' the start-up model and heading, drops MaxHealth back to 100, and then puts
                ' health back.
                Dim playerHealth As Integer
                Dim camHeading As Double
                playerHealth = Player.Character.Health
                camHeading = GTA.Game.CurrentCamera.Heading

                Player.Model = mPlayerModel
                Native.Function.Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(camHeading))

                Player.MaxHealth = 100
                Player.Character.Health = playerHealth

                'Restore char skin and rekop
                Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character)
            End If

        Catch ex As Exception
            ' A failure anywhere in the swap lands here. bPowersOn has already been flipped by
            ' then.
            debugMsg("Error setting player model: " & ex.Message, 5000, True, True)
        End Try
    End Sub

End Class

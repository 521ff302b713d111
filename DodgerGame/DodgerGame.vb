' Runs a one-on-one tank duel in a Windows form with Direct3D, DirectInput and DirectSound. Main
' shows the form and InitInput acquires the mouse. InitializeGraphics then creates the device and
' loads meshes, the map, particle templates, weapons and sounds, drawing a loading bar as it goes.
' After that each OnPaint draws one frame and invalidates the form to ask for the next. Every
' position is kept relative to the player: CamX and CamY are the negated player position, the eye
' stays fixed, and the scene is shifted by them and turned by ViewAxis1, so the player's tank is
' always drawn at the origin. After presenting, OnPaint runs the movement, bounds, view,
' collision, track, input and AI updates, most scaled by TimeFactor; all file reading shares VB
' file number 1, so one file must be closed before the next is opened.
Imports Microsoft.DirectX

Public Class DodgerGame

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Opaque with AllPaintingInWmPaint stops Windows Forms from erasing the background before
        ' OnPaint, so nothing is painted over the Direct3D frame between presents.
        Me.SetStyle(Windows.Forms.ControlStyles.Opaque Or Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    ''' <summary>
    ''' Mouse device that UpdateInput reads each frame; InitInput creates and acquires it, and Main
    ''' calls InitInput before InitializeGraphics.
    ''' </summary>
    Public diDev As Microsoft.DirectX.DirectInput.Device
    Private device As Microsoft.DirectX.Direct3D.Device = Nothing
    Private dsDev As Microsoft.DirectX.DirectSound.Device
    ''' <summary>
    ''' Angle in radians between Direction and the yaw that the tank model and the view need.
    ''' UpdateViewAxis eases ViewAxis1 toward Direction minus this value, and UpdateInput also uses
    ''' it as a case's launch height.
    ''' </summary>
    Private Const dir2axis = 1.6F
    ''' <summary>
    ''' Divisor of pi for the projection's field of view: 4 gives pi/4 (45 degrees). During slow
    ''' motion UpdateSpeed raises it toward 6 (30 degrees), which narrows the view.
    ''' </summary>
    Private FieldOfView As Single
    Dim lst As Microsoft.DirectX.Direct3D.Texture
    Private spr As Microsoft.DirectX.Direct3D.Sprite
#Region "Particles"
    ''' <summary>
    ''' Highest BlockMesh index. InitializeGraphics fills slots 1 to 6, one per map code plus 1, as
    ''' DrawLevel indexes them.
    ''' </summary>
    Const numBlocks As Byte = 15
    ''' <summary>
    ''' ViewAxis1 is the yaw and ViewAxis2 the pitch applied to every world transform after the
    ''' player offset, so together they turn the whole scene about the player.
    ''' </summary>
    Dim ViewAxis1, ViewAxis2 As Single
    ''' <summary>
    ''' One live particle or saved template. Pos is in world units with Y as height and Z as world
    ''' Y; TexNum indexes parTexts; Blend is the starting opacity from 0 to 1; Size is a uniform
    ''' scale; Time is the age and TimeTotal the life, both in the units DrawParticles adds; Vec is
    ''' the movement per frame at TimeFactor 1.
    ''' </summary>
    Structure Particle
        Dim Pos As Microsoft.DirectX.Vector3
        Dim TexNum As Byte
        Dim Blend As Single
        Dim Size As Single
        Dim Time As Single
        Dim TimeTotal As Single
        Dim Vec As Microsoft.DirectX.Vector3

    End Structure
    ''' <summary>
    ''' Count of live particles in par, used from slot 1. par has 10001 slots, so parNum must stay
    ''' at or below 10000, as must dist, which shares its indexes.
    ''' </summary>
    Dim parNum As Long
    Dim par(10000) As Particle
    Dim parTexts(15) As Microsoft.DirectX.Direct3D.Texture
    ''' <summary>
    ''' Templates from particles.ini: SavedSys(system, sub), with the system's name in SSysName, its
    ''' sub count in SSysSubNum and per-sub jitter ranges in SSysPosFactor and SSysVecFactor. Both
    ''' indexes start at 1, with room for 128 systems of 500 subs.
    ''' </summary>
    Dim SavedSys(128, 500) As Particle
    Dim SSysSubNum(128) As Long
    Dim SSysNum As Long = 0
    Dim SSysName(128) As String
    Dim SSysPosFactor(128, 500) As Microsoft.DirectX.Vector3
    Dim SSysVecFactor(128, 500) As Microsoft.DirectX.Vector3
#End Region
    ''' <summary>
    ''' Block meshes indexed by map code plus 1. blockMats(b) and blockTexts(b) are the per-subset
    ''' arrays that LoadMesh fills for BlockMesh(b).
    ''' </summary>
    Dim BlockMesh(numBlocks) As Microsoft.DirectX.Direct3D.Mesh
    Dim blockMats()() As Microsoft.DirectX.Direct3D.Material
    Dim blockTexts()() As Microsoft.DirectX.Direct3D.Texture

    ''' <summary>
    ''' Each mesh below has matching material and texture arrays that LoadMesh fills and the draw
    ''' code walks subset by subset. carMesh and turMesh serve both tanks.
    ''' </summary>
    Dim carMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim carMats() As Microsoft.DirectX.Direct3D.Material
    Dim carTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim turMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim turMats() As Microsoft.DirectX.Direct3D.Material
    Dim turTexts() As Microsoft.DirectX.Direct3D.Texture

    ''' <summary>
    ''' mgh and mgb are the player's weapon head and body, and the E variants are the opponent's;
    ''' ReloadMinigun loads all four from the chosen weapons' folders.
    ''' </summary>
    Dim mghMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim mghMats() As Microsoft.DirectX.Direct3D.Material
    Dim mghTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim mgbMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim mgbMats() As Microsoft.DirectX.Direct3D.Material
    Dim mgbTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim mghEMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim mghEMats() As Microsoft.DirectX.Direct3D.Material
    Dim mghETexts() As Microsoft.DirectX.Direct3D.Texture

    Dim mgbEMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim mgbEMats() As Microsoft.DirectX.Direct3D.Material
    Dim mgbETexts() As Microsoft.DirectX.Direct3D.Texture

    Dim pntMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim pntMats() As Microsoft.DirectX.Direct3D.Material
    Dim pntTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim shellMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim shellMats() As Microsoft.DirectX.Direct3D.Material
    Dim shellTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim rocketMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim rocketMats() As Microsoft.DirectX.Direct3D.Material
    Dim rocketTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim bulletMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim bulletMats() As Microsoft.DirectX.Direct3D.Material
    Dim bulletTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim bulletEMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim bulletEMats() As Microsoft.DirectX.Direct3D.Material
    Dim bulletETexts() As Microsoft.DirectX.Direct3D.Texture

    Dim mgsMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim mgsMats() As Microsoft.DirectX.Direct3D.Material
    Dim mgsTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim rlhMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim rlhMats() As Microsoft.DirectX.Direct3D.Material
    Dim rlhTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim tdsMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim tdsMats() As Microsoft.DirectX.Direct3D.Material
    Dim tdsTexts() As Microsoft.DirectX.Direct3D.Texture

    Dim envMesh As Microsoft.DirectX.Direct3D.Mesh
    Dim envmeshMaterials() As Microsoft.DirectX.Direct3D.Material
    Dim envmeshTextures() As Microsoft.DirectX.Direct3D.Texture

    ''' <summary>
    ''' Shells in flight fill slots 1 to ShellNum, with world positions and headings as
    ''' MoveProjectiles reads them. A removal shifts the later slots down so the slots stay packed.
    ''' The rocket and bullet arrays below use the same layout.
    ''' </summary>
    Dim ShellX(100), ShellY(100), ShellDir(100) As Single
    Dim ShellSpeed As Single = 2.5
    Dim ShellLastShot As Single
    Dim oppShellLastShot As Single
    Dim ShellNum As Long = 0
    ''' <summary>
    ''' MoveProjectiles drops a projectile once it is farther than this from the player.
    ''' </summary>
    Dim ShellHideDist As Single = 800
    ''' <summary>
    ''' False for a projectile the player fired and True for the opponent's. UpdateCollisions lets
    ''' each side's projectiles hurt only the other tank.
    ''' </summary>
    Dim ShellOwner(100) As Boolean
    Dim ShellDamage As Long = 100
    ''' <summary>
    ''' Seconds between shells at TimeFactor 1. The firing checks divide it by TimeFactor, so at 0.5
    ''' a reload takes 8 seconds of timer time.
    ''' </summary>
    Const ShellReloadTime As Integer = 4

    Dim RocketX(100), RocketY(100), RocketDir(100) As Single
    Dim RocketSpeed As Single = 1
    Dim RocketLastShot As Single
    Dim oppRocketLastShot As Single
    Dim RocketNum As Long = 0
    Dim RocketHideDist As Single = 800
    Dim RocketOwner(100) As Boolean
    Dim RocketDamage As Long = 100
    ''' <summary>
    ''' Seconds between rockets at TimeFactor 1, scaled by TimeFactor in the same way as shells.
    ''' </summary>
    Const RocketReloadTime As Integer = 8

    Dim BulletX(1000), BulletY(1000), BulletDir(1000) As Single
    Dim BulletSpeed As Single = 2
    Dim BulletLastShot As Single
    Dim oppBulletLastShot As Single
    Dim BulletNum As Long = 0
    Dim BulletHideDist As Single = 800
    Dim BulletOwner(1000) As Boolean
    Dim BulletDamage As Long = 2
    ''' <summary>
    ''' Minimum seconds between bullets; ReloadMinigun replaces both values with the chosen weapons'
    ''' MinigunWSpeed.
    ''' </summary>
    Dim BulletReloadTime = 0.03
    Dim BulletEReloadTime = 0.03

    ''' <summary>
    ''' Three degrees in radians, about 0.0524.
    ''' </summary>
    Const MinigunAccuracy As Single = 3 / 180 * 3.1415926
    ''' <summary>
    ''' Whether the player's and the opponent's weapons spin their heads and throw cases. Each is
    ''' set when that weapon's second field in weapon_p.ini is "y".
    ''' </summary>
    Dim IsMinigun As Boolean
    Dim IsEMinigun As Boolean


    ''' <summary>
    ''' Minigun cases. X and Z are world X and Y, Y is the height, DirX, DirY and DirZ are tumble
    ''' angles, and mgsYSpeed is the upward speed that FlyDebris lowers by gravity. New cases go in
    ''' at mgsNum + 1.
    ''' </summary>
    Dim mgsX(100000), mgsY(100000), mgsZ(100000), mgsDirX(100000), mgsDirY(100000), mgsDirZ(100000), mgsDir(100000) As Single
    Dim mgsSpeed As Single = 0.05
    Dim mgsNum As Long = 0
    Dim mgsYSpeed(100000) As Single
    ''' <summary>
    ''' Debris from shell and rocket hits, laid out like the cases above.
    ''' </summary>
    Dim tdsX(100000), tdsY(100000), tdsZ(100000), tdsDirX(100000), tdsDirY(100000), tdsDirZ(100000), tdsDir(100000) As Single
    Dim tdsSpeed As Single = 0.05
    Dim tdsNum As Long = 0
    Dim tdsYSpeed(100000) As Single

    ''' <summary>
    ''' Opponent state, stored negated like CamX and CamY, so its world position is (-oppX, -oppY).
    ''' oppDir is the hull heading and oppTurDir the turret angle, both in radians.
    ''' </summary>
    Dim oppX, oppY, oppDir, oppTurDir As Single

    Dim oppSpeed As Single

    ''' <summary>
    ''' Timer time when the game ended; 0 means it has not been stamped yet.
    ''' </summary>
    Dim WinTime As Single = 0
    ''' <summary>
    ''' Timer time of the last TrackSmoke system. With TrackSmokeDelay at 0.1, a moving tank gets at
    ''' most ten systems a second.
    ''' </summary>
    Dim LastTrackSmoke As Single
    Dim TrackSmokeDelay As Single = 0.1
    ''' <summary>
    ''' Builds a 3D text mesh from the GDI font on each call and draws its single subset at world
    ''' point (x, y, 0), with the material's diffuse, emissive and ambient all set to c. The mesh is
    ''' disposed at once, and the world transform is left at that translation.
    ''' </summary>
    Public Sub DrawText(ByVal f As System.Drawing.Font, ByVal txt As String, ByVal x As Single, ByVal y As Single, ByVal c As System.Drawing.Color)
        Dim mesh As Microsoft.DirectX.Direct3D.Mesh
        mesh = Microsoft.DirectX.Direct3D.Mesh.TextFromFont(device, f, txt, 1.0F, 1 / 100)
        device.Transform.World = Microsoft.DirectX.Matrix.Translation(x, y, 0)
        Dim mat As Microsoft.DirectX.Direct3D.Material
        mat.Diffuse = c
        mat.Emissive = c
        mat.Ambient = c
        device.Material = mat
        mesh.DrawSubset(0)
        mesh.Dispose()
    End Sub
    Sub InitInput()
        diDev = New Microsoft.DirectX.DirectInput.Device(Microsoft.DirectX.DirectInput.SystemGuid.Mouse)
        ' Non-exclusive, background mode reads the mouse while the form lacks focus and without
        ' taking it from other windows. It needs the form's handle, which exists because Main
        ' calls Show first.
        diDev.SetCooperativeLevel(Me, Microsoft.DirectX.DirectInput.CooperativeLevelFlags.NonExclusive Or Microsoft.DirectX.DirectInput.CooperativeLevelFlags.Background)
        diDev.Acquire()
    End Sub
    ''' <summary>
    ''' Draws one full loading frame and presents it: the splash lsTex centred in the window, a bar
    ''' 6.4 pixels wide per percent (p = 50 gives 320 of 640), and the caption in s above the bar.
    ''' It uses lsTex, HUDHealth, DXLoadingFont and spr, so InitializeGraphics calls it only after
    ''' creating all four.
    ''' </summary>
    Private Sub DrawLoadingBar(ByVal p As Single)
        device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.ZBuffer Or Microsoft.DirectX.Direct3D.ClearFlags.Target, Color.Black, 13, 0)
        device.BeginScene()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        ' Source rectangle 1 to 1023 by 1 to 511 of the splash, with its centre (511, 255) as
        ' origin, so the image sits centred on the window.
        spr.Draw(lsTex, New System.Drawing.Rectangle(1, 1, 1023, 511), New Microsoft.DirectX.Vector3(1023 \ 2, 511 \ 2, 1), New Microsoft.DirectX.Vector3(Me.Width / 2, Me.Height / 2, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        spr.Draw(HUDHealth, New System.Drawing.Rectangle(1, 1, 6.4 * p, 15), New Microsoft.DirectX.Vector3(0, 0, 1), New Microsoft.DirectX.Vector3(Me.Width / 2 - 320, Me.Height / 2 + 240, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        DXLoadingFont.DrawText(spr, s, New Rectangle(Me.Width / 2 - 310, Me.Height / 2 + 220, 1000, 1000), Microsoft.DirectX.Direct3D.DrawTextFormat.SingleLine, Color.White)
        spr.End()
        device.EndScene()
        device.Present()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Toggled by H in KeyDown; OnPaint skips DrawHUD while it is False.
    ''' </summary>
    Dim HUDActive As Boolean = True

    Public Sub InitializeGraphics()
        Dim pres As New Microsoft.DirectX.Direct3D.PresentParameters
        ' Only the third line of video.cfg, the multisample level, is kept here; OnDeviceReset
        ' reads the other lines.
        FileOpen(1, Application.StartupPath & "\video.cfg", OpenMode.Input)
        s = LineInput(1)
        s = LineInput(1)
        s = LineInput(1)
        FileClose(1)
        ' Windowed, with a discard swap chain and a 16-bit depth buffer that the device creates
        ' and manages.
        pres.Windowed = True
        pres.SwapEffect = Microsoft.DirectX.Direct3D.SwapEffect.Discard
        pres.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D16
        pres.EnableAutoDepthStencil = True

        ' The third line of video.cfg is the multisample level as a number, the sample count that
        ' the Configurer writes. Non-numeric text gives 0, which means no multisampling.
        pres.MultiSample = Val(s)
        Dim adapter As Integer = Microsoft.DirectX.Direct3D.Manager.Adapters.Default.Adapter
        ' The flags that reach the device end up as hardware vertex processing on a pure device,
        ' because the lines below overwrite the first value.
        Dim flags As Microsoft.DirectX.Direct3D.CreateFlags = Microsoft.DirectX.Direct3D.CreateFlags.SoftwareVertexProcessing
        FieldOfView = 4
        Dim caps As Microsoft.DirectX.Direct3D.Caps = Microsoft.DirectX.Direct3D.Manager.GetDeviceCaps(adapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware)
        flags = Microsoft.DirectX.Direct3D.CreateFlags.HardwareVertexProcessing
        flags = flags Or Microsoft.DirectX.Direct3D.CreateFlags.PureDevice
        device = New Microsoft.DirectX.Direct3D.Device(adapter, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Me, flags, New Microsoft.DirectX.Direct3D.PresentParameters() {pres})
        ' The handler covers later resets. It is also called once by hand so the filters, lighting
        ' and fog are in place from the first frame.
        AddHandler device.DeviceReset, AddressOf Me.OnDeviceReset
        OnDeviceReset(device, Nothing)

        ' The loading font, bar texture, splash and sprite are created before the first
        ' DrawLoadingBar, which draws with all four.
        DXLoadingFont = New Microsoft.DirectX.Direct3D.Font(device, New System.Drawing.Font("Segoe UI", 10.0F, Drawing.FontStyle.Bold, GraphicsUnit.Pixel, CType(0, Byte)))
        HUDHealth = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_health.bmp")
        lsTex = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\ls.bmp")
        spr = New Microsoft.DirectX.Direct3D.Sprite(device)

        ' s is the caption that DrawLoadingBar prints; each stage sets it before redrawing.
        s = "Инициализация движка"
        DrawLoadingBar(0)
        ' Slots 0 to 16; DrawLevel reads slots 1 to 6 as map code plus 1.
        ReDim blockMats(16)
        ReDim blockTexts(16)
        s = "Загрузка: объекты мира"
        DrawLoadingBar(0)
        ' The load order must match LoadLevel's codes, each stored one slot higher: grass 0,
        ' betone 1, wall 2, barrel 3, horwall 4, verwall 5.
        BlockMesh(1) = LoadMesh(device, Application.StartupPath & "\models\grass.x", True, blockMats(1), blockTexts(1))
        DrawLoadingBar(3)
        BlockMesh(2) = LoadMesh(device, Application.StartupPath & "\models\betone.x", True, blockMats(2), blockTexts(2))
        DrawLoadingBar(6)
        BlockMesh(3) = LoadMesh(device, Application.StartupPath & "\models\wall.x", True, blockMats(3), blockTexts(3))
        DrawLoadingBar(9)
        BlockMesh(4) = LoadMesh(device, Application.StartupPath & "\models\barrel.x", True, blockMats(4), blockTexts(4))
        BlockMesh(5) = LoadMesh(device, Application.StartupPath & "\models\horwall.x", True, blockMats(5), blockTexts(5))
        BlockMesh(6) = LoadMesh(device, Application.StartupPath & "\models\verwall.x", True, blockMats(6), blockTexts(6))

        s = "Загрузка: объекты игры"
        DrawLoadingBar(12)

        ' Subsets of the hull textured with TRACK.BMP set trackTexNum1 and trackTexNum2 in
        ' LoadMesh. DrawTank later swaps the animated track frames in for them.
        carMesh = LoadMesh(device, Application.StartupPath & "\models\tank2\tank.x", True, carMats, carTexts)
        DrawLoadingBar(15)
        turMesh = LoadMesh(device, Application.StartupPath & "\models\tank2\turret.x", True, turMats, turTexts)
        DrawLoadingBar(18)

        DrawLoadingBar(21)
        DrawLoadingBar(24)

        shellMesh = LoadMesh(device, Application.StartupPath & "\models\projectile\shell.x", True, shellMats, shellTexts)
        DrawLoadingBar(27)
        rocketMesh = LoadMesh(device, Application.StartupPath & "\models\projectile\rocket.x", True, rocketMats, rocketTexts)
        DrawLoadingBar(30)
        bulletMesh = LoadMesh(device, Application.StartupPath & "\models\projectile\bullet.x", True, bulletMats, bulletTexts)
        DrawLoadingBar(33)
        mgsMesh = LoadMesh(device, Application.StartupPath & "\models\weapon\minigun\shell.x", True, mgsMats, mgsTexts)
        DrawLoadingBar(36)
        tdsMesh = LoadMesh(device, Application.StartupPath & "\models\misc\debrissmall.x", True, tdsMats, tdsTexts)
        DrawLoadingBar(39)
        envMesh = LoadMesh(device, Application.StartupPath & "\models\env.x", True, envmeshMaterials, envmeshTextures)
        DrawLoadingBar(42)
        pntMesh = LoadMesh(device, Application.StartupPath & "\models\misc\pointer.x", True, pntMats, pntTexts)
        DrawLoadingBar(45)
        rlhMesh = LoadMesh(device, Application.StartupPath & "\models\weapon\rocket\launcher.x", True, rlhMats, rlhTexts)

        DrawLoadingBar(48)

        s = "Загрузка карты"
        ' Fills cLevel and the obstacle list, and sets the sizes that CheckBounds and DrawLevel
        ' read.
        LoadLevel("level.map")
        DrawLoadingBar(51)
        ' ViewAxis1 takes Direction while Direction is still 0, before the start heading is set
        ' below. UpdateViewAxis then eases it toward Direction minus dir2axis over the first
        ' frames.
        ViewAxis1 = Direction
        wheelDir = 0
        ' The player starts at world (30, 30) and the opponent at (60, 60), because both positions
        ' are stored negated. Both tanks face pi radians.
        CamX = -30
        CamY = -30
        oppX = -60
        oppY = -60
        Direction = 3.1415926
        oppDir = 3.1415926
        oppTurDir = 1
        s = "Загрузка шрифтов"
        DrawLoadingBar(54)
        FPSFont = New Font("Segoe UI", 20, FontStyle.Bold, GraphicsUnit.Pixel, CType(0, Byte))
        DXHealthFont = New Microsoft.DirectX.Direct3D.Font(device, New System.Drawing.Font("Segoe UI", 10.0F, Drawing.FontStyle.Bold, GraphicsUnit.Pixel, CType(0, Byte)))
        DXWinFont = New Microsoft.DirectX.Direct3D.Font(device, New System.Drawing.Font("Segoe UI", 40.0F, Drawing.FontStyle.Bold, GraphicsUnit.Pixel, CType(0, Byte)))
        DXFPSFont = New Microsoft.DirectX.Direct3D.Font(device, FPSFont)
        ' Starts the timer that every reload, smoke delay and frame-limit check reads.
        Utility.Timer(DirectXTimer.Start)
        FPSLimit = 25

        s = "Загрузка DirectSound"
        DrawLoadingBar(57)
        ' Normal cooperative level on the form; every buffer below shares the same description.
        dsDev = New Microsoft.DirectX.DirectSound.Device()
        dsDev.SetCooperativeLevel(Me, Microsoft.DirectX.DirectSound.CooperativeLevel.Normal)
        DrawLoadingBar(60)
        Dim buf As New Microsoft.DirectX.DirectSound.BufferDescription
        s = "Загрузка звука"
        ' Add some buffer description options
        buf.Control3D = True
        ' GlobalFocus keeps the buffers audible when the form loses focus. ControlFrequency lets
        ' UpdateTimeFactor and OnPaint change the playback rates, and ControlEffects lets
        ' UpdateTimeFactor add the compressor.
        buf.GlobalFocus = True
        buf.ControlEffects = True
        buf.ControlFrequency = True
        buf.ControlVolume = True

        ' Each sound is a secondary buffer paired with a Buffer3D, which PlayAt and the firing
        ' code place relative to the listener.
        sndMissile = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\missile.wav", buf, dsDev)
        sbfMissile = New Microsoft.DirectX.DirectSound.Buffer3D(sndMissile)
        DrawLoadingBar(63)
        sndShot = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\shot.wav", buf, dsDev)
        sbfShot = New Microsoft.DirectX.DirectSound.Buffer3D(sndShot)
        sndMove = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\move.wav", buf, dsDev)
        sbfMove = New Microsoft.DirectX.DirectSound.Buffer3D(sndMove)
        sndExpl = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\expl.wav", buf, dsDev)
        sbfExpl = New Microsoft.DirectX.DirectSound.Buffer3D(sndExpl)
        sndSpark = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\spark.wav", buf, dsDev)
        sbfSpark = New Microsoft.DirectX.DirectSound.Buffer3D(sndSpark)
        DrawLoadingBar(66)
        sndMinigun = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\minigun.wav", buf, dsDev)
        sbfMinigun = New Microsoft.DirectX.DirectSound.Buffer3D(sndMinigun)
        DrawLoadingBar(69)
        ' Formats kept for rate scaling: sndMinigunFormat's rate drives the shot, missile, spark,
        ' engine and machine-gun buffers, and sndMoveFormat's drives the explosion. This format
        ' comes from minigun.wav; ReloadMinigun later replaces sndMinigun but not the format.
        sndMinigunFormat = sndMinigun.Format
        sndMoveFormat = sndMove.Format

        ' The engine loop sits at the listener; OnPaint starts and stops it according to Speed.
        sndMove.SetCurrentPosition(0)
        sbfMove.Position = New Microsoft.DirectX.Vector3()

        ' Both tanks start at 1000, which the HUD shows as a 200-pixel bar.
        MyHealth = 1000
        EnemyHealth = 1000

        s = "Загрузка HUD"
        DrawLoadingBar(72)
        HUD1 = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_4.dds")
        HUD2 = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_1.dds")
        HUD3 = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_2.dds")
        HUD4 = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_3.dds")
        HUDHealth = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_health.bmp")
        HUDReload = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud_reload.tga")
        HUDHealthBar = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud.dds")
        HUDHealthBar2 = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\hud2.dds")
        spr = New Microsoft.DirectX.Direct3D.Sprite(device)

        s = "Загрузка частиц"
        DrawLoadingBar(75)
        ' particles.ini holds the number of systems, then a name line and a sub-particle count per
        ' system, then one value a line per sub-particle: the Particle fields in order (Pos X, Y,
        ' Z, TexNum, Blend, Size, Time, TimeTotal, Vec X, Y, Z), the position jitter X, Y, Z and
        ' the velocity jitter X, Y, Z.
        FileOpen(1, Application.StartupPath & "\particles.ini", OpenMode.Input)
        ' Lines are read strictly in the order the comment above gives, so one missing or extra
        ' line shifts every later value.
        SSysNum = Val(LineInput(1))
        For c = 1 To SSysNum
            SSysName(c) = LineInput(1)
            SSysSubNum(c) = Val(LineInput(1))
            For j = 1 To SSysSubNum(c)
                SavedSys(c, j).Pos = New Vector3(Val(LineInput(1)), Val(LineInput(1)), Val(LineInput(1)))
                SavedSys(c, j).TexNum = Val(LineInput(1))
                SavedSys(c, j).Blend = Val(LineInput(1))
                SavedSys(c, j).Size = Val(LineInput(1))
                SavedSys(c, j).Time = Val(LineInput(1))
                SavedSys(c, j).TimeTotal = Val(LineInput(1))
                SavedSys(c, j).Vec = New Vector3(Val(LineInput(1)), Val(LineInput(1)), Val(LineInput(1)))
                SSysPosFactor(c, j) = New Vector3(Val(LineInput(1)), Val(LineInput(1)), Val(LineInput(1)))
                SSysVecFactor(c, j) = New Vector3(Val(LineInput(1)), Val(LineInput(1)), Val(LineInput(1)))
            Next
        Next
        FileClose(1)
        ' Particle textures take slots 1 to 8, the values that TexNum in particles.ini may use.
        parTexts(1) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exexplo01.dds")
        DrawLoadingBar(77)
        parTexts(2) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exfireball03.dds")
        DrawLoadingBar(79)
        parTexts(3) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exfireball04.dds")
        DrawLoadingBar(81)
        parTexts(4) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exfire01.dds")
        DrawLoadingBar(83)
        parTexts(5) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exexplo03.dds")
        DrawLoadingBar(85)
        parTexts(6) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exsmokepuf01.dds")
        DrawLoadingBar(87)
        parTexts(7) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exsmokepuf02.dds")
        DrawLoadingBar(89)
        DrawLoadingBar(91)
        parTexts(8) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\exsmokepuf03.dds")
        s = "Завершение загрузки"

        ' BlankTex is the plain texture that DrawWhiteness stretches over the window.
        BlankTex = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\blank.jpg")
        DrawLoadingBar(100)

        ' current.cfg gives four weapon indexes, one per line: the player's main gun, the player's
        ' machine gun, the opponent's main gun and the opponent's machine gun. Each one indexes
        ' the tables loaded below.
        FileOpen(1, Application.StartupPath & "\current.cfg", OpenMode.Input)
        s = LineInput(1)
        curMainW = Val(s)
        s = LineInput(1)
        curMinigunW = Val(s)
        s = LineInput(1)
        curEMainW = Val(s)
        s = LineInput(1)
        curEMinigunW = Val(s)
        FileClose(1)

        ' weapon_m.ini holds a count, then a name line and a damage line per weapon, stored from
        ' slot 1. UpdateCollisions subtracts MainWDamage of the firing side's index for each shell
        ' hit.
        FileOpen(1, Application.StartupPath & "\weapon_m.ini", OpenMode.Input)
        s = LineInput(1)
        nMainW = Val(s)
        For j = 1 To nMainW
            s = LineInput(1)
            MainWName(j) = s
            s = LineInput(1)
            MainWDamage(j) = Val(s)
        Next
        FileClose(1)

        ' weapon_p.ini holds a count, then six lines per weapon: name, "y" if it spins, damage,
        ' spread in radians, seconds between shots, and model folder.
        FileOpen(1, Application.StartupPath & "\weapon_p.ini", OpenMode.Input)
        s = LineInput(1)
        nMinigunW = Val(s)
        For j = 1 To nMinigunW
            s = LineInput(1)
            MinigunWName(j) = s
            s = LineInput(1)
            ' Only the entries that the current indexes point at set IsMinigun and IsEMinigun; an
            ' index that matches no entry leaves its flag False.
            If curMinigunW = j Then IsMinigun = s = "y"
            If curEMinigunW = j Then IsEMinigun = s = "y"
            s = LineInput(1)
            MinigunWDamage(j) = Val(s)
            MinigunWAcc(j) = Val(LineInput(1))
            MinigunWSpeed(j) = Val(LineInput(1))
            MinigunWFolder(j) = LineInput(1)
        Next
        FileClose(1)
        ' This call must follow the weapon tables, because it reads MinigunWSpeed and
        ' MinigunWFolder by the current indexes. It must also follow the sound device's creation,
        ' because it builds buffers.
        ReloadMinigun()
        For j = 1 To 22
            ' Str puts a space before a positive number and Trim removes it, so j = 7 gives
            ' track7.jpg.
            trackTex(j) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\track" & Trim(Str(j)) & ".jpg")
        Next
    End Sub
    ''' <summary>
    ''' The device setup that has to be made again after every reset: the texture filters of
    ''' sampler 0 and the lighting that the Configurer writes to video.cfg, and the fog that OnPaint
    ''' switches on for the level.
    ''' </summary>
    Private Sub OnDeviceReset(ByVal sender As Object, ByVal e As EventArgs)
        ' sender is the device that was reset; InitializeGraphics passes the new device itself for
        ' the first call.
        Dim dev As Microsoft.DirectX.Direct3D.Device = sender
        ' video.cfg holds min filter, max filter, anti-aliasing and lighting. A filter letter that
        ' is not one of the Configurer's leaves the device's default.
        FileOpen(1, Application.StartupPath & "\video.cfg", OpenMode.Input)
        Dim filters() As String = {LineInput(1), LineInput(1)}
        ' The third line, the multisample level, is skipped here; InitializeGraphics puts it into
        ' the present parameters.
        LineInput(1)
        dev.RenderState.Lighting = LineInput(1) = "y"
        FileClose(1)
        ' Index 0 sets MinFilter and index 1 sets MagFilter, so lines "a" and "l" give anisotropic
        ' minification and linear magnification.
        For j = 0 To 1
            Dim f As Microsoft.DirectX.Direct3D.TextureFilter = Microsoft.DirectX.Direct3D.TextureFilter.None
            If filters(j) = "a" Then f = Microsoft.DirectX.Direct3D.TextureFilter.Anisotropic
            If filters(j) = "g" Then f = Microsoft.DirectX.Direct3D.TextureFilter.GaussianQuad
            If filters(j) = "l" Then f = Microsoft.DirectX.Direct3D.TextureFilter.Linear
            If filters(j) = "p" Then f = Microsoft.DirectX.Direct3D.TextureFilter.Point
            If filters(j) = "q" Then f = Microsoft.DirectX.Direct3D.TextureFilter.PyramidalQuad
            If f = Microsoft.DirectX.Direct3D.TextureFilter.None Then Continue For
            If j = 0 Then dev.SamplerState(0).MinFilter = f Else dev.SamplerState(0).MagFilter = f
        Next
        ' The level fades into black fog from 30 units up to DrawLevel's 45-unit draw distance.
        dev.RenderState.FogColor = Color.Black
        dev.RenderState.FogTableMode = Microsoft.DirectX.Direct3D.FogMode.Linear
        dev.RenderState.FogStart = 30
        dev.RenderState.FogEnd = 44
    End Sub
    ''' <summary>
    ''' Appends one particle per template sub of the named system, at world point (x, height y, z).
    ''' Each particle copies its template and adds the point, then adds F × r - F/2 on each axis for
    ''' a random r, where F is the sub's SSysPosFactor; F = 2 with r from 0 to 1 spreads it from -1
    ''' to 1.
    ''' </summary>
    Private Sub CreateParticleSystem(ByVal name As String, ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Dim n As Byte = 0
        For c As Byte = 1 To SSysNum
            ' Every match assigns, so among duplicate names the last system wins. An unknown name
            ' leaves n at 0, whose count SSysSubNum(0) is 0, so no particle is made.
            If SSysName(c) = name Then n = c
        Next
        For j As Byte = 1 To SSysSubNum(n)
            ' New particles go in after the last live one; DrawParticles removes them when they
            ' expire.
            parNum = parNum + 1
            par(parNum) = SavedSys(n, j)
            par(parNum).Pos += New Microsoft.DirectX.Vector3(x, y, z)
            par(parNum).Pos.X = par(parNum).Pos.X + SSysPosFactor(n, j).X * Utility.Rnd.NextDouble - SSysPosFactor(n, j).X / 2
            par(parNum).Pos.Y = par(parNum).Pos.Y + SSysPosFactor(n, j).Y * Utility.Rnd.NextDouble - SSysPosFactor(n, j).Y / 2
            par(parNum).Pos.Z = par(parNum).Pos.Z + SSysPosFactor(n, j).Z * Utility.Rnd.NextDouble - SSysPosFactor(n, j).Z / 2
        Next
    End Sub
    ''' <summary>
    ''' Moves and ages the live particles, removes those whose Time has reached TimeTotal, sorts
    ''' the rest by distance to the camera and draws them far to near, each facing the camera,
    ''' scaled by Size and fading from Blend to 0 over its life.
    ''' </summary>
    Private Sub DrawParticles()
        Dim cosView As Single = Math.Cos(ViewAxis1)
        Dim sinView As Single = Math.Sin(ViewAxis1)
        Dim i As Long = 1
        Do While i <= parNum
            par(i).Pos.X = par(i).Pos.X + par(i).Vec.X * TimeFactor
            par(i).Pos.Y = par(i).Pos.Y + par(i).Vec.Y * TimeFactor
            par(i).Pos.Z = par(i).Pos.Z + par(i).Vec.Z * TimeFactor
            ' Age rises by TimeFactor / FPSLimit a frame, about 1/35 at normal speed, so a
            ' TimeTotal of 0.5 lasts roughly 18 frames.
            par(i).Time = par(i).Time + TimeFactor / FPSLimit
            If par(i).Time >= par(i).TimeTotal Then
                ' The last particle takes the free slot and is handled in this pass; the sort
                ' below restores the order.
                par(i) = par(parNum)
                parNum = parNum - 1
            Else
                ' The scene is turned by ViewAxis1 about the player, and the eye sits at
                ' (0, 2.5, 6) after that turn.
                Dim rx As Single = par(i).Pos.X + CamX
                Dim rz As Single = par(i).Pos.Z + CamY
                Dim dx As Single = rx * cosView - rz * sinView
                Dim dz As Single = rx * sinView + rz * cosView - 6
                ' Distance from the eye, stored in dist(i) for SortParticles.
                dist(i) = Math.Sqrt(dx * dx + (par(i).Pos.Y - 2.5) * (par(i).Pos.Y - 2.5) + dz * dz)
                i = i + 1
            End If
        Loop
        ' The sort puts the nearest first, so the loop below runs backward to draw far to near.
        ' Alpha blending needs that order so near sprites blend over far ones.
        SortParticles(1, parNum)
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend Or Microsoft.DirectX.Direct3D.SpriteFlags.ObjectSpace)
        For i = parNum To 1 Step -1
            ' RotationY(-ViewAxis1) undoes the camera turn for the sprite itself, so it faces the eye.
            device.Transform.World = Microsoft.DirectX.Matrix.Scaling(par(i).Size, par(i).Size, par(i).Size) * Microsoft.DirectX.Matrix.RotationY(-ViewAxis1) * Microsoft.DirectX.Matrix.Translation(par(i).Pos.X + CamX, par(i).Pos.Y, par(i).Pos.Z + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.RotationX(ViewAxis2)
            ' Alpha is 255 × Blend × the remaining share of life, so Blend 0.8 at half its life
            ' gives 102.
            spr.Draw(parTexts(par(i).TexNum), Rectangle.Empty, New Vector3(0, 0, 0), New Vector3(0, 0, 0), Color.FromArgb(255 * par(i).Blend * (1 - par(i).Time / par(i).TimeTotal), Color.White))
        Next
        spr.End()
    End Sub
    ''' <summary>
    ''' After a tank explodes the screen flashes white: BlankTex over the whole window with alpha
    ''' ScreenWhite, which falls 0.02 a frame to 0.
    ''' </summary>
    Private Sub DrawWhiteness()
        If ScreenWhite <= 0 Then Exit Sub
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        spr.Draw(BlankTex, New Rectangle(0, 0, Me.Width, Me.Height), New Vector3(0, 0, 1), New Vector3(0, 0, 1), Color.FromArgb(255 * ScreenWhite, Color.White))
        spr.End()
        ' At 0.02 a frame, a flash from 1 lasts 50 frames, about 1.4 seconds at 35 frames a
        ' second.
        ScreenWhite = Math.Max(0, ScreenWhite - 0.02)
    End Sub
    ''' <summary>
    ''' While the tank moves, the track texture steps one of its 22 frames per frame, backwards
    ''' when reversing, and a "TrackSmoke" system rises at the tank every TrackSmokeDelay seconds.
    ''' </summary>
    Private Sub UpdateTracks()
        If Speed = 0 Then Exit Sub
        ' Frames wrap at both ends: 22 + 1 gives 1, and 1 - 1 gives 22.
        curTrackTex = curTrackTex + Math.Sign(Speed)
        If curTrackTex > 22 Then curTrackTex = 1
        If curTrackTex < 1 Then curTrackTex = 22
        ' The smoke is timed by the application clock, not by TimeFactor, so slow motion does not
        ' thin it.
        If Utility.Timer(DirectXTimer.GetApplicationTime) - LastTrackSmoke > TrackSmokeDelay Then
            ' The player's world point is (-CamX, -CamY), because CamX and CamY are negated.
            CreateParticleSystem("TrackSmoke", -CamX, 0, -CamY)
            LastTrackSmoke = Utility.Timer(DirectXTimer.GetApplicationTime)
        End If
    End Sub
    ''' <summary>
    ''' The opponent's muzzle flash, made as the player's shot makes it in UpdateInput.
    ''' </summary>
    Private Sub PartSys_ShellGun(ByVal x As Single, ByVal y As Single)
        CreateParticleSystem("ShellGun", x, 0, y)
    End Sub
    ''' <summary>
    ''' A shell or rocket hit at world point (x, y).
    ''' </summary>
    Private Sub PartSys_ShellGunHit(ByVal x As Single, ByVal y As Single)
        CreateParticleSystem("ShellGunHit", x, 0, y)
        PlayAt(sndExpl, sbfExpl, x, y)
    End Sub
    ''' <summary>
    ''' A bullet hit at world point (x, y).
    ''' </summary>
    Private Sub PartSys_MinigunSparks(ByVal x As Single, ByVal y As Single)
        CreateParticleSystem("MinigunSparks", x, 0, y)
        PlayAt(sndSpark, sbfSpark, x, y)
    End Sub
    ''' <summary>
    ''' A tank blown up at world point (x, y): the camera shakes for a second (see UpdateShaking)
    ''' and the screen flashes white (see DrawWhiteness).
    ''' </summary>
    Private Sub PartSys_TankExplosion(ByVal x As Single, ByVal y As Single)
        CreateParticleSystem("TankExplosion", x, 0, y)
        PlayAt(sndExpl, sbfExpl, x, y)
        ' Shaking counts frames and ShakingInt is the span of the eye's jitter; UpdateShaking
        ' shrinks the span to 0 over those 35 frames.
        Shaking = 35
        ShakingInt = 2
        ScreenWhite = 1
    End Sub
    ''' <summary>
    ''' Plays a sound from its start, placed at the world point's offset from the player as the
    ''' shooting code places sbfShot.
    ''' </summary>
    Private Sub PlayAt(ByVal snd As Microsoft.DirectX.DirectSound.SecondaryBuffer, ByVal sbf As Microsoft.DirectX.DirectSound.Buffer3D, ByVal x As Single, ByVal y As Single)
        snd.Stop()
        sbf.Position = New Microsoft.DirectX.Vector3(x + CamX, 1, y + CamY)
        snd.SetCurrentPosition(0)
        snd.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
    End Sub
    Dim LevelXSize, LevelYSize As Long

    Dim cLevel(,) As Byte
    Dim colX(1000), colY(1000), colR(1000) As Single
    Dim colNum As Long
    ''' <summary>
    ''' Reads maps\s: a width line, a height line, then one line per row with one letter per cell. g
    ''' is 0, b is 1, w is 2, B is 3, h is 4 and v is 5; any other letter or a missing character
    ''' leaves 0. Cells with w and B add obstacles of radius 3, and cells with h and v add obstacles
    ''' of radius 2.
    ''' </summary>
    Private Sub LoadLevel(ByVal s As String)
        ' colNum is reset so a second load starts a fresh obstacle list; colX and its partner
        ' arrays hold up to 1000 obstacles.
        colNum = 0
        FileOpen(1, Application.StartupPath & "\maps\" & s, OpenMode.Input)
        Dim tmp As String = LineInput(1)
        LevelXSize = Val(tmp)
        tmp = LineInput(1)
        LevelYSize = Val(tmp)
        ' Indexes run from 1 to match the loops, so row 0 and column 0 stay unused.
        ReDim cLevel(LevelXSize, LevelYSize)
        For y As Long = 1 To LevelYSize
            tmp = LineInput(1)
            For x As Long = 1 To LevelXSize
                If Mid(tmp, x, 1) = "g" Then cLevel(x, y) = 0
                If Mid(tmp, x, 1) = "b" Then cLevel(x, y) = 1
                If Mid(tmp, x, 1) = "w" Then
                    cLevel(x, y) = 2
                    colNum = colNum + 1
                    ' Cell centres lie 4.01 units apart, starting at -5.99 for cell 1, which is
                    ' the same placement DrawLevel uses; cell 10 sits at 30.1.
                    colX(colNum) = x * 4.01 - 10
                    colY(colNum) = y * 4.01 - 10
                    colR(colNum) = 3
                End If
                If Mid(tmp, x, 1) = "h" Then
                    cLevel(x, y) = 4
                    colNum = colNum + 1
                    colX(colNum) = x * 4.01 - 10
                    colY(colNum) = y * 4.01 - 10
                    colR(colNum) = 2
                End If
                If Mid(tmp, x, 1) = "v" Then
                    cLevel(x, y) = 5
                    colNum = colNum + 1
                    colX(colNum) = x * 4.01 - 10
                    colY(colNum) = y * 4.01 - 10
                    colR(colNum) = 2
                End If
                If Mid(tmp, x, 1) = "B" Then
                    cLevel(x, y) = 3
                    colNum = colNum + 1
                    colX(colNum) = x * 4.01 - 10
                    colY(colNum) = y * 4.01 - 10
                    colR(colNum) = 3
                End If

            Next x
        Next y
        FileClose(1)
    End Sub
    ''' <summary>
    ''' Loads an .x mesh into managed memory and fills meshMaterials and meshTextures with one entry
    ''' per material plus a spare, so loops over GetLength(0) see Length + 1 entries. Textures are
    ''' loaded from the textures folder by the file name stored in the mesh and get generated mip
    ''' levels. Normals are recomputed before the mesh is returned.
    ''' </summary>
    Private Function LoadMesh(ByVal device As Microsoft.DirectX.Direct3D.Device, ByVal file As String, ByRef light As Boolean, ByRef meshMaterials() As Microsoft.DirectX.Direct3D.Material, ByRef meshTextures() As Microsoft.DirectX.Direct3D.Texture) As Microsoft.DirectX.Direct3D.Mesh
        Dim adjacencyStream As Microsoft.DirectX.GraphicsStream
        Dim i As Long
        Dim mesh As Microsoft.DirectX.Direct3D.Mesh
        Dim materials As Microsoft.DirectX.Direct3D.ExtendedMaterial()

        ' Load the mesh from the specified file
        mesh = Microsoft.DirectX.Direct3D.Mesh.FromFile(file, Microsoft.DirectX.Direct3D.MeshFlags.Managed, device, adjacencyStream, materials)

        ' Retrieve the materials and textures
        If ((Not (materials) Is Nothing) AndAlso (materials.Length > 0)) Then
            ReDim meshMaterials(materials.Length)
            ReDim meshTextures(materials.Length)
            For i = 0 To materials.Length - 1
                ' Copy the material
                meshMaterials(i) = materials(i).Material3D
                ' Create the texture if a filename has been specified
                If Not (materials(i).TextureFilename Is Nothing) AndAlso materials(i).TextureFilename <> String.Empty Then
                    meshTextures(i) = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(device, Application.StartupPath & "\textures\" & materials(i).TextureFilename)
                    meshTextures(i).GenerateMipSubLevels()
                    ' Subsets textured with TRACK.BMP, in any letter case, are recorded: the first
                    ' in trackTexNum1 and any later one in trackTexNum2. The fields are shared by
                    ' every call, so a later mesh with that texture overwrites trackTexNum2.
                    If UCase(materials(i).TextureFilename) = "TRACK.BMP" Then
                        If trackTexNum1 = -1 Then trackTexNum1 = i Else trackTexNum2 = i
                    End If
                End If
            Next
        End If


        ' White diffuse, ambient and emissive keep lighting from darkening the textures.
        If light Then
            For i = 0 To meshMaterials.GetLength(0) - 1
                meshMaterials(i).Diffuse = Color.White
                meshMaterials(i).Ambient = Color.White
                meshMaterials(i).Emissive = Color.White
            Next
        End If

        mesh.ComputeNormals()
        Return mesh
    End Function
    Dim FPS As Single
    Dim FPSTime As Single
    Dim DXFPSFont As Microsoft.DirectX.Direct3D.Font
    Dim DXWinFont As Microsoft.DirectX.Direct3D.Font
    Dim DXHealthFont As Microsoft.DirectX.Direct3D.Font
    Dim DXLoadingFont As Microsoft.DirectX.Direct3D.Font
    Dim VA As Boolean = True
    ''' <summary>
    ''' Runs one whole frame. It sets the projection, updates sound and time scaling, draws the
    ''' scene, HUD and particles, and presents. It then runs the game updates for the next frame and
    ''' busy-waits to cap the rate. The Invalidate queues the next paint, so the form's paint cycle
    ''' is the game loop.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Field of view pi / FieldOfView, aspect ratio from the current window size, near plane 1
        ' and far plane 1500.
        device.Transform.Projection = Microsoft.DirectX.Matrix.PerspectiveFovLH(Convert.ToSingle(Math.PI) / FieldOfView, (Me.Width / Me.Height), 1.0F, 1500.0F)
        device.RenderState.StencilEnable = True

        FPSTime = Utility.Timer(DirectXTimer.GetApplicationTime)

        ' From here on, a failing statement is skipped and the frame continues with the next one.
        On Error Resume Next
        If Utility.Timer(DirectXTimer.GetApplicationTime) > 1 Then Started = True
        ' Single-line If: a Speed of 0 stops the engine loop; otherwise the loop starts only when
        ' it is not already playing, so it is not restarted every frame.
        If Speed = 0 Then sndMove.Stop() Else If sndMove.Status.Playing = False Then sndMove.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Looping)
        ' Engine pitch follows speed: with a 44100 Hz format, Speed 0.5 at TimeFactor 1 gives
        ' 22050 Hz.
        sndMove.Frequency = sndMinigunFormat.SamplesPerSecond * Speed * TimeFactor
        FPS += 1
        UpdateTimeFactor()

        ' This comes after UpdateTimeFactor, so pausing holds TimeFactor at 0. On unpause it
        ' climbs back 0.025 a frame and takes 40 frames to reach 1.
        If Stopped Then TimeFactor = 0

        UpdateShaking()

        device.Clear(Microsoft.DirectX.Direct3D.ClearFlags.ZBuffer Or Microsoft.DirectX.Direct3D.ClearFlags.Target, Color.Black, 13, 0)
        device.BeginScene()
        ' Fog covers the level, tanks and projectiles; it is off for the environment mesh and
        ' everything drawn after it.
        device.RenderState.FogEnable = True
        DrawLevel()
        DrawTank()

        DrawEnemy()

        DrawProjectiles()
        device.RenderState.FogEnable = False
        DrawEnv()

        If HUDActive Then DrawHUD()

        DrawLensFlares()

        DrawParticles()
        ' CheckGameOver draws inside the scene and may end the process. DrawWhiteness comes last
        ' so the flash covers the whole frame.
        CheckGameOver()
        DrawWhiteness()
        device.EndScene()
        device.Present()
        Me.Invalidate()



        ' The updates run after Present, so their changes show in the next frame. Pausing skips
        ' all of them, game over also stops the AI, and UpdateCollisions must follow UpdateSpeed
        ' so it can undo this frame's move.
        If Stopped = False Then UpdateSpeed()
        If Stopped = False Then CheckBounds()
        If Stopped = False And VA = True Then UpdateViewAxis()
        If Stopped = False Then UpdateCollisions()
        If Stopped = False Then UpdateTracks()
        If Stopped = False Then UpdateInput()
        If GameOver = False And Stopped = False Then UpdateAI()

        ' Busy-waits until 1/35 second (about 28.6 ms) has passed since FPSTime, which was taken
        ' at the start of this frame; a frame that took 10 ms spins about 18.6 ms more. This caps
        ' the rate at 35 frames a second but cannot raise it.
        FPSLimit = 35
        Do Until Utility.Timer(DirectXTimer.GetApplicationTime) - FPSTime >= 1 / FPSLimit
        Loop
        LastFPSTime = Utility.Timer(DirectXTimer.GetApplicationTime)

        ' While paused with the view following, the scene keeps turning 0.01 rad a frame, one full
        ' turn every 628 frames.
        If Stopped And VA Then
            ViewAxis1 = ViewAxis1 + 0.01
        End If
    End Sub
    ''' <summary>
    ''' Frame-rate cap. OnPaint sets it to 35 every frame, and DrawParticles ages particles by
    ''' TimeFactor / FPSLimit.
    ''' </summary>
    Dim FPSLimit As Single
    Dim LastFPSTime As Single
    Dim LastFPS As Long = 16
    Dim LastFPSShowTime As Single = 0


    Dim AIMoveTargetX As Single
    Dim AIMoveTargetY As Single

    Dim AILastDist As Single
    Dim AISign As Single = 1
    Dim AISpeed As Single = 0.13
    ''' <summary>
    ''' Aims and drives the opponent straight at the player. The turret turns toward the bearing sa
    ''' at 0.05 rad a frame outside a ±0.04 dead band, firing a shell within 0.05 rad and a bullet
    ''' within 0.1. The hull turns toward sd at 0.04 rad a frame and moves AISpeed a frame along
    ''' oppDir.
    ''' </summary>
    Sub UpdateAI()
        AIMoveTargetX = CamX
        AIMoveTargetY = CamY
        Dim sx, sy, sd As Single
        ' sx, sy is the player's world point minus the opponent's, because both positions are
        ' stored negated.
        sx = -AIMoveTargetX + oppX
        sy = -AIMoveTargetY + oppY
        sd = Math.Sqrt(sx * sx + sy * sy)
        ' When the tanks share a point, sd is 0, sx / sd is NaN and so are both angles. Every
        ' comparison below is then False, so nothing turns or fires that frame, though the hull
        ' still moves.
        sd = Math.Acos(sx / sd) + 3.1415926
        sd = -sd
        Dim sa As Single = sd - 3.1415926 / 2
        If sy > 0 Then sa = 3.1415926 - sa

        ' One subtraction or addition of 2pi keeps each angle near (-2pi, 2pi); a value more than
        ' one turn beyond that is brought back over later frames.
        If oppTurDir > Math.PI * 2 Then oppTurDir = oppTurDir - Math.PI * 2
        If oppTurDir < -Math.PI * 2 Then oppTurDir = oppTurDir + Math.PI * 2
        If sa > Math.PI * 2 Then sa = sa - Math.PI * 2
        If sa < -Math.PI * 2 Then sa = sa + Math.PI * 2
        ' With sa - oppTurDir = 0.03 the turret holds still, being inside the 0.04 band, and both
        ' guns may fire if they have reloaded.
        If Math.Abs(sa - oppTurDir) < 0.05 Then AIShootShell()
        If Math.Abs(sa - oppTurDir) < 0.1 Then AIShootBullet()
        If oppTurDir < sa - 0.04 Then oppTurDir = oppTurDir + 0.05 * TimeFactor
        If oppTurDir > sa + 0.04 Then oppTurDir = oppTurDir - 0.05 * TimeFactor


        sx = -AIMoveTargetX + oppX
        sy = -AIMoveTargetY + oppY
        sd = Math.Sqrt(sx * sx + sy * sy)
        sd = Math.Acos(sx / sd) + 3.1415926
        sd = -sd
        sa = sd - 3.1415926 / 2
        If sx < 0 Then sa = 3.1415926 - sa

        If oppDir > Math.PI * 2 Then oppDir = oppDir - Math.PI * 2
        If oppDir < -Math.PI * 2 Then oppDir = oppDir + Math.PI * 2
        If sa > Math.PI * 2 Then sa = sa - Math.PI * 2
        If sa < -Math.PI * 2 Then sa = sa + Math.PI * 2

        If oppDir < sd - 0.04 Then oppDir = oppDir + 0.04 * TimeFactor
        If oppDir > sd + 0.04 Then oppDir = oppDir - 0.04 * TimeFactor


        ' The stored value grows along oppDir, so the world position (-oppX, -oppY) moves the
        ' opposite way.
        oppX = oppX + Math.Cos(oppDir) * AISpeed * TimeFactor
        oppY = oppY + Math.Sin(oppDir) * AISpeed * TimeFactor
    End Sub
#Region "AI Functions"
    Private Sub AIShootShell()
        ' The reload is ShellReloadTime / TimeFactor seconds of timer time. At TimeFactor 0 the
        ' limit is infinite and no shell is fired.
        If Utility.Timer(DirectXTimer.GetApplicationTime) - oppShellLastShot > ShellReloadTime / TimeFactor Then
            sndShot.Stop()
            ' The sound is placed at the opponent's offset from the player.
            sbfShot.Position = New Microsoft.DirectX.Vector3(CamX - oppX, 1, CamY - oppY)
            sndShot.SetCurrentPosition(0)
            sndShot.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
            ShellNum += 1
            ' The shell starts one unit from the opponent's centre, in world coordinates like the
            ' player's shells.
            ShellX(ShellNum) = -oppX + Math.Cos(-oppTurDir - Math.PI)
            ShellY(ShellNum) = -oppY + Math.Sin(-oppTurDir - Math.PI)
            ShellDir(ShellNum) = -oppTurDir + 0.02 - Math.PI / 2
            PartSys_ShellGun(-oppX + Math.Cos(-oppTurDir - Math.PI), -oppY + Math.Sin(-oppTurDir - Math.PI))
            ' True marks the shell as the opponent's, so it can hurt only the player.
            ShellOwner(ShellNum) = True
            oppShellLastShot = Utility.Timer(DirectXTimer.GetApplicationTime)
        End If
    End Sub
    Private Sub AIShootBullet()
        ' Fires at the opponent weapon's MinigunWSpeed interval, scaled by TimeFactor; index 0
        ' fires nothing. Each bullet also throws a case from height 1.1, rising at 0.1.
        If Utility.Timer(DirectXTimer.GetApplicationTime) - oppBulletLastShot > MinigunWSpeed(curEMinigunW) / TimeFactor Then
            If curEMinigunW = 0 Then Exit Sub
            sbfEMinigun.Position = New Microsoft.DirectX.Vector3(-oppX + CamX, 1, CamY - oppY)
            sndEMinigun.Stop()
            sndEMinigun.SetCurrentPosition(0)
            sndEMinigun.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
            ' Opponent bullets share the player's bullet arrays and are told apart by BulletOwner
            ' being True.
            BulletNum += 1
            BulletX(BulletNum) = -oppX + Math.Cos(-oppTurDir - Math.PI)
            BulletY(BulletNum) = -oppY + Math.Sin(-oppTurDir - Math.PI)
            BulletDir(BulletNum) = -oppTurDir + 0.02 - Math.PI / 2
            BulletOwner(BulletNum) = True
            mgsNum += 1
            mgsX(mgsNum) = -oppX + Math.Cos(-oppTurDir - Math.PI)
            mgsY(mgsNum) = 1.1
            mgsZ(mgsNum) = -oppY + Math.Sin(-oppTurDir - Math.PI)
            mgsDir(mgsNum) = -oppTurDir + 0.02 + Math.PI / 2
            mgsDirX(mgsNum) = 0
            mgsDirY(mgsNum) = 0
            mgsDirZ(mgsNum) = 0
            mgsYSpeed(mgsNum) = 0.1
            oppBulletLastShot = Utility.Timer(DirectXTimer.GetApplicationTime)
        End If
    End Sub
#End Region

    Dim dist(10000) As Single
    ''' <summary>
    ''' Selection sort of par(min..max) by dist, ascending, moving each particle together with its
    ''' distance. Each pass scans the rest for the smallest distance and swaps it into slot j, so n
    ''' particles cost n(n-1)/2 comparisons: 1000 particles take 499,500 a frame. When min is at
    ''' least max, nothing happens.
    ''' </summary>
    Public Sub SortParticles(ByVal min As Long, ByVal max As Long)
        For j As Long = min To max - 1
            Dim t As Single = dist(j)
            Dim s As Long = j
            For js As Long = j + 1 To max
                If dist(js) < t Then t = dist(js) : s = js
            Next
            Dim tt As Single = dist(j)
            Dim st As Particle = par(j)
            par(j) = par(s)
            par(s) = st
            dist(j) = dist(s)
            dist(s) = tt
        Next
    End Sub
    Dim lensFlares(7) As Microsoft.DirectX.Direct3D.Texture
    Private Sub DrawLensFlares()
    End Sub
    ''' <summary>
    ''' Draws the map plus a 10-cell border of grass on every side; a 20 × 20 map visits 41 × 41 =
    ''' 1681 cells a frame. A cell is drawn when its centre is within 45 units of the player, with
    ''' the extra 1 under the root counting toward that. Walls (b = 3) and barrels (b = 4) are drawn
    ''' at any distance.
    ''' </summary>
    Private Sub DrawLevel()
        Dim b As Byte

        For px As Long = -10 To LevelXSize + 10
            For py As Long = -10 To LevelYSize + 10
                ' b is the map code plus 1, which is the BlockMesh slot; cells outside the map use
                ' 1, grass.
                If px > 0 And px <= LevelXSize And py > 0 And py <= LevelYSize Then b = cLevel(px, py) + 1 Else b = 1
                If Math.Sqrt(Math.Pow((Math.Abs(CamX + px * 4.01 - 10)), 2) + Math.Pow((Math.Abs(CamY + py * 4.01 - 10)), 2) + 1) < 45 Or b = 3 Or b = 4 Then
                    device.Transform.World = Microsoft.DirectX.Matrix.Translation(px * 4.01 - 10 + CamX, 0, py * 4.01 - 10 + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.RotationX(ViewAxis2)
                    For i = 0 To blockMats(b).GetLength(0) - 1
                        device.Material = blockMats(b)(i)
                        device.SetTexture(0, blockTexts(b)(i))
                        BlockMesh(b).DrawSubset(i)
                    Next
                End If

            Next
        Next
    End Sub
    Dim Effect_Metal As Microsoft.DirectX.Direct3D.Effect
    ''' <summary>
    ''' Draws the environment mesh scaled 46 times around the player. It is turned with the view but
    ''' not shifted by CamX and CamY, so it travels with the tank and its distance never changes.
    ''' </summary>
    Private Sub DrawEnv()
        device.Transform.World = Microsoft.DirectX.Matrix.Scaling(46, 46, 46) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.RotationX(ViewAxis2)
        For i = 0 To envmeshMaterials.GetLength(0) - 1
            device.Material = envmeshMaterials(i)
            device.SetTexture(0, envmeshTextures(i))
            envMesh.DrawSubset(i)
        Next
    End Sub
    ''' <summary>
    ''' Moves the shells, rockets and bullets and draws them, then the minigun cases and the debris.
    ''' Nothing else moves them.
    ''' </summary>
    Private Sub DrawProjectiles()
        MoveProjectiles(ShellX, ShellY, ShellDir, ShellOwner, ShellNum, ShellSpeed, ShellHideDist)
        MoveProjectiles(RocketX, RocketY, RocketDir, RocketOwner, RocketNum, RocketSpeed, RocketHideDist)
        MoveProjectiles(BulletX, BulletY, BulletDir, BulletOwner, BulletNum, BulletSpeed, BulletHideDist)
        For i As Long = 1 To ShellNum
            DrawAt(shellMesh, shellMats, shellTexts, ShellX(i), 1, ShellY(i), ShellDir(i), 0, 0)
        Next
        For i As Long = 1 To RocketNum
            DrawAt(rocketMesh, rocketMats, rocketTexts, RocketX(i), 1, RocketY(i), RocketDir(i), 0, 0)
        Next
        ' Opponent bullets use the E mesh that ReloadMinigun loads from the opponent weapon's ini.
        For i As Long = 1 To BulletNum
            If BulletOwner(i) Then
                DrawAt(bulletEMesh, bulletEMats, bulletETexts, BulletX(i), 1, BulletY(i), BulletDir(i), 0, 0)
            Else
                DrawAt(bulletMesh, bulletMats, bulletTexts, BulletX(i), 1, BulletY(i), BulletDir(i), 0, 0)
            End If
        Next
        FlyDebris(mgsX, mgsY, mgsZ, mgsDir, mgsDirX, mgsDirY, mgsDirZ, mgsYSpeed, mgsNum, mgsSpeed, mgsMesh, mgsMats, mgsTexts)
        FlyDebris(tdsX, tdsY, tdsZ, tdsDir, tdsDirX, tdsDirY, tdsDirZ, tdsYSpeed, tdsNum, tdsSpeed, tdsMesh, tdsMats, tdsTexts)
    End Sub
    ''' <summary>
    ''' Advances slots 1 to num speed units a frame along the heading Cos(-d - pi), Sin(-d - pi),
    ''' the direction of the muzzle offset they were fired from. One farther than hideDist from
    ''' the player is removed and the later slots move down.
    ''' </summary>
    Private Sub MoveProjectiles(ByVal x() As Single, ByVal y() As Single, ByVal d() As Single, ByVal owner() As Boolean, ByRef num As Long, ByVal speed As Single, ByVal hideDist As Single)
        Dim i As Long = 1
        Do While i <= num
            x(i) = x(i) + Math.Cos(-d(i) - Math.PI) * speed * TimeFactor
            y(i) = y(i) + Math.Sin(-d(i) - Math.PI) * speed * TimeFactor
            If Math.Sqrt((x(i) + CamX) * (x(i) + CamX) + (y(i) + CamY) * (y(i) + CamY)) > hideDist Then
                ' num is ByRef, so removals lower the caller's count. The slots shift down, so the
                ' next projectile is now at i and is checked in the same pass. At BulletSpeed 2
                ' and hideDist 800, a bullet leaves about 400 frames after leaving a still player.
                For j As Long = i To num - 1
                    x(j) = x(j + 1)
                    y(j) = y(j + 1)
                    d(j) = d(j + 1)
                    owner(j) = owner(j + 1)
                Next
                num = num - 1
            Else
                i = i + 1
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Cases and debris fly out along their Dir, rise with their YSpeed and fall under a gravity of
    ''' 0.01 a frame until they rest on the ground at height 0, tumbling while in the air. z is
    ''' the world Y, y the height.
    ''' </summary>
    Private Sub FlyDebris(ByVal x() As Single, ByVal y() As Single, ByVal z() As Single, ByVal d() As Single, ByVal dx() As Single, ByVal dy() As Single, ByVal dz() As Single, ByVal ySpeed() As Single, ByVal num As Long, ByVal speed As Single, ByVal mesh As Microsoft.DirectX.Direct3D.Mesh, ByVal mats() As Microsoft.DirectX.Direct3D.Material, ByVal texts() As Microsoft.DirectX.Direct3D.Texture)
        For i As Long = 1 To num
            ' Pieces stop moving once they reach height 0 but are still drawn every frame. A hit's
            ' debris (height 1.1, YSpeed 0.1) peaks near 1.65 after 10 frames and lands after
            ' about 29. A case from UpdateInput (1.6, 0.07) lands after about 27.
            If y(i) > 0 Then
                ' Horizontal speed is the shared speed argument, 0.05 a frame for both cases and
                ' debris.
                x(i) = x(i) + Math.Cos(-d(i) - Math.PI) * speed * TimeFactor
                z(i) = z(i) + Math.Sin(-d(i) - Math.PI) * speed * TimeFactor
                y(i) = Math.Max(0, y(i) + ySpeed(i) * TimeFactor)
                ySpeed(i) = ySpeed(i) - 0.01 * TimeFactor
                dx(i) = dx(i) + 0.3 * TimeFactor
                dy(i) = dy(i) + 0.2 * TimeFactor
                dz(i) = dz(i) + 0.1 * TimeFactor
            End If
            DrawAt(mesh, mats, texts, x(i), y(i), z(i), d(i) + dy(i), dx(i), dz(i))
        Next
    End Sub
    ''' <summary>
    ''' Draws a mesh at world point (x, height, z) turned by yaw, pitch and roll, then placed about
    ''' the player as DrawLevel places the blocks.
    ''' </summary>
    Private Sub DrawAt(ByVal mesh As Microsoft.DirectX.Direct3D.Mesh, ByVal mats() As Microsoft.DirectX.Direct3D.Material, ByVal texts() As Microsoft.DirectX.Direct3D.Texture, ByVal x As Single, ByVal height As Single, ByVal z As Single, ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single)
        device.Transform.World = Microsoft.DirectX.Matrix.RotationYawPitchRoll(yaw, pitch, roll) * Microsoft.DirectX.Matrix.Translation(x + CamX, height, z + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.RotationX(ViewAxis2)
        For i = 0 To mats.GetLength(0) - 1
            device.Material = mats(i)
            device.SetTexture(0, texts(i))
            mesh.DrawSubset(i)
        Next
    End Sub
    Dim Blown As Boolean = False
    Dim ScreenWhite As Single = 0
    Dim Shaking As Long = 0
    Dim ShakingInt As Single = 0
    Public HUD1, HUD2, HUD3, HUD4, HUDHealth, HUDReload, HUDHealthBar, HUDHealthBar2 As Microsoft.DirectX.Direct3D.Texture
    Public BlankTex As Microsoft.DirectX.Direct3D.Texture
    ''' <summary>
    ''' Draws the 2D overlay. Health bars for both tanks use 0.2 pixel per point, so 1000 gives 200.
    ''' Then come the rows for shells, bullets and slow-motion time, each a bar, a frame sprite and
    ''' its number, spaced 57 pixels apart from y 3. Between these, a 3D pointer mesh above the tank
    ''' turns toward the opponent.
    ''' </summary>
    Private Sub DrawHUD()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        spr.Draw(HUDHealth, New Rectangle(0, 0, 0.2 * MyHealth, 27), New Vector3(1, 1, 1), New Vector3(3, 3, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        spr.Draw(HUDHealthBar, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(0, 0, 1), Color.White)
        spr.Draw(HUD1, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(-5, -5, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        DXHealthFont.DrawText(spr, Str(MyHealth), New Rectangle(0, 35, 1000, 600), Microsoft.DirectX.Direct3D.DrawTextFormat.NoClip, Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        ' The opponent's bar is right-aligned: its left edge moves right as health drops, keeping
        ' the right end 12 pixels from the window edge.
        spr.Draw(HUDHealth, New Rectangle(0, 0, 0.2 * EnemyHealth, 27), New Vector3(1, 1, 1), New Vector3(Me.Width - 0.2 * EnemyHealth - 12, 3, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        spr.Draw(HUDHealthBar2, New Rectangle(0, 0, 256, 64), New Vector3(0, 0, 1), New Vector3(Me.Width - 64 * 4 - 12, 0, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        DXHealthFont.DrawText(spr, Str(EnemyHealth), New Rectangle(Me.Width - 55, 35, 1000, 600), Microsoft.DirectX.Direct3D.DrawTextFormat.NoClip, Color.White)
        spr.End()

        ' sa is the opponent's bearing from the player, taken from the arccosine and mirrored when
        ' sy > 0. Adding Direction turns the pointer into the tank's frame; the world transform
        ' has no view yaw or player offset, so the pointer stays over the tank.
        Dim sx, sy, sd, sa As Single
        sx = -CamX + oppX
        sy = -CamY + oppY
        sd = Math.Sqrt(sx * sx + sy * sy)
        sa = Math.Acos(sx / sd) + 3.1415926
        If sy > 0 Then sa = 3.1415926 - sa
        device.Transform.World = Microsoft.DirectX.Matrix.RotationY(Direction + sa) * Microsoft.DirectX.Matrix.Translation(0, 5.5, 5) * Microsoft.DirectX.Matrix.Scaling(0.5, 0.5, 0.5)
        For i = 0 To pntMats.GetLength(0) - 1
            device.Material = pntMats(i)
            device.SetTexture(0, pntTexts(i))
            pntMesh.DrawSubset(i)
        Next
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        ' 0.05 × 200 gives 10 pixels per shell, so the starting 20 shells fill 200.
        spr.Draw(HUDHealth, New Rectangle(0, 0, 0.05 * LeftShells * 200, 27), New Vector3(1, 1, 1), New Vector3(3, 60, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        spr.Draw(HUDHealthBar, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(0, 57, 1), Color.White)
        spr.Draw(HUD2, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(0, 55, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        ' The reload overlay shrinks from 200 pixels to 0 over ShellReloadTime: one second after a
        ' shot it is (4 - 1) × 200 / 4 = 150 wide. It uses the unscaled reload time, while
        ' UpdateInput divides by TimeFactor.
        If Utility.Timer(DirectXTimer.GetApplicationTime) - ShellLastShot < ShellReloadTime Then
            spr.Draw(HUDReload, New Rectangle(0, 0, (ShellReloadTime - Utility.Timer(DirectXTimer.GetApplicationTime) + ShellLastShot) * 200 / ShellReloadTime, 27), New Vector3(1, 1, 1), New Vector3(3, 60, 1), Color.White)
        End If
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        DXHealthFont.DrawText(spr, Str(LeftShells), New Rectangle(0, 92, 1000, 600), Microsoft.DirectX.Direct3D.DrawTextFormat.NoClip, Color.White)
        spr.End()

        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        spr.Draw(HUDHealth, New Rectangle(0, 0, 0.2 * LeftBullets, 27), New Vector3(1, 1, 1), New Vector3(3, 117, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        spr.Draw(HUDHealthBar, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(0, 114, 1), Color.White)
        spr.Draw(HUD3, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(0, 113, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        DXHealthFont.DrawText(spr, Str(LeftBullets), New Rectangle(0, 149, 1000, 600), Microsoft.DirectX.Direct3D.DrawTextFormat.NoClip, Color.White)
        spr.End()

        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.None)
        ' LeftSlower counts frames of slow motion, and 500 fills 200 pixels.
        spr.Draw(HUDHealth, New Rectangle(0, 0, LeftSlower / 500 * 200, 27), New Vector3(1, 1, 1), New Vector3(3, 174, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        spr.Draw(HUDHealthBar, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(0, 171, 1), Color.White)
        spr.Draw(HUD4, New Rectangle(0, 0, 210, 64), New Vector3(0, 0, 1), New Vector3(-5, 166, 1), Color.White)
        spr.End()
        spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
        DXHealthFont.DrawText(spr, Str(LeftSlower), New Rectangle(0, 206, 1000, 600), Microsoft.DirectX.Direct3D.DrawTextFormat.NoClip, Color.White)

        spr.End()
    End Sub
    ''' <summary>
    ''' Draws the player's tank at the origin, where the fixed eye looks. The hull is turned by the
    ''' heading and the view yaw, with its track subsets showing the current animation frame. Then
    ''' come the turret with the recoil offset turOff, the launcher when curRocketW is not 0, and
    ''' the machine-gun head and body when curMinigunW is not 1.
    ''' </summary>
    Private Sub DrawTank()
        tankMatrix = Microsoft.DirectX.Matrix.RotationY(0)
        ' Once ViewAxis1 settles at Direction - dir2axis, -Direction + dir2axis + ViewAxis1 + pi
        ' reduces to pi, so the hull keeps the same on-screen heading from frame to frame.
        device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, 0, 0.4) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.RotationX(-Math.PI / 2) * Microsoft.DirectX.Matrix.RotationY(-Direction + dir2axis + ViewAxis1 + Math.PI)

        For i = 0 To carMats.GetLength(0) - 1
            device.Material = carMats(i)
            ' Both track subsets get the same animated frame; an index of -1 matches no subset, so
            ' those subsets keep their loaded texture.
            If i = trackTexNum1 Then device.SetTexture(0, trackTex(curTrackTex)) Else If i = trackTexNum2 Then device.SetTexture(0, trackTex(curTrackTex)) Else device.SetTexture(0, carTexts(i))
            carMesh.DrawSubset(i)
        Next
        ' turOff slides the turret along its barrel axis before the turret yaw turDir is applied.
        ' It is 1 right after a shell and UpdateSpeed lowers it 0.05 a frame, so the recoil lasts
        ' 20 frames.
        device.Transform.World = Microsoft.DirectX.Matrix.RotationX(-Math.PI / 2) * Microsoft.DirectX.Matrix.RotationY(Math.PI) * Microsoft.DirectX.Matrix.Translation(0, 0.31, -4 + turOff) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(0, 0, 1) * Microsoft.DirectX.Matrix.RotationY(-Direction + dir2axis + ViewAxis1 + turDir) * Microsoft.DirectX.Matrix.Translation(0, 0, 0.5)

        For i = 0 To turMats.GetLength(0) - 1
            device.Material = turMats(i)
            device.SetTexture(0, turTexts(i))
            turMesh.DrawSubset(i)
        Next
        If curRocketW <> 0 Then
            device.Transform.World = Microsoft.DirectX.Matrix.Translation(2, 13.1, turOff - 1.5) * Microsoft.DirectX.Matrix.Scaling(0.05, 0.05, 0.05) * Microsoft.DirectX.Matrix.Translation(0, 5.2, 3) * Microsoft.DirectX.Matrix.RotationY(-Direction + dir2axis + ViewAxis1 + turDir) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3)

            For i = 0 To rlhMats.GetLength(0) - 1
                device.Material = rlhMats(i)
                device.SetTexture(0, rlhTexts(i))
                rlhMesh.DrawSubset(i)
            Next
        End If
        ' Weapon index 1 counts as no machine gun, and UpdateInput does not fire it either.
        If curMinigunW <> 1 Then
            If IsMinigun Then
                ' RotationZ(mghAngle) spins the head about its own axis before MinigunMatrix, read
                ' from the weapon's ini, places it on the turret.
                device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, 0, -1.5 + turOff) * Microsoft.DirectX.Matrix.RotationZ(mghAngle) * tankMatrix * MinigunMatrix * Microsoft.DirectX.Matrix.RotationY(-Direction + dir2axis + ViewAxis1 + turDir) * Microsoft.DirectX.Matrix.Translation(0, 0, 0.5)
            Else
                device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, 0, -1.5 + turOff) * tankMatrix * MinigunMatrix * Microsoft.DirectX.Matrix.RotationY(-Direction + dir2axis + ViewAxis1 + turDir) * Microsoft.DirectX.Matrix.Translation(0, 0, 0.5)
            End If
            For i = 0 To mghMats.GetLength(0) - 1
                device.Material = mghMats(i)
                device.SetTexture(0, mghTexts(i))
                mghMesh.DrawSubset(i)
            Next

            device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, 0, -1.5 + turOff) * tankMatrix * MinigunBodyMatrix * Microsoft.DirectX.Matrix.RotationY(-Direction + dir2axis + ViewAxis1 + turDir) * Microsoft.DirectX.Matrix.Translation(0, 0, 0.5)

            For i = 0 To mgbMats.GetLength(0) - 1
                device.Material = mgbMats(i)
                device.SetTexture(0, mgbTexts(i))
                mgbMesh.DrawSubset(i)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws the opponent as DrawTank draws the player, but at the opponent's point relative to the
    ''' player, (-oppX + CamX, -oppY + CamY), turned with the view yaw. The hull uses oppDir and the
    ''' turret oppTurDir, and the weapon uses the E meshes and matrices from ReloadMinigun.
    ''' </summary>
    Private Sub DrawEnemy()
        tankEMatrix = Microsoft.DirectX.Matrix.RotationY(0)
        device.Transform.World = Microsoft.DirectX.Matrix.RotationX(-Math.PI / 2) * Microsoft.DirectX.Matrix.RotationY(-oppDir + dir2axis + Math.PI) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1)
        For i = 0 To carMats.GetLength(0) - 1
            device.Material = carMats(i)
            ' Unlike DrawTank, the hull keeps its loaded textures, so the opponent's tracks do not
            ' animate.
            device.SetTexture(0, carTexts(i))
            carMesh.DrawSubset(i)
        Next
        device.Transform.World = Microsoft.DirectX.Matrix.RotationX(-Math.PI / 2) * Microsoft.DirectX.Matrix.Translation(0, -0.4, 2) * Microsoft.DirectX.Matrix.Translation(0, 0.31, -1) * Microsoft.DirectX.Matrix.RotationY(Math.PI - oppTurDir) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1)
        For i = 0 To turMats.GetLength(0) - 1
            device.Material = turMats(i)
            device.SetTexture(0, turTexts(i))
            turMesh.DrawSubset(i)
        Next
        If curRocketW <> 0 Then
            device.Transform.World = Microsoft.DirectX.Matrix.Translation(2, 13.1, turOff - 1.5) * Microsoft.DirectX.Matrix.Scaling(0.05, 0.05, 0.05) * Microsoft.DirectX.Matrix.Translation(0, 5.2, 3) * Microsoft.DirectX.Matrix.RotationY(-oppDir + dir2axis + ViewAxis1 + oppTurDir) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3)

            For i = 0 To rlhMats.GetLength(0) - 1
                device.Material = rlhMats(i)
                device.SetTexture(0, rlhTexts(i))
                rlhMesh.DrawSubset(i)
            Next
        End If
        ' Same rule as for the player: weapon index 1 draws no machine gun.
        If curEMinigunW <> 1 Then
            If IsEMinigun Then
                device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, 0, 0) * Microsoft.DirectX.Matrix.RotationZ(mghAngle) * Microsoft.DirectX.Matrix.Translation(0, -0.4, -1.5) * tankEMatrix * MinigunEMatrix * Microsoft.DirectX.Matrix.RotationY(-oppTurDir) * Microsoft.DirectX.Matrix.Translation(CamX - oppX, 0, CamY - oppY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.Translation(0, -0.1, 0)
            Else
                device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, 0, 0) * Microsoft.DirectX.Matrix.Translation(0, -0.4, -1.5) * tankEMatrix * MinigunEMatrix * Microsoft.DirectX.Matrix.RotationY(-oppTurDir) * Microsoft.DirectX.Matrix.Translation(CamX - oppX, 0, CamY - oppY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.Translation(0, -0.1, 0)
            End If


            For i = 0 To mghEMats.GetLength(0) - 1
                device.Material = mghEMats(i)
                device.SetTexture(0, mghETexts(i))
                mghEMesh.DrawSubset(i)
            Next

            device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, -0.4, -0.5) * tankEMatrix * MinigunEBodyMatrix * Microsoft.DirectX.Matrix.RotationY(-oppTurDir) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1) * Microsoft.DirectX.Matrix.Translation(0, -0.1, 0)

            For i = 0 To mgbEMats.GetLength(0) - 1
                device.Material = mgbEMats(i)
                device.SetTexture(0, mgbETexts(i))
                mgbEMesh.DrawSubset(i)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws the opponent with the player's machine-gun meshes, placed by fixed offsets and scales
    ''' instead of the matrices from the weapon ini files.
    ''' </summary>
    Private Sub _DrawEnemy()

        device.Transform.World = Microsoft.DirectX.Matrix.RotationX(-Math.PI / 2) * Microsoft.DirectX.Matrix.RotationY(-oppDir + dir2axis + Math.PI) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1)

        For i = 0 To carMats.GetLength(0) - 1
            device.Material = carMats(i)
            device.SetTexture(0, carTexts(i))
            carMesh.DrawSubset(i)
        Next

        device.Transform.World = Microsoft.DirectX.Matrix.Translation(0, -0.4, 2) * Microsoft.DirectX.Matrix.Translation(0, 0.31, -1) * Microsoft.DirectX.Matrix.RotationY(-oppTurDir) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1)

        For i = 0 To turMats.GetLength(0) - 1
            device.Material = turMats(i)
            device.SetTexture(0, turTexts(i))
            turMesh.DrawSubset(i)
        Next

        device.Transform.World = Microsoft.DirectX.Matrix.RotationZ(mghAngle) * Microsoft.DirectX.Matrix.Translation(-2, 6.1, 0) * Microsoft.DirectX.Matrix.Scaling(0.5, 0.5, 0.5) * Microsoft.DirectX.Matrix.Translation(0, 1.91, 3) * Microsoft.DirectX.Matrix.RotationY(-oppTurDir) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1)

        For i = 0 To mghMats.GetLength(0) - 1
            device.Material = mghMats(i)
            device.SetTexture(0, mghTexts(i))
            mghMesh.DrawSubset(i)
        Next
        device.Transform.World = Microsoft.DirectX.Matrix.Translation(-2, 6.1, 0) * Microsoft.DirectX.Matrix.Scaling(0.5, 0.5, 0.5) * Microsoft.DirectX.Matrix.Translation(0, 2.2, 3) * Microsoft.DirectX.Matrix.RotationY(-oppTurDir) * Microsoft.DirectX.Matrix.Scaling(0.3, 0.3, 0.3) * Microsoft.DirectX.Matrix.Translation(-oppX + CamX, 0, -oppY + CamY) * Microsoft.DirectX.Matrix.RotationY(ViewAxis1)

        For i = 0 To mgbMats.GetLength(0) - 1
            device.Material = mgbMats(i)
            device.SetTexture(0, mgbTexts(i))
            mgbMesh.DrawSubset(i)
        Next
    End Sub
    ''' <summary>
    ''' Negated world position of the player: a player at world (30, 30) has CamX = CamY = -30.
    ''' Every draw adds them to world points, which puts the player at the origin.
    ''' </summary>
    Dim CamX, CamY As Single
    ''' <summary>
    ''' Each flag is set by KeyDown and cleared by KeyUp, so it stays True while its key is held.
    ''' </summary>
    Dim MoveForward, MoveLeft, MoveRight, MoveBack, MoveNitro, BackView As Boolean

    ''' <summary>
    ''' Slowing is slow motion, toggled by NumPad0; Stopped pauses the game, toggled by NumPad1.
    ''' </summary>
    Dim Slowing As Boolean = False
    Dim Stopped As Boolean = False
    ''' <summary>
    ''' Resets the view every frame to the fixed eye at (0, 2.5, 6) looking at (0, 1.5, 0). While
    ''' Shaking counts down, the eye also moves by a random offset of up to ±ShakingInt/2 on each
    ''' axis.
    ''' </summary>
    Private Sub UpdateShaking()
        device.Transform.View = Microsoft.DirectX.Matrix.LookAtLH(New Microsoft.DirectX.Vector3(0, 2.5, 6), New Microsoft.DirectX.Vector3(0, 1.5, 0), New Microsoft.DirectX.Vector3(0, 1, 0))
        If Shaking Then
            ' Subtracting ShakingInt / Shaking before the decrement makes the span fall in equal
            ' steps. From 2 over 35 frames it goes 2 × 34/35, then 2 × 33/35, and so on, reaching
            ' 0 together with Shaking.
            ShakingInt -= ShakingInt / Shaking
            Shaking -= 1
            device.Transform.View = Microsoft.DirectX.Matrix.LookAtLH(New Microsoft.DirectX.Vector3((Utility.Rnd.NextDouble - 0.5) * ShakingInt, 2.5 + (Utility.Rnd.NextDouble - 0.5) * ShakingInt, 6 + (Utility.Rnd.NextDouble - 0.5) * ShakingInt), New Microsoft.DirectX.Vector3(0, 1.5, 0), New Microsoft.DirectX.Vector3(0, 1, 0))
        End If
    End Sub
    ''' <summary>
    ''' Runs slow motion. It drains LeftSlower by one a frame while Slowing and eases TimeFactor by
    ''' 0.025 a frame, toward 0.2 while slowing and toward 1 otherwise. It also retunes the sound
    ''' playback rates by TimeFactor.
    ''' </summary>
    Private Sub UpdateTimeFactor()
        If Slowing Then LeftSlower -= 1
        ' With nothing left, switching slow motion on undoes itself in the same call: LeftSlower
        ' goes from 0 to -1 and Slowing turns off again.
        If LeftSlower <= 0 Then Slowing = False
        If LastSlowing <> Slowing Then
            ' DirectSound sets effects only on a stopped buffer, so these sounds stop whenever the
            ' mode changes. Entering slow motion adds a standard compressor to the shot and
            ' missile sounds.
            sndMinigun.Stop()
            sndShot.Stop()
            sndMissile.Stop()
            If Slowing Then
                Dim d(0) As Microsoft.DirectX.DirectSound.EffectDescription
                d(0).GuidEffectClass = Microsoft.DirectX.DirectSound.DSoundHelper.StandardCompressorGuid
                sndMissile.SetEffects(d)
                sndShot.SetEffects(d)
            End If
        End If
        ' Playback runs at twice the format's rate times TimeFactor, so normal speed plays these
        ' sounds at 2× and the 0.2 floor plays them at 0.4×.
        sndMinigun.Frequency = sndMinigunFormat.SamplesPerSecond * TimeFactor * 2
        sndShot.Frequency = sndMinigunFormat.SamplesPerSecond * TimeFactor * 2
        sndMissile.Frequency = sndMinigunFormat.SamplesPerSecond * TimeFactor * 2
        If Slowing Then
            sndExpl.Frequency = sndMoveFormat.SamplesPerSecond * TimeFactor
        Else
            sndExpl.Frequency = sndMoveFormat.SamplesPerSecond * TimeFactor * 2
        End If
        sndSpark.Frequency = sndMinigunFormat.SamplesPerSecond * TimeFactor * 2


        ' From 1, the drop to 0.2 takes 32 frames (0.8 / 0.025), and the climb back takes as many.
        ' The third rule brings down values above 1.
        If Slowing And TimeFactor > 0.2 Then TimeFactor = TimeFactor - 0.025
        If (Slowing = False) And (TimeFactor < 1) Then TimeFactor = TimeFactor + 0.025
        If (Slowing = False) And TimeFactor > 1 Then TimeFactor = TimeFactor - 0.025
        LastSlowing = Slowing
    End Sub
    ''' <summary>
    ''' Applies one frame of keyboard driving. It eases the field of view, changes Speed and turns
    ''' Direction, then moves the player by Speed along Direction. Last it advances the machine-gun
    ''' spin and the recoil.
    ''' </summary>
    Private Sub UpdateSpeed()
        If Slowing = False Then
            If FieldOfView > 4 Then FieldOfView = FieldOfView - 0.1
        Else
            If FieldOfView < 6 Then FieldOfView = FieldOfView + 0.05
        End If

        If MoveForward Then
            ' Forward acceleration multiplies Speed by 1.14 each frame (0.003 × 380), starting
            ' from 0.008. Reaching 0.5 takes about 32 frames, and the last step can leave Speed
            ' near 0.57. A negative, reversing Speed turns positive at once, because the formula
            ' uses its absolute value.
            If Speed = 0 Then Speed = 0.008
            If Speed < 0.5 Then Speed = 0.003 * Math.Abs(Speed) * 380
        End If
        If MoveBack Then
            ' Braking removes 0.032 a frame while moving forward. At or below 0 the tank reverses,
            ' gaining 0.002 a frame.
            Speed = Speed - 0.002
            If Speed > 0 Then Speed = Speed - 0.03
        End If
        If MoveForward = False And MoveBack = False Then
            ' Coasting loses 0.03 a frame toward 0 and snaps to 0 below 0.02, so a tank at 0.5
            ' stops in about 16 frames.
            If Speed <> 0 Then Speed = Speed - 0.03 * Math.Sign(Speed)
            If Math.Abs(Speed) < 0.02 Then Speed = 0
        End If
        If MoveLeft Then
            ' The turn rate is 0.03 + 0.03 × Speed rad a frame, so 0.045 at Speed 0.5. While
            ' reversing, the second line outweighs the first and the turn flips to -(0.03 + 0.03 ×
            ' Speed).
            Direction = Direction + 0.03 * TimeFactor + 0.003 * Speed * 10 * TimeFactor
            If MoveBack Then Direction = Direction - 0.06 * TimeFactor - 0.006 * Speed * 10 * TimeFactor
        End If
        If MoveRight Then
            Direction = Direction - 0.03 * TimeFactor - 0.003 * Speed * 10 * TimeFactor
            If MoveBack Then Direction = Direction + 0.06 * TimeFactor + 0.006 * Speed * 10 * TimeFactor
        End If
        ' CamX holds the negated position, so the player's world point moves by -Speed ×
        ' cos(Direction).
        CamX = CamX + Speed * Math.Cos(Direction) * TimeFactor
        CamY = CamY + Speed * Math.Sin(Direction) * TimeFactor
        ' After a full turn, Direction resets to 0 and ViewAxis1 snaps to Direction - 1.65, so
        ' UpdateViewAxis does not swing the view back through a whole turn.
        If Direction >= Math.PI * 2 Then Direction = 0 : ViewAxis1 = Direction - 1.65
        If Direction <= -Math.PI * 2 Then Direction = 0 : ViewAxis1 = Direction - 1.65
        mghAngle += mghAngleSpeed * TimeFactor
        ' turOff falls back to 0 at 0.05 a frame, a rate not scaled by TimeFactor.
        If turOff > 0 Then turOff = turOff - 0.05

    End Sub
    ''' <summary>
    ''' Speed is in world units a frame at TimeFactor 1, and Direction is the hull heading in
    ''' radians. turDir is the turret angle relative to the hull, which chases tgtTurDir.
    ''' </summary>
    Dim Speed As Single
    Dim Direction As Single
    Dim wheelDir As Single
    Dim turDir As Single
    Dim tgtTurDir As Single
    ''' <summary>
    ''' turOff is the turret's recoil offset; mghAngle and mghAngleSpeed are the machine-gun head's
    ''' spin angle and spin rate.
    ''' </summary>
    Dim turOff As Single
    Dim mghAngle As Single
    Dim mghAngleSpeed As Single = 0
    Dim mghSpeed As Single = 0
    ''' <summary>
    ''' Reads the mouse once a frame. Horizontal motion aims the turret, and the left, right and
    ''' middle buttons fire shells, machine-gun bullets and rockets when reloaded and stocked.
    ''' Holding the right button also spins up the machine-gun head, and the fire interval depends
    ''' on that spin.
    ''' </summary>
    Private Sub UpdateInput()
        Dim ms As Microsoft.DirectX.DirectInput.MouseState = diDev.CurrentMouseState
        ' X is the motion since the last read, taken at 200 counts per radian, so 100 counts aim
        ' 0.5 rad further.
        tgtTurDir = tgtTurDir + ms.X / 200
        ' turDir moves 0.07 rad a frame toward the target with no dead band, so once there it can
        ' alternate across the target by up to 0.07.
        If turDir > tgtTurDir Then turDir = turDir - 0.07 * TimeFactor
        If turDir < tgtTurDir Then turDir = turDir + 0.07 * TimeFactor
        Dim mb() As Byte = ms.GetMouseButtons()
        If mb(0) <> 0 Then
            ' The reload time is divided by TimeFactor, so in slow motion reloads take longer on
            ' the clock, matching the slowed world.
            If (Utility.Timer(DirectXTimer.GetApplicationTime) - ShellLastShot > ShellReloadTime / TimeFactor) And (LeftShells > 0) Then
                LeftShells = LeftShells - 1
                sndShot.Stop()
                ' The shot sound is placed beside the listener, in the turret's direction.
                sbfShot.Position = New Microsoft.DirectX.Vector3(Math.Cos(turDir) * 2, 1, Math.Sin(turDir))
                sndShot.SetCurrentPosition(0)
                sndShot.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
                ShellNum += 1
                ' The shell starts about 3.4 units out along the turret, in world coordinates,
                ' hence -CamX and -CamY. The muzzle flash below sits 0.3 rad to one side at 3.5
                ' units.
                ShellX(ShellNum) = -CamX + Math.Cos(Direction - turDir - Math.PI) * 3.4
                ShellY(ShellNum) = -CamY + Math.Sin(Direction - turDir - Math.PI) * 3.3
                ShellDir(ShellNum) = -Direction + turDir + 0.02
                ShellOwner(ShellNum) = False
                ' Starts the recoil that DrawTank shows.
                turOff = 1
                ShellLastShot = Utility.Timer(DirectXTimer.GetApplicationTime)
                CreateParticleSystem("ShellGun", -CamX + Math.Cos(Direction - turDir - Math.PI - 0.3) * 3.5, 0, -CamY + Math.Sin(Direction - turDir - Math.PI - 0.3) * 3.5)
            End If
        End If
        If mb(2) <> 0 Then
            If (Utility.Timer(DirectXTimer.GetApplicationTime) - RocketLastShot > RocketReloadTime / TimeFactor) And (LeftRockets > 0) Then
                LeftRockets = LeftRockets - 1
                sndMissile.Stop()
                sbfMissile.Position = New Microsoft.DirectX.Vector3(Math.Cos(turDir) * 2, 1, Math.Sin(turDir))
                sndMissile.SetCurrentPosition(0)
                sndMissile.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
                RocketNum += 1
                RocketX(RocketNum) = -CamX + Math.Cos(Direction - turDir - Math.PI) * 3.4
                RocketY(RocketNum) = -CamY + Math.Sin(Direction - turDir - Math.PI) * 3.3
                RocketDir(RocketNum) = -Direction + turDir + 0.02 + Math.PI * 2
                RocketOwner(RocketNum) = False
                RocketLastShot = Utility.Timer(DirectXTimer.GetApplicationTime)
            End If
        End If
        If mb(1) <> 0 And curMinigunW <> 1 Then
            ' The interval is BulletReloadTime / TimeFactor plus a spin-up penalty of max(0, 1 -
            ' mghAngleSpeed / 0.3) seconds. The penalty is 1 at rest, 0.5 at 0.15 and 0 from 0.3,
            ' which spinning from 0 reaches after 30 frames.
            If ((Utility.Timer(DirectXTimer.GetApplicationTime) - BulletLastShot > BulletReloadTime / TimeFactor + Math.Max(0, 1 - mghAngleSpeed / 0.3)) And LeftBullets > 0) Then
                LeftBullets = LeftBullets - 1
                BulletNum += 1
                BulletX(BulletNum) = -CamX + Math.Cos(Direction - turDir - Math.PI) * 0.5 + Math.Cos(Direction - turDir - Math.PI - 1) * 0.5

                BulletY(BulletNum) = -CamY + Math.Sin(Direction - turDir - Math.PI) * 0.5 + Math.Sin(Direction - turDir - Math.PI - 1) * 0.5

                ' The spread is uniform within ±MinigunWAcc / 2 around the turret direction.
                BulletDir(BulletNum) = -Direction + turDir + 0.02 + ((Utility.Rnd.NextDouble * MinigunWAcc(curMinigunW)) - MinigunWAcc(curMinigunW) / 2)
                BulletOwner(BulletNum) = False
                sbfMinigun.Position = New Microsoft.DirectX.Vector3(Math.Cos(turDir) * 2, 1, Math.Sin(turDir))
                sndMinigun.Stop()
                sndMinigun.SetCurrentPosition(0)
                sndMinigun.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
                If IsMinigun Then
                    mgsNum += 1
                    mgsX(mgsNum) = -CamX + Math.Cos(Direction - turDir - Math.PI) * 0.1 + Math.Cos(Direction - turDir - Math.PI - 2.5) * 0.5
                    ' The case starts at height dir2axis (1.6) and rises at 0.07 until gravity in
                    ' FlyDebris pulls it down.
                    mgsY(mgsNum) = dir2axis
                    mgsZ(mgsNum) = -CamY + Math.Sin(Direction - turDir - Math.PI) * 0.1 + Math.Sin(Direction - turDir - Math.PI - 2.5) * 0.5
                    mgsDir(mgsNum) = -Direction + turDir + 0.02 + Math.PI / 2
                    mgsDirX(mgsNum) = 0
                    mgsDirY(mgsNum) = 0
                    mgsDirZ(mgsNum) = 0
                    mgsYSpeed(mgsNum) = 0.07

                    turOff = turOff + 0.001
                End If
                BulletLastShot = Utility.Timer(DirectXTimer.GetApplicationTime)
            End If
        Else
            ' Without the right button, or with weapon 1, the spin slows 0.005 a frame and stops
            ' below 0.01; from 0.8 that takes about 158 frames.
            If mghAngleSpeed > 0 Then mghAngleSpeed -= 0.005
            If mghAngleSpeed < 0 Then mghAngleSpeed += 0.0003
            If Math.Abs(mghAngleSpeed) < 0.01 Then mghAngleSpeed = 0
        End If
        If mb(1) <> 0 Then
            ' Spin-up gains 0.01 a frame and stops rising at 0.8.
            If mghAngleSpeed < 0.8 Then mghAngleSpeed = mghAngleSpeed + 0.01
        End If
    End Sub
    Dim aaa As Boolean = True
    Dim bbb As Boolean = True
    Dim GameOver As Boolean = False
    ''' <summary>
    ''' Once either health reaches 0, shows the result text every frame and sets off the tank
    ''' explosion once. After 3 seconds it writes MyHealth - EnemyHealth to win.dat (350 - (-20)
    ''' gives 370), closes the scene it was called inside, and exits the process.
    ''' </summary>
    Private Sub CheckGameOver()
        If MyHealth <= 0 Or EnemyHealth <= 0 Then GameOver = True
        If GameOver Then
            ' Stamped on the first game-over frame; the 3-second wait counts from it.
            If WinTime = 0 Then WinTime = Utility.Timer(DirectXTimer.GetApplicationTime)
            If Utility.Timer(DirectXTimer.GetApplicationTime) - WinTime > 3 Then
                FileOpen(1, Application.StartupPath & "\win.dat", OpenMode.Output)
                Print(1, Trim(Str(MyHealth - EnemyHealth)))
                FileClose(1)
                ' CheckGameOver runs between BeginScene and EndScene, so it closes and presents
                ' the scene itself before End stops the program.
                device.EndScene()
                device.Present()
                Me.Dispose()
                End
            End If
            spr.Begin(Microsoft.DirectX.Direct3D.SpriteFlags.AlphaBlend)
            If MyHealth <= 0 Then
                DXWinFont.DrawText(spr, "Вы проиграли", New System.Drawing.Rectangle(1, 1, Me.Width - 1, Me.Height - 1), Microsoft.DirectX.Direct3D.DrawTextFormat.Center Or Microsoft.DirectX.Direct3D.DrawTextFormat.VerticalCenter, Color.Red)
                ' If both tanks die in the same frame, the player's branch runs first and sets
                ' Blown, so only the player's explosion plays.
                If Blown = False Then
                    PartSys_TankExplosion(-CamX, -CamY)
                    Blown = True
                End If
            End If
            If EnemyHealth <= 0 Then
                DXWinFont.DrawText(spr, "Вы победили!", New System.Drawing.Rectangle(1, 1, Me.Width - 1, Me.Height - 1), Microsoft.DirectX.Direct3D.DrawTextFormat.Center Or Microsoft.DirectX.Direct3D.DrawTextFormat.VerticalCenter, Color.LightGreen)
                If Blown = False Then
                    PartSys_TankExplosion(-oppX, -oppY)
                    Blown = True
                End If
            End If
            spr.End()
        End If
    End Sub
    ''' <summary>
    ''' Resolves one frame of contacts. It pushes tanks back from each other and from obstacles, and
    ''' removes projectiles that hit obstacles, with sparks or explosions. It applies damage for
    ''' projectiles within 2 units of the other side's tank, spawning debris for shells and rockets.
    ''' </summary>
    Private Sub UpdateCollisions()
        Dim col As Single = 4
        Dim i, j As Long
        ' Tanks closer than 4 units each step back one move along their heading. The player's step
        ' undoes this frame's UpdateSpeed move at TimeFactor 1, and the opponent's step undoes the
        ' previous frame's UpdateAI move, because UpdateAI runs later.
        If Math.Sqrt((oppX - CamX) * (oppX - CamX) + (oppY - CamY) * (oppY - CamY)) < col Then
            oppX += Math.Cos(oppDir - Math.PI) * AISpeed
            oppY += Math.Sin(oppDir - Math.PI) * AISpeed
            CamX += Math.Cos(Direction - Math.PI) * Speed
            CamY += Math.Sin(Direction - Math.PI) * Speed
        End If

        For c As Long = 1 To colNum

            ' The obstacle distance uses colX + CamX because CamX is negated; the opponent test
            ' below does the same with oppX.
            If Math.Sqrt((colX(c) + CamX) * (colX(c) + CamX) + (colY(c) + CamY) * (colY(c) + CamY)) < colR(c) Then
                CamX += Math.Cos(Direction - Math.PI) * Speed
                CamY += Math.Sin(Direction - Math.PI) * Speed
            End If


            If Math.Sqrt((colX(c) + oppX) * (colX(c) + oppX) + (colY(c) + oppY) * (colY(c) + oppY)) < colR(c) Then
                oppX += Math.Cos(oppDir - Math.PI) * AISpeed
                oppY += Math.Sin(oppDir - Math.PI) * AISpeed
            End If

            For i = 1 To BulletNum
                ' Projectiles are stored in world coordinates, so they compare with colX directly.
                If Math.Sqrt((colX(c) - BulletX(i)) * (colX(c) - BulletX(i)) + (colY(c) - BulletY(i)) * (colY(c) - BulletY(i))) < colR(c) Then
                    PartSys_MinigunSparks(BulletX(i), BulletY(i))
                    For j = i To BulletNum
                        BulletX(j) = BulletX(j + 1)
                        BulletY(j) = BulletY(j + 1)
                        BulletDir(j) = BulletDir(j + 1)
                        BulletOwner(j) = BulletOwner(j + 1)
                    Next
                    BulletNum = BulletNum - 1
                End If
            Next
            For i = 1 To ShellNum
                If Math.Sqrt((colX(c) - ShellX(i)) * (colX(c) - ShellX(i)) + (colY(c) - ShellY(i)) * (colY(c) - ShellY(i))) < colR(c) Then
                    PartSys_ShellGunHit(ShellX(i), ShellY(i))
                    For j = i To ShellNum
                        ShellX(j) = ShellX(j + 1)
                        ShellY(j) = ShellY(j + 1)
                        ShellDir(j) = ShellDir(j + 1)
                        ShellOwner(j) = ShellOwner(j + 1)
                    Next
                    ShellNum = ShellNum - 1
                End If
            Next
            For i = 1 To RocketNum
                If Math.Sqrt((colX(c) - RocketX(i)) * (colX(c) - RocketX(i)) + (colY(c) - RocketY(i)) * (colY(c) - RocketY(i))) < colR(c) Then
                    ' A rocket sets off two hit systems where a shell sets off one.
                    PartSys_ShellGunHit(RocketX(i), RocketY(i))
                    PartSys_ShellGunHit(RocketX(i), RocketY(i))
                    For j = i To RocketNum
                        RocketX(j) = RocketX(j + 1)
                        RocketY(j) = RocketY(j + 1)
                        RocketDir(j) = RocketDir(j + 1)
                        RocketOwner(j) = RocketOwner(j + 1)
                    Next
                    RocketNum = RocketNum - 1
                End If
            Next
        Next
        ' Hit radius for projectiles against tanks.
        col = 2
        For i = 1 To BulletNum
            If Math.Sqrt((BulletX(i) + oppX) * (BulletX(i) + oppX) + (BulletY(i) + oppY) * (BulletY(i) + oppY)) < col And BulletOwner(i) = False Then

                ' Bullet damage comes from the firing side's weapon: MinigunWDamage(curMinigunW)
                ' for the player's bullets and MinigunWDamage(curEMinigunW) for the opponent's.
                EnemyHealth = EnemyHealth - MinigunWDamage(curMinigunW)
                PartSys_MinigunSparks(BulletX(i), BulletY(i))
                For j = i To BulletNum

                    BulletX(j) = BulletX(j + 1)

                    BulletY(j) = BulletY(j + 1)
                    BulletDir(j) = BulletDir(j + 1)
                    BulletOwner(j) = BulletOwner(j + 1)
                Next
                BulletNum = BulletNum - 1
            End If
            If Math.Sqrt((BulletX(i) + CamX) * (BulletX(i) + CamX) + (BulletY(i) + CamY) * (BulletY(i) + CamY)) < col And BulletOwner(i) = True Then
                MyHealth = MyHealth - MinigunWDamage(curEMinigunW)

                PartSys_MinigunSparks(BulletX(i), BulletY(i))
                For j = i To BulletNum

                    BulletX(j) = BulletX(j + 1)

                    BulletY(j) = BulletY(j + 1)
                    BulletDir(j) = BulletDir(j + 1)
                    BulletOwner(j) = BulletOwner(j + 1)
                Next
                BulletNum = BulletNum - 1
            End If
        Next
        For i = 1 To ShellNum
            If Math.Sqrt((ShellX(i) + oppX) * (ShellX(i) + oppX) + (ShellY(i) + oppY) * (ShellY(i) + oppY)) < col And ShellOwner(i) = False Then
                EnemyHealth = EnemyHealth - MainWDamage(curMainW)
                PartSys_ShellGunHit(ShellX(i), ShellY(i))
                ' Twenty debris pieces start at the hit point at height 1.1, on random headings of
                ' up to about ±10 radians, rising at 0.1.
                For k = 1 To 20
                    tdsNum = tdsNum + 1
                    tdsX(tdsNum) = ShellX(i)
                    tdsY(tdsNum) = 1.1
                    tdsZ(tdsNum) = ShellY(i)
                    tdsDir(tdsNum) = Utility.Rnd.Next(-1000, 1000) / 100
                    tdsDirX(tdsNum) = 0
                    tdsDirY(tdsNum) = 0
                    tdsDirZ(tdsNum) = 0
                    tdsYSpeed(tdsNum) = 0.1
                Next
                For j = i To ShellNum

                    ShellX(j) = ShellX(j + 1)

                    ShellY(j) = ShellY(j + 1)
                    ShellDir(j) = ShellDir(j + 1)
                    ShellOwner(j) = ShellOwner(j + 1)
                Next
                ShellNum = ShellNum - 1
            End If
            If Math.Sqrt((ShellX(i) + CamX) * (ShellX(i) + CamX) + (ShellY(i) + CamY) * (ShellY(i) + CamY)) < col And ShellOwner(i) = True Then
                MyHealth = MyHealth - MainWDamage(curEMainW)
                PartSys_ShellGunHit(ShellX(i), ShellY(i))
                For k = 1 To 20
                    tdsNum = tdsNum + 1
                    tdsX(tdsNum) = ShellX(i)
                    tdsY(tdsNum) = 1.1
                    tdsZ(tdsNum) = ShellY(i)
                    tdsDir(tdsNum) = Utility.Rnd.Next(-1000, 1000) / 100
                    tdsDirX(tdsNum) = 0
                    tdsDirY(tdsNum) = 0
                    tdsDirZ(tdsNum) = 0
                    tdsYSpeed(tdsNum) = 0.1
                Next
                For j = i To ShellNum

                    ShellX(j) = ShellX(j + 1)

                    ShellY(j) = ShellY(j + 1)
                    ShellDir(j) = ShellDir(j + 1)
                    ShellOwner(j) = ShellOwner(j + 1)
                Next
                ShellNum = ShellNum - 1
            End If
        Next
        For i = 1 To RocketNum
            If Math.Sqrt((RocketX(i) + oppX) * (RocketX(i) + oppX) + (RocketY(i) + oppY) * (RocketY(i) + oppY)) < col And RocketOwner(i) = False Then
                ' Rockets deal a fixed 80 rather than a table value, and they throw 5 debris
                ' pieces.
                EnemyHealth = EnemyHealth - 80
                PartSys_ShellGunHit(RocketX(i), RocketY(i))
                PartSys_ShellGunHit(RocketX(i), RocketY(i))
                For k = 1 To 5
                    tdsNum = tdsNum + 1
                    tdsX(tdsNum) = RocketX(i)
                    tdsY(tdsNum) = 1.1
                    tdsZ(tdsNum) = RocketY(i)
                    tdsDir(tdsNum) = Utility.Rnd.Next(-1000, 1000) / 100
                    tdsDirX(tdsNum) = 0
                    tdsDirY(tdsNum) = 0
                    tdsDirZ(tdsNum) = 0
                    tdsYSpeed(tdsNum) = 0.1
                Next
                For j = i To RocketNum

                    RocketX(j) = RocketX(j + 1)

                    RocketY(j) = RocketY(j + 1)
                    RocketDir(j) = RocketDir(j + 1)
                    RocketOwner(j) = RocketOwner(j + 1)
                Next
                RocketNum = RocketNum - 1
            End If
            If Math.Sqrt((RocketX(i) + CamX) * (RocketX(i) + CamX) + (RocketY(i) + CamY) * (RocketY(i) + CamY)) < col And RocketOwner(i) = True Then
                MyHealth = MyHealth - 80
                PartSys_ShellGunHit(RocketX(i), RocketY(i))
                PartSys_ShellGunHit(RocketX(i), RocketY(i))
                For k = 1 To 5
                    tdsNum = tdsNum + 1
                    tdsX(tdsNum) = RocketX(i)
                    tdsY(tdsNum) = 1.1
                    tdsZ(tdsNum) = RocketY(i)
                    tdsDir(tdsNum) = Utility.Rnd.Next(-1000, 1000) / 100
                    tdsDirX(tdsNum) = 0
                    tdsDirY(tdsNum) = 0
                    tdsDirZ(tdsNum) = 0
                    tdsYSpeed(tdsNum) = 0.1
                Next
                For j = i To RocketNum

                    RocketX(j) = RocketX(j + 1)

                    RocketY(j) = RocketY(j + 1)
                    RocketDir(j) = RocketDir(j + 1)
                    RocketOwner(j) = RocketOwner(j + 1)
                Next
                RocketNum = RocketNum - 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Keeps the player's world point between 0 and 4 units per cell on each axis, so a map 20
    ''' cells wide allows world X from 0 to 80.
    ''' </summary>
    Private Sub CheckBounds()
        If CamX > 0 Then CamX = 0
        If CamX < -LevelXSize * 4 Then CamX = -LevelXSize * 4
        If CamY > 0 Then CamY = 0
        If CamY < -LevelYSize * 4 Then CamY = -LevelYSize * 4
    End Sub
    ''' <summary>
    ''' Eases ViewAxis1 toward Direction - dir2axis, closing 20 % of the gap each frame: a 1 rad gap
    ''' becomes 0.8, then 0.64, and about 0.11 after 10 frames. Whichever comparison holds, the step
    ''' aims at dir2axis, so the value settles at Direction - 1.6.
    ''' </summary>
    Private Sub UpdateViewAxis()
        If ViewAxis1 > Direction - 1.65 Then ViewAxis1 = ViewAxis1 - 0.2 * (ViewAxis1 - Direction + dir2axis)
        If ViewAxis1 < Direction - 1.65 Then ViewAxis1 = ViewAxis1 + 0.2 * (Direction - dir2axis - ViewAxis1)

    End Sub
    Private Sub DodgerGame_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Maximized
        Me.Size = New Size(1024, 768)
    End Sub
    ''' <summary>
    ''' The movement keys set the flags that UpdateSpeed reads each frame. The toggles here, H for
    ''' the HUD and NumPad5 for the following view, flip on every auto-repeat while held, and
    ''' NumPad4 and NumPad6 nudge the view 0.03 rad per repeat.
    ''' </summary>
    Private Sub DodgerGame_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Up Then MoveForward = True
        If e.KeyCode = Keys.Left Then MoveLeft = True
        If e.KeyCode = Keys.Right Then MoveRight = True
        If e.KeyCode = Keys.Down Then MoveBack = True
        If e.KeyCode = Keys.Delete Then MoveNitro = True
        If e.KeyCode = Keys.Next Then BackView = True
        If e.KeyCode = Keys.H Then HUDActive = Not HUDActive
        If e.KeyCode = Keys.NumPad5 Then VA = Not VA
        If e.KeyCode = Keys.NumPad4 Then ViewAxis1 -= 0.03
        If e.KeyCode = Keys.NumPad6 Then ViewAxis1 += 0.03
        If e.KeyCode = Keys.Z Then aaa = Not aaa
        If e.KeyCode = Keys.X Then bbb = Not bbb
    End Sub
    Private Sub DodgerGame_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Up Then MoveForward = False
        If e.KeyCode = Keys.Left Then MoveLeft = False
        If e.KeyCode = Keys.Right Then MoveRight = False
        If e.KeyCode = Keys.Down Then MoveBack = False
        If e.KeyCode = Keys.Delete Then MoveNitro = False
        If e.KeyCode = Keys.Next Then BackView = False
        ' Slow motion and pause toggle on release, so holding the key flips them once rather than
        ' on every auto-repeat.
        If e.KeyCode = Keys.NumPad0 Then Slowing = Not Slowing
        If e.KeyCode = Keys.NumPad1 Then Stopped = Not Stopped
    End Sub
    ''' <summary>
    ''' Slowing as it was at the previous UpdateTimeFactor call, used to detect a change of mode.
    ''' </summary>
    Dim LastSlowing As Boolean
    Dim sndMissile As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfMissile As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndShot As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfShot As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndMove As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfMove As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndExpl As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfExpl As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndSpark As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfSpark As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndMinigun As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfMinigun As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndEMinigun As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfEMinigun As Microsoft.DirectX.DirectSound.Buffer3D
    ''' <summary>
    ''' Wave formats whose sample rates UpdateTimeFactor and OnPaint scale to retune the buffers.
    ''' </summary>
    Dim sndMinigunFormat As Microsoft.DirectX.DirectSound.WaveFormat
    Dim sndMoveFormat As Microsoft.DirectX.DirectSound.WaveFormat
    Dim sndMusic As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim sbfMusic As Microsoft.DirectX.DirectSound.Buffer3D
    Dim sndMusicFormat As Microsoft.DirectX.DirectSound.WaveFormat
    Dim Started As Boolean = False
    <System.STAThread()> _
    Public Shared Sub Main()
        ' Generic initialization
        Dim f As New DodgerGame
        Try
            ' Show comes first because the DirectInput cooperative level and the Direct3D device
            ' both bind to the form, and the loading bar presents into it. Application.Run then
            ' starts the message loop, where OnPaint and its Invalidate keep the frames coming.
            f.Show()
            f.InitInput()
            f.InitializeGraphics()
            System.Windows.Forms.Application.Run(f)
        Finally
            f.Dispose()
        End Try
    End Sub

    Dim cMusic As Microsoft.DirectX.AudioVideoPlayback.Audio
    ''' <summary>
    ''' Hit points; either one reaching 0 ends the game in CheckGameOver.
    ''' </summary>
    Dim MyHealth, EnemyHealth As Long

    ''' <summary>
    ''' Scale applied to each frame's motion: 1 is normal speed, about 0.2 in slow motion, and 0
    ''' while paused.
    ''' </summary>
    Dim TimeFactor As Single = 1
    ''' <summary>
    ''' Shared scratch string: the loading caption for DrawLoadingBar and the line buffer for the
    ''' config readers.
    ''' </summary>
    Dim s As String
    ''' <summary>
    ''' Ammunition and slow-motion stock; LeftSlower counts frames of slow motion.
    ''' </summary>
    Dim LeftBullets As Long = 1000
    Dim LeftShells As Long = 20
    Dim LeftRockets As Long = 5
    Dim LeftSlower As Long = 500
    Dim FPSFont As Font
    Dim lsTex As Microsoft.DirectX.Direct3D.Texture
    Dim cfgMinigun As Boolean = False
    Dim cfgRocket As Boolean = False
    Dim tankMatrix As Microsoft.DirectX.Matrix
    Dim tankEMatrix As Microsoft.DirectX.Matrix

    ''' <summary>
    ''' Weapon tables from weapon_m.ini and weapon_p.ini, filled from slot 1 with room for 100
    ''' entries. InitializeGraphics replaces the cur* indexes with the values in current.cfg.
    ''' </summary>
    Dim nMainW As Long = 0
    Dim MainWName(100) As String
    Dim MainWDamage(100) As Long
    Dim curMainW As Long = 1
    Dim curEMainW As Long = 1

    Dim nMinigunW As Long = 0
    Dim MinigunWName(100) As String
    Dim MinigunWDamage(100) As Long
    Dim MinigunWSpeed(100) As Single
    Dim MinigunWAcc(100) As Single
    Dim MinigunWFolder(100) As String
    Dim curMinigunW As Long = 2
    Dim curEMinigunW As Long = 2
    ''' <summary>
    ''' Placement of the machine-gun head and body on the turret. ReloadMinigun builds each as scale
    ''' × yaw-pitch-roll × translation, so a vertex is scaled first, then turned, then moved.
    ''' </summary>
    Dim MinigunMatrix As Microsoft.DirectX.Matrix
    Dim MinigunBodyMatrix As Microsoft.DirectX.Matrix
    Dim MinigunEMatrix As Microsoft.DirectX.Matrix
    Dim MinigunEBodyMatrix As Microsoft.DirectX.Matrix

    Dim nRocketW As Long = 0
    Dim RocketWName(100) As String
    Dim RocketWDamage(100) As Long
    Dim curRocketW As Long = 1

    ''' <summary>
    ''' Subset indexes of the track material found by LoadMesh; -1 means none has been found.
    ''' </summary>
    Public trackTexNum1 As Long = -1
    Public trackTexNum2 As Long = -1
    ''' <summary>
    ''' Track animation frames 1 to 22, loaded from track1.jpg to track22.jpg; curTrackTex is the
    ''' frame shown.
    ''' </summary>
    Dim trackTex(22) As Microsoft.DirectX.Direct3D.Texture
    Dim curTrackTex As Long = 1
    ''' <summary>
    ''' Loads the current machine guns of both sides. For each it sets the reload interval and loads
    ''' the head and body meshes from models\weapon\minigun\folder, unless the folder is "none".
    ''' From ini\minigun\folder.ini it loads the fire sound, the projectile mesh and the two
    ''' placement matrices, building the sound buffers with the same options as InitializeGraphics.
    ''' </summary>
    Private Sub ReloadMinigun()
        Dim buf As New Microsoft.DirectX.DirectSound.BufferDescription
        buf.Control3D = True
        buf.GlobalFocus = True
        buf.ControlEffects = True
        buf.ControlFrequency = True
        buf.ControlVolume = True

        BulletReloadTime = MinigunWSpeed(curMinigunW)
        If MinigunWFolder(curMinigunW) <> "none" Then
            mghMesh = LoadMesh(device, Application.StartupPath & "\models\weapon\minigun\" & MinigunWFolder(curMinigunW) & "\head.x", True, mghMats, mghTexts)
            mgbMesh = LoadMesh(device, Application.StartupPath & "\models\weapon\minigun\" & MinigunWFolder(curMinigunW) & "\body.x", True, mgbMats, mgbTexts)
        End If
        Dim s As String
        ' The ini is read even for "none". It skips two lines, then holds the sound's file name
        ' without .wav and the projectile's .x name. Then come 18 numbers: head scale,
        ' yaw-pitch-roll and translation, each X, Y, Z, followed by the same three for the body.
        FileOpen(1, Application.StartupPath & "\ini\minigun\" & MinigunWFolder(curMinigunW) & ".ini", OpenMode.Input)
        s = LineInput(1)
        s = LineInput(1)
        sndMinigun = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\" & LineInput(1) & ".wav", buf, dsDev)
        sbfMinigun = New Microsoft.DirectX.DirectSound.Buffer3D(sndMinigun)
        bulletMesh = LoadMesh(device, Application.StartupPath & "\models\projectile\" & LineInput(1) & ".x", True, bulletMats, bulletTexts)
        s = LineInput(1)
        Dim x1, y1, z1 As Single
        x1 = Val(s)
        s = LineInput(1)
        y1 = Val(s)
        s = LineInput(1)
        z1 = Val(s)
        ' DirectX multiplies row vectors from the left, so the factors appended below apply after
        ' this scale.
        MinigunMatrix = Microsoft.DirectX.Matrix.Scaling(x1, y1, z1)
        s = LineInput(1)
        x1 = Val(s)
        s = LineInput(1)
        y1 = Val(s)
        s = LineInput(1)
        z1 = Val(s)
        MinigunMatrix *= Microsoft.DirectX.Matrix.RotationYawPitchRoll(x1, y1, z1)
        s = LineInput(1)
        x1 = Val(s)
        s = LineInput(1)
        y1 = Val(s)
        s = LineInput(1)
        z1 = Val(s)
        MinigunMatrix *= Microsoft.DirectX.Matrix.Translation(x1, y1, z1)

        s = LineInput(1)
        x1 = Val(s)
        s = LineInput(1)
        y1 = Val(s)
        s = LineInput(1)
        z1 = Val(s)
        MinigunBodyMatrix = Microsoft.DirectX.Matrix.Scaling(x1, y1, z1)
        s = LineInput(1)
        x1 = Val(s)
        s = LineInput(1)
        y1 = Val(s)
        s = LineInput(1)
        z1 = Val(s)
        MinigunBodyMatrix *= Microsoft.DirectX.Matrix.RotationYawPitchRoll(x1, y1, z1)
        s = LineInput(1)
        x1 = Val(s)
        s = LineInput(1)
        y1 = Val(s)
        s = LineInput(1)
        z1 = Val(s)
        MinigunBodyMatrix *= Microsoft.DirectX.Matrix.Translation(x1, y1, z1)

        FileClose(1)

        ' The same read for the opponent's weapon fills the E meshes, the opponent's sound and the
        ' E matrices.
        BulletEReloadTime = MinigunWSpeed(curEMinigunW)
        If MinigunWFolder(curEMinigunW) <> "none" Then
            mghEMesh = LoadMesh(device, Application.StartupPath & "\models\weapon\minigun\" & MinigunWFolder(curEMinigunW) & "\head.x", True, mghEMats, mghETexts)
            mgbEMesh = LoadMesh(device, Application.StartupPath & "\models\weapon\minigun\" & MinigunWFolder(curEMinigunW) & "\body.x", True, mgbEMats, mgbETexts)
        End If
        FileOpen(1, Application.StartupPath & "\ini\minigun\" & MinigunWFolder(curEMinigunW) & ".ini", OpenMode.Input)
        s = LineInput(1)
        s = LineInput(1)
        sndEMinigun = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Application.StartupPath & "\sound\" & LineInput(1) & ".wav", buf, dsDev)
        sbfEMinigun = New Microsoft.DirectX.DirectSound.Buffer3D(sndEMinigun)
        bulletEMesh = LoadMesh(device, Application.StartupPath & "\models\projectile\" & LineInput(1) & ".x", True, bulletEMats, bulletETexts)
        s = LineInput(1)
        Dim x2, y2, z2 As Single
        x2 = Val(s)
        s = LineInput(1)
        y2 = Val(s)
        s = LineInput(1)
        z2 = Val(s)
        MinigunEMatrix = Microsoft.DirectX.Matrix.Scaling(x2, y2, z2)
        s = LineInput(1)
        x2 = Val(s)
        s = LineInput(1)
        y2 = Val(s)
        s = LineInput(1)
        z2 = Val(s)
        MinigunEMatrix *= Microsoft.DirectX.Matrix.RotationYawPitchRoll(x2, y2, z2)
        s = LineInput(1)
        x2 = Val(s)
        s = LineInput(1)
        y2 = Val(s)
        s = LineInput(1)
        z2 = Val(s)
        MinigunEMatrix *= Microsoft.DirectX.Matrix.Translation(x2, y2, z2)

        s = LineInput(1)
        x2 = Val(s)
        s = LineInput(1)
        y2 = Val(s)
        s = LineInput(1)
        z2 = Val(s)
        MinigunEBodyMatrix = Microsoft.DirectX.Matrix.Scaling(x2, y2, z2)
        s = LineInput(1)
        x2 = Val(s)
        s = LineInput(1)
        y2 = Val(s)
        s = LineInput(1)
        z2 = Val(s)
        MinigunEBodyMatrix *= Microsoft.DirectX.Matrix.RotationYawPitchRoll(x2, y2, z2)
        s = LineInput(1)
        x2 = Val(s)
        s = LineInput(1)
        y2 = Val(s)
        s = LineInput(1)
        z2 = Val(s)
        MinigunEBodyMatrix *= Microsoft.DirectX.Matrix.Translation(x2, y2, z2)

        FileClose(1)
    End Sub

End Class

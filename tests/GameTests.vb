Imports Microsoft.DirectX.Direct3D

''' <summary>
''' DodgerGame's jobs, run through the game as its Main builds it.
''' </summary>
Public Class GameTests

    ''' <summary>The number of live particles of the given texture.</summary>
    Private Shared Function ParticlesOf(ByVal g As Game, ByVal texNum As Byte) As Integer
        Dim par As DodgerGame.DodgerGame.Particle() = g.Field("par")
        ' Slot 0 of par is skipped; the live particles are slots 1 to parNum.
        Return par.Skip(1).Take(g.Field("parNum")).Count(Function(p) p.TexNum = texNum)
    End Function

    <Fact>
    Public Sub StartLoadsTheShippedData()
        Dim g As New Game
        ' No Run call follows, so the asserts read the fields as construction left them.
        g.Form.Dispose()
        Dim map() As String = File.ReadAllLines(Path.Combine(Application.StartupPath, "maps", "level.map"))
        Assert.Equal(CLng(map(0)), g.Field("LevelXSize"))
        Assert.Equal(CLng(String.Concat(map.Skip(2)).Count(Function(c) "wBhv".Contains(c))), g.Field("colNum"))
        Assert.Equal(New Object() {1L, 2L, 1L, 2L}, {g.Field("curMainW"), g.Field("curMinigunW"), g.Field("curEMainW"), g.Field("curEMinigunW")})
        Assert.Equal(100L, g.Field("MainWDamage")(1))
        Dim folders() As String = g.Field("MinigunWFolder")
        Assert.Equal({"none", "minigun"}, folders.Skip(1).Take(2))
        Dim names() As String = g.Field("SSysName")
        ' As with par, slot 0 is skipped and slots 1 to SSysNum are compared.
        Assert.Equal({"ShellGun", "ShellGunHit", "MinigunSparks", "TankExplosion", "TrackSmoke"}, names.Skip(1).Take(g.Field("SSysNum")))
        ' The shipped video.cfg: linear filters, lighting on.
        Dim device As Device = g.Field("device")
        Assert.Equal(TextureFilter.Linear, device.SamplerState(0).MinFilter)
        Assert.True(device.RenderState.Lighting)
        Assert.Equal(FogMode.Linear, device.RenderState.FogTableMode)
    End Sub

    <Fact>
    Public Sub VideoCfgSetsFiltersLightingAndMultisample()
        Dim cfg As String = Path.Combine(Application.StartupPath, "video.cfg")
        Dim shipped As String = File.ReadAllText(cfg)
        ' "p", "z", "4", "n" is expected to give a Point min filter, a None mag filter, four
        ' samples and lighting off.
        File.WriteAllText(cfg, "p" & vbLf & "z" & vbLf & "4" & vbLf & "n" & vbLf)
        ' Finally writes the shipped file back even when an assert fails, so later tests still
        ' load it.
        Try
            Dim g As New Game
            g.Form.Dispose()
            Dim device As Device = g.Field("device")
            Assert.Equal(TextureFilter.Point, device.SamplerState(0).MinFilter)
            Assert.Equal(TextureFilter.None, device.SamplerState(0).MagFilter)
            Assert.False(device.RenderState.Lighting)
            ' MultiSampleType's value is the sample count, so CInt gives 4 directly.
            Assert.Equal(4, CInt(device.PresentationParameters.MultiSample))
        Finally
            File.WriteAllText(cfg, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub DrivingMovesAndTurnsTheTank()
        Dim g As New Game
        ' Both keys stay held for the whole second.
        g.Run(Function(t) t > 1, "keydown Up keydown Left")
        Assert.True(g.Field("CamX") < -31)
        Assert.True(g.Field("Direction") > Math.PI + 0.5)
        ' The tracks smoke while the tank moves.
        Assert.True(ParticlesOf(g, 6) > 0)
    End Sub

    ''' <summary>The opponent stands 15 units ahead of the player's gun.</summary>
    Private Shared Function FacingOpponent() As Game
        Dim g As New Game
        g.SetField("oppX", -45.0F)
        g.SetField("oppY", -30.0F)
        Return g
    End Function

    <Fact>
    Public Sub MainGunShellHitsTheOpponentOnce()
        Dim g As Game = FacingOpponent()
        ' -10 puts the player's last shot before the clock's zero.
        g.SetField("ShellLastShot", -10.0F)
        ' The run ends at the first damage, or after three seconds at most.
        g.Run(Function(t) g.Field("EnemyHealth") < 1000, "mousedown 1", limit:=3)
        ' One shell spent from the count the game starts with.
        Assert.Equal(19L, g.Field("LeftShells"))
        ' With curMainW 1 and a damage of 100, health is expected to fall from 1000 to 900 exactly
        ' once.
        Assert.Equal(1000 - g.Field("MainWDamage")(g.Field("curMainW")), g.Field("EnemyHealth"))
        ' The shell is gone: it does not fly on to burst a second time somewhere else.
        Assert.Equal(0L, g.Field("ShellNum"))
        Assert.Equal(1, ParticlesOf(g, 2))
    End Sub

    <Fact>
    Public Sub MinigunBulletsHitTheOpponentAndCasesLand()
        Dim g As Game = FacingOpponent()
        g.Run(Function(t) t > 2.5, "mousedown 3")
        Dim lost As Long = 1000 - g.Field("EnemyHealth")
        Assert.True(lost > 0)
        ' Each hit takes off the whole minigun damage, so any loss must be a multiple of it.
        Assert.Equal(0L, lost Mod g.Field("MinigunWDamage")(g.Field("curMinigunW")))
        Assert.True(g.Field("mgsNum") > 0)
        ' The first spent case has come to rest at height 0.
        Assert.Equal(0.0F, g.Field("mgsY")(1))
    End Sub

    <Fact>
    Public Sub OpponentTurnsFiresAndTheIdlePlayerLosesHealth()
        Dim g As New Game
        g.SetField("oppShellLastShot", -10.0F)
        ' No input is sent; the opponent's last shot is set back and the run waits up to six
        ' seconds for the player's health to drop.
        g.Run(Function(t) g.Field("MyHealth") < 1000, limit:=6)
        Assert.True(g.Field("MyHealth") < 1000)
        Assert.True(g.Field("oppTurDir") < 0)
    End Sub

    <Fact>
    Public Sub ShellIntoAWallMakesHitParticlesThatDie()
        Dim g As New Game
        g.SetField("ShellLastShot", -10.0F)
        ' 1000000 puts the opponent's last shots far after the run, while -10 puts the player's
        ' before it.
        g.SetField("oppShellLastShot", 1000000.0F)
        g.SetField("oppBulletLastShot", 1000000.0F)
        Dim hitAt As Double = 0
        Dim seen As Integer = 0
        g.Run(Function(t)
                  ' The first time any texture-2 particle shows up, its time and count are kept.
                  If hitAt = 0 AndAlso ParticlesOf(g, 2) > 0 Then hitAt = t : seen = ParticlesOf(g, 2)
                  Return hitAt > 0 AndAlso t > hitAt + 1.6
              End Function, "mousedown 1")
        Assert.True(seen > 0)
        ' 1.6 seconds after the hit, neither texture-2 nor texture-7 particles remain.
        Assert.Equal(0, ParticlesOf(g, 2) + ParticlesOf(g, 7))
    End Sub

    <Fact>
    Public Sub SlowMotionEasesTimeAndSpendsLeftSlower()
        Dim g As New Game
        ' The keypress is sent before Run starts.
        Shell.Run("xdotool", "key KP_0")
        g.Run(Function(t) t > 1.5)
        ' After 1.5 seconds TimeFactor should be within 0.03 of 0.2.
        Assert.InRange(Of Single)(g.Field("TimeFactor"), 0.17, 0.23)
        Assert.True(g.Field("LeftSlower") < 480)
    End Sub

    <Fact>
    Public Sub IdlePlayerLosesAndTheScoreIsWritten()
        ' The game runs as its own process in a folder of its files, so the win.dat it writes
        ' there cannot touch the shipped folder.
        Dim folder As String = FolderWith("DodgerGame.exe", "ManagedDirectX.dll", "video.cfg", "current.cfg", "weapon_m.ini", "weapon_p.ini", "particles.ini", "ini", "maps", "models", "sound", "textures")
        Using app As Process = Process.Start(New ProcessStartInfo("mono", "DodgerGame.exe") With {.UseShellExecute = False, .WorkingDirectory = folder})
            ' WaitForExit returns False if the game is still running after 90 seconds, which fails
            ' the test.
            Assert.True(app.WaitForExit(90000))
        End Using
        ' The opponent is untouched, so the score is the player's health (0 or less) less 1000.
        Assert.True(CLng(File.ReadAllText(Path.Combine(folder, "win.dat"))) <= -1000)
    End Sub

    <Fact>
    Public Sub MouseAimsTheTurret()
        ' The DirectInput stub reads the cursor's X when its device is made, so the cursor is
        ' placed before the Game exists, and later movement counts from there.
        Shell.Run("xdotool", "mousemove 300 300")
        Dim g As New Game
        Dim movedAt As Double = 0
        g.Run(Function(t)
                  ' The cursor moves once, half a second in, by 200 px to the right.
                  If movedAt = 0 AndAlso t > 0.5 Then Shell.Run("xdotool", "mousemove_relative 200 0") : movedAt = t
                  Return movedAt > 0 AndAlso t > movedAt + 1.2
              End Function)
        ' 200 px make one radian, and the turret steps 0.07 rad a frame to it.
        Assert.InRange(Of Single)(g.Field("tgtTurDir"), 0.999, 1.001)
        ' The tolerance of 0.071 allows one 0.07 step short of, or past, the target.
        Assert.InRange(Of Single)(g.Field("turDir"), 1 - 0.071, 1 + 0.071)
    End Sub

    <Fact>
    Public Sub ViewKeysToggleTheHudAndCameraFollowAndTurnTheView()
        Dim g As New Game
        Dim views As New List(Of Single)
        ' With Num Lock on, keypad keys sent by keycode read as NumPad4 (83), NumPad5 (84) and
        ' NumPad6 (85).
        Dim steps() As String = {"h 84", "83", "85"}
        Shell.Run("numlockx", "on")
        Try
            g.Run(Function(t)
                      ' Every half second the view is read, then the next keys are pressed.
                      If t > 0.5 * (views.Count + 1) Then
                          views.Add(g.Field("ViewAxis1"))
                          ' Keys go out after each reading: "h 84" after views(0), 83 after
                          ' views(1) and 85 after views(2), so views(2) - views(1) shows NumPad4
                          ' and views(3) - views(2) shows NumPad6.
                          If views.Count <= steps.Length Then Shell.Run("xdotool", "key " & steps(views.Count - 1))
                      End If
                      Return views.Count > steps.Length
                  End Function)
        Finally
            ' Num Lock belongs to the whole display, so it is switched off even if the run fails.
            Shell.Run("numlockx", "off")
        End Try
        ' "h" has turned the HUD off and NumPad5 has stopped the camera follow.
        Assert.False(g.Field("HUDActive"))
        Assert.False(g.Field("VA"))
        ' The last argument compares to 4 decimal places.
        Assert.Equal(-0.03F, views(2) - views(1), 4)
        Assert.Equal(0.03F, views(3) - views(2), 4)
    End Sub
End Class

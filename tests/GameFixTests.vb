''' <summary>
''' Places in DodgerGame that nothing started, and slips that gave wrong results.
''' </summary>
Public Class GameFixTests

    <Fact>
    Public Sub DesignerSetupApplies()
        Using f As New DodgerGame.DodgerGame
            Assert.Equal(FormBorderStyle.None, f.FormBorderStyle)
            Assert.Equal(FormStartPosition.CenterScreen, f.StartPosition)
        End Using
    End Sub

    <Fact>
    Public Sub TheTankStaysInsideTheLevel()
        Dim g As New Game
        g.SetField("Direction", 0.0F)
        g.SetField("CamX", -0.5F)
        g.Run(Function(t) t > 1.5, "keydown Up")
        Assert.True(g.Field("CamX") <= 0)
    End Sub

    <Fact>
    Public Sub MiddleButtonFiresARocket()
        Dim g As New Game
        g.SetField("RocketLastShot", -10.0F)
        g.Run(Function(t) t > 0.5, "mousedown 2")
        Assert.Equal(4L, g.Field("LeftRockets"))
    End Sub

    <Fact>
    Public Sub RemovedShellTakesItsOwnerAlong()
        Dim g As New Game
        g.SetField("oppShellLastShot", 1000000.0F)
        g.SetField("oppBulletLastShot", 1000000.0F)
        ' Slot 1: the player's shell inside the wall at tile (25, 10); slot 2: an opponent's shell
        ' in the open.
        g.SetField("ShellNum", 2L)
        Dim x() As Single = g.Field("ShellX"), y() As Single = g.Field("ShellY"), d() As Single = g.Field("ShellDir")
        Dim owner() As Boolean = g.Field("ShellOwner")
        x(1) = 90.25 : y(1) = 30.1 : d(1) = 0 : owner(1) = False
        x(2) = 50 : y(2) = 50 : d(2) = 0 : owner(2) = True
        g.Run(Function(t) g.Field("FPS") >= 3)
        Assert.Equal(1L, CLng(g.Field("ShellNum")))
        Assert.True(owner(1))
    End Sub

    <Fact>
    Public Sub BulletHitAmongMoreThanAHundredShiftsEveryLaterBullet()
        Dim g As New Game
        g.SetField("oppShellLastShot", 1000000.0F)
        g.SetField("oppBulletLastShot", 1000000.0F)
        g.SetField("BulletSpeed", 0.0F)
        ' Slot 1: the player's bullet in the opponent; slots 2 to 102: the opponent's own bullets
        ' there, which do not hit it, each marked by its heading.
        g.SetField("BulletNum", 102L)
        Dim x() As Single = g.Field("BulletX"), y() As Single = g.Field("BulletY"), d() As Single = g.Field("BulletDir")
        Dim owner() As Boolean = g.Field("BulletOwner")
        For i = 1 To 102
            x(i) = -g.Field("oppX") : y(i) = -g.Field("oppY") : d(i) = i : owner(i) = i > 1
        Next
        g.Run(Function(t) g.Field("BulletNum") < 102)
        Assert.Equal(101L, CLng(g.Field("BulletNum")))
        Assert.Equal(Enumerable.Range(2, 101).Select(Function(i) CSng(i)), d.Skip(1).Take(101))
    End Sub

    <Fact>
    Public Sub AfterAPauseTimeReturnsToNormalSpeed()
        Dim g As New Game
        ' NumPad1 reads as NumPad1 only with Num Lock on, which numlockx sets without a key press.
        ' Under Mono the first keypad key after that may still read as End, so NumPad1 is pressed
        ' until the game pauses, then until it resumes; three seconds later it should be at 1.
        Shell.Run("numlockx", "on")
        Dim paused As Boolean = False, resumedAt As Double = 0, lastPress As Double = 0
        Try
            g.Run(Function(t)
                      If resumedAt > 0 Then Return t > resumedAt + 3
                      If g.Field("Stopped") <> paused Then
                          If paused Then resumedAt = t Else paused = True
                      ElseIf t > lastPress + 0.3 Then
                          Shell.Run("xdotool", "key KP_1")
                          lastPress = t
                      End If
                      Return False
                  End Function)
        Finally
            Shell.Run("numlockx", "off")
        End Try
        Assert.True(resumedAt > 0)
        Assert.InRange(Of Single)(g.Field("TimeFactor"), 0.95, 1.05)
    End Sub

    <Fact>
    Public Sub TheExplosionShakeFadesToZero()
        Dim g As New Game
        g.SetField("EnemyHealth", 0L)
        Dim shook As Boolean = False, numbers As Boolean = True
        ' The game ends itself three seconds after the explosion, so the loop stops before that.
        g.Run(Function(t)
                  shook = shook OrElse g.Field("Shaking") > 0
                  numbers = numbers AndAlso Not Single.IsNaN(g.Field("ShakingInt"))
                  Return shook AndAlso g.Field("Shaking") = 0
              End Function, limit:=2)
        Assert.True(shook)
        Assert.True(numbers)
        Assert.Equal(0L, g.Field("Shaking"))
        Assert.Equal(0.0F, g.Field("ShakingInt"))
    End Sub
End Class

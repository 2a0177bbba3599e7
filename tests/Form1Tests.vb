' One test a job of ../shared/JOBS.md, then the rules they rest on. Each test shows a real Form1, so
' its Load runs, and drives its own key handlers, timer tick and paint by reflection.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Binds private instance members, so the helpers below can reach Form1's fields and handlers
    ''' by name; a misspelled name makes GetField or GetMethod return Nothing, and the next call
    ''' throws.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' xUnit builds a new test class instance for each Fact, so every test gets its own freshly
    ''' loaded form, and Dispose releases it afterwards.
    ''' </summary>
    Private ReadOnly game As New Form1()

    Public Sub New()
        ' Show runs the form's Load, which must finish before any field is read. The random source
        ' is swapped only after that, so anything Load drew came from the form's own generator.
        game.Show()
        ' The form's "rnd" field must accept a Random, or SetValue throws.
        SetField("rnd", New FixedRandom())
    End Sub

    ' Always 1: no unbreakable bricks after this, each broken brick drops a "life", kicks go left.
    Private Class FixedRandom
        Inherits Random

        ''' <summary>
        ''' Only this two-argument overload is overridden; other Next overloads and NextDouble keep
        ''' the base behaviour.
        ''' </summary>
        Public Overrides Function [Next](minValue As Integer, maxValue As Integer) As Integer
            Return 1
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        game.Dispose()
    End Sub

    Private Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, Hidden).GetValue(game)
    End Function

    Private Sub SetField(name As String, value As Object)
        GetType(Form1).GetField(name, Hidden).SetValue(game, value)
    End Sub

    ''' <summary>
    ''' The handler is invoked with the form as sender, as the real event would do it; any exception
    ''' it throws arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Private Sub Run(method As String, e As EventArgs)
        GetType(Form1).GetMethod(method, Hidden).Invoke(game, {game, e})
    End Sub

    Private Sub Tick()
        Run("gameTimer_Tick", EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Only KeyDown is sent, so a key stays held across ticks until Form1_KeyUp is run for it, as
    ''' the paddle test does before switching direction.
    ''' </summary>
    Private Sub Press(key As Keys)
        Run("Form1_KeyDown", New KeyEventArgs(key))
    End Sub

    Private Function TimerOn() As Boolean
        ' VB creates the backing field "_GameTimer" for a WithEvents member named GameTimer, which
        ' is why the underscore name is read here.
        Return CType(Field("_GameTimer"), Timer).Enabled
    End Function

    Private Sub Aim(x As Integer, y As Integer, speedX As Integer, speedY As Integer)
        ' The ball is always 12 by 12, so a ball placed at x - 6 is centred on x. The speeds are
        ' stored as given, which lets a test start the ball anywhere mid-flight.
        SetField("ball", New Rectangle(x, y, 12, 12))
        SetField("ballSpeedX", speedX)
        SetField("ballSpeedY", speedY)
    End Sub

    Private Function Paddle() As Rectangle
        ' Field returns Object, and the implicit conversion to Rectangle relies on Option Strict
        ' being off.
        Return Field("paddle")
    End Function

    Private Function Ball() As Rectangle
        Return Field("ball")
    End Function

    Private Function Speed() As Point
        Return New Point(Field("ballSpeedX"), Field("ballSpeedY"))
    End Function

    ' Leaves a brick at 400, 300 with the given health, after a breakable one out of the way.
    Private Function OneBrick(health As Integer) As Rectangle
        ' These are the form's own list instances, so clearing and refilling them changes the game
        ' directly; the two lists are kept paired index for index.
        Dim bricks As List(Of Rectangle) = Field("bricks")
        Dim healths As List(Of Integer) = Field("brickHealth")
        bricks.Clear()
        healths.Clear()
        bricks.AddRange({New Rectangle(800, 500, 20, 20), New Rectangle(400, 300, 60, 20)})
        healths.AddRange({1, health})
        Return bricks(1)
    End Function

    ' Paints the form through its own Paint handler and reads the colours in the area.
    Private Function Pixels(area As Rectangle) As List(Of Integer)
        ' The bitmap matches the 950 by 650 client size. Painting into it lets pixels be read
        ' without capturing the screen.
        Dim bmp As New Bitmap(950, 650)
        Using g = Graphics.FromImage(bmp)
            Run("Form1_Paint", New PaintEventArgs(g, New Rectangle(0, 0, 950, 650)))
        End Using
        ' x is the outer loop and y the inner one, so two lists taken from the same area can be
        ' compared element by element. A point outside the bitmap makes GetPixel throw.
        Return (From x In Enumerable.Range(area.X, area.Width), y In Enumerable.Range(area.Y, area.Height)
                Select bmp.GetPixel(x, y).ToArgb()).ToList()
    End Function

    ' Clicks the named button of the dialog that the call opens; returns the dialog's caption.
    Private Function Answer(button As String, opens As Action) As String
        Dim caption As String = Nothing
        ' opens() blocks while the dialog is modal. This timer still ticks because the dialog
        ' pumps messages on this thread. If no dialog appears, opens returns and caption stays
        ' Nothing.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f Is game Then Continue For
                                   ' Stopping first keeps a later tick from clicking in some other
                                   ' form. First throws if no button has that text.
                                   t.Stop()
                                   caption = f.Text
                                   f.Controls.OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()
                                   Exit For
                               Next
                           End Sub
        t.Start()
        opens()
        t.Dispose()
        Return caption
    End Function

    <Fact>
    Public Sub StartOpensLevelOneWaitingForSpace()
        Assert.Equal("Brick Breaker", game.Text)
        Assert.Equal(Color.Black, game.BackColor)
        Assert.Equal(New Size(950, 650), game.ClientSize)
        Dim area = Screen.FromControl(game).WorkingArea
        ' Centred to within one pixel each way, which allows for integer halving of odd sizes.
        Assert.InRange(game.Left + game.Width \ 2 - (area.Left + area.Width \ 2), -1, 1)
        Assert.InRange(game.Top + game.Height \ 2 - (area.Top + area.Height \ 2), -1, 1)
        Assert.Equal(40, CType(Field("bricks"), List(Of Rectangle)).Count)
        ' Comparing arrays of Object checks the boxed integers by value.
        Assert.Equal({0, 3, 1}, {Field("score"), Field("lives"), Field("level")})
        Assert.InRange(Paddle().Bottom, 550, 650)
        Assert.True(Ball().Bottom <= Paddle().Top)
        Assert.False(TimerOn())
        ' Only the presence of some white pixel in this band is checked, not which text it belongs
        ' to.
        Assert.Contains(Color.White.ToArgb(), Pixels(New Rectangle(330, 340, 300, 30)))
    End Sub

    <Fact>
    Public Sub SpaceStartsThenPausesAndResumes()
        Dim painted = False
        Press(Keys.Space)
        Assert.True(TimerOn())
        ' Update flushes any pending paint, so the handler added next counts only the paint caused
        ' by pausing.
        game.Update()
        AddHandler game.Paint, Sub() painted = True
        Press(Keys.Space)
        game.Update()
        Assert.True(painted)
        Assert.False(TimerOn())
        Assert.Contains(Color.Yellow.ToArgb(), Pixels(New Rectangle(400, 340, 150, 30)))
        Press(Keys.Space)
        Assert.True(TimerOn())
    End Sub

    <Fact>
    Public Sub PaddleMovesTwelveAndStopsAtTheEdges()
        Dim start = Paddle().X
        Press(Keys.Left)
        ' Movement happens on the tick while the key is held, at 12 per tick.
        Tick()
        Assert.Equal(start - 12, Paddle().X)
        SetField("paddle", New Rectangle(5, Paddle().Y, 100, 15))
        Tick()
        ' From X 5, a 12 step would give -7; the result is expected to clamp to 0.
        Assert.Equal(0, Paddle().X)
        Run("Form1_KeyUp", New KeyEventArgs(Keys.Left))
        Press(Keys.Right)
        SetField("paddle", New Rectangle(845, Paddle().Y, 100, 15))
        Tick()
        ' From 845, a 12 step gives 857; the expected clamp is 950 - 100 = 850.
        Assert.Equal(850, Paddle().X)
    End Sub

    <Fact>
    Public Sub BallMovesAndBouncesOffWallsAndTop()
        Aim(400, 300, 3, -5)
        Tick()
        ' One tick adds the speed to the position: 400 + 3 and 300 - 5.
        Assert.Equal(New Point(403, 295), Ball().Location)
        Aim(2, 300, -3, 5)
        Tick()
        Assert.Equal(New Point(3, 5), Speed())
        ' 935 + 12 + 3 passes the 950 right edge, so the X speed flips to -3.
        Aim(935, 300, 3, 5)
        Tick()
        Assert.Equal(New Point(-3, 5), Speed())
        Aim(400, 3, 3, -5)
        Tick()
        Assert.Equal(New Point(3, 5), Speed())
    End Sub

    <Fact>
    Public Sub PaddleSendsTheBallUpAtAnAngleSetByTheHit()
        Dim p = Paddle()
        ' Left end, centre, right end: 60 degrees left, straight up (then 2 sideways), 60 degrees right.
        For Each c In {New With {.X = p.Left, .Speed = New Point(-7, -4)},
                       New With {.X = p.Left + 50, .Speed = New Point(-2, -8)},
                       New With {.X = p.Right, .Speed = New Point(7, -4)}}
            Aim(c.X - 6, p.Top - 12, 0, 8)
            Tick()
            Assert.Equal(c.Speed, Speed())
            Assert.Equal(p.Top - 12, Ball().Y)
        Next
    End Sub

    <Fact>
    Public Sub BrickHitTakesHealthAndBreaksAtZero()
        Dim brick = OneBrick(2)
        Dim health As List(Of Integer) = Field("brickHealth")
        ' Placed 1 below the brick and moving up 3, the ball overlaps it after the tick.
        Aim(brick.X + 20, brick.Bottom + 1, 0, -3)
        Tick()
        ' The target brick drops from 2 to 1, and only the Y speed flips.
        Assert.Equal({1, 1}, health)
        Assert.Equal(3, Speed().Y)
        Aim(brick.X + 20, brick.Bottom + 1, 0, -3)
        Tick()
        ' The second hit removes the brick, leaving only the decoy's health; a break scores 10.
        Assert.Equal({1}, health)
        Assert.Equal(10, Field("score"))
        brick = OneBrick(999)
        Aim(brick.X + 20, brick.Bottom + 1, 0, -3)
        Tick()
        ' health still refers to the form's list, which OneBrick cleared and refilled. A hit
        ' leaves 999 as it is.
        Assert.Equal({1, 999}, health)
    End Sub

    <Fact>
    Public Sub BrickTurnsTheBallAwayFromTheSideItStruck()
        Dim brick = OneBrick(999)
        ' The ball enters from the left, right, top and bottom.
        For Each c In {New With {.At = New Point(brick.Left - 10, brick.Y + 4), .Speed = New Point(3, 0), .After = New Point(-3, 0)},
                       New With {.At = New Point(brick.Right, brick.Y + 4), .Speed = New Point(-3, 0), .After = New Point(3, 0)},
                       New With {.At = New Point(brick.X + 24, brick.Top - 10), .Speed = New Point(3, 3), .After = New Point(3, -3)},
                       New With {.At = New Point(brick.X + 24, brick.Bottom - 2), .Speed = New Point(3, -3), .After = New Point(3, 3)}}
            Aim(c.At.X, c.At.Y, c.Speed.X, c.Speed.Y)
            Tick()
            Assert.Equal(c.After, Speed())
            Assert.False(Ball().IntersectsWith(brick))
        Next
    End Sub

    <Fact>
    Public Sub BrickColourShowsHealthLeft()
        Dim bricks As List(Of Rectangle) = Field("bricks")
        Dim health As List(Of Integer) = Field("brickHealth")
        Dim expected = {Color.Gray, Color.Yellow, Color.Orange, Color.Red}
        For i = 0 To 3
            health(i) = {999, 3, 2, 1}(i)
        Next
        For i = 0 To 3
            ' Samples one pixel 30 right of and 10 below each brick's corner; health 999, 3, 2, 1
            ' should give gray, yellow, orange, red.
            Assert.Equal(expected(i).ToArgb(), Pixels(New Rectangle(bricks(i).X + 30, bricks(i).Y + 10, 1, 1))(0))
        Next
    End Sub

    <Fact>
    Public Sub PowerUpDropsFallsAndIsCaught()
        Dim brick = OneBrick(1)
        Aim(brick.X + 20, brick.Bottom + 1, 0, -3)
        Tick()
        Dim powerUps As List(Of Rectangle) = Field("powerUps")
        Dim types As List(Of String) = Field("powerUpType")
        ' After the breaking tick, the drop is expected 15 square at the brick's X and 5 below its
        ' top.
        Assert.Equal({New Rectangle(brick.X, brick.Y + 5, 15, 15)}, powerUps)
        Assert.Equal({"life"}, types)
        ' This point lies inside that 15-pixel square.
        Assert.Equal(Color.Pink.ToArgb(), Pixels(New Rectangle(brick.X + 7, brick.Y + 12, 1, 1))(0))
        ' Moving the drop onto the paddle makes the next tick catch it.
        powerUps(0) = New Rectangle(Paddle().X, Paddle().Y - 10, 15, 15)
        Tick()
        Assert.Equal(4, Field("lives"))
        powerUps.Add(New Rectangle(Paddle().X, Paddle().Y - 10, 15, 15))
        types.Add("expand")
        Tick()
        ' The default width of 100 plus 40 gives 140, and caught drops leave both lists.
        Assert.Equal(140, Paddle().Width)
        Assert.Empty(powerUps)
        Assert.Empty(types)
    End Sub

    <Fact>
    Public Sub PowerUpsPastTheBottomGoAndTheWidthStopsAt200()
        Dim powerUps As List(Of Rectangle) = Field("powerUps")
        Dim types As List(Of String) = Field("powerUpType")
        powerUps.AddRange({New Rectangle(10, 100, 15, 15), New Rectangle(10, 648, 15, 15), New Rectangle(Paddle().X, Paddle().Y, 15, 15)})
        types.AddRange({"life", "expand", "expand"})
        SetField("paddle", New Rectangle(Paddle().X, Paddle().Y, 180, 15))
        Tick()
        ' The drop at 100 falls 5 to 105. The one at 648 passes the 650 bottom and goes along with
        ' its type. The caught one would take 180 to 220 but stops at 200.
        Assert.Equal({New Rectangle(10, 105, 15, 15)}, powerUps)
        Assert.Equal({"life"}, types)
        Assert.Equal(200, Paddle().Width)
    End Sub

    <Fact>
    Public Sub LostBallCostsALifeAndIsPutBackAtBaseSpeed()
        ' Y 651 is below the 650 client height, so the ball is lost.
        Aim(400, 651, 5, 5)
        Tick()
        Assert.Equal(2, Field("lives"))
        Assert.Equal(Paddle().Y - 20, Ball().Y)
        ' Whatever its speed before, the ball restarts at base speed 4, -4, 20 above the paddle.
        Assert.Equal(New Point(4, -4), Speed())
    End Sub

    <Fact>
    Public Sub GameOverStopsAndYesRestartsNoCloses()
        ' The timer is started so the test can see game over stop it, and the non-zero
        ' lastSpeedIncrease shows that it resets.
        Press(Keys.Space)
        SetField("lives", 1)
        SetField("score", 120)
        SetField("lastSpeedIncrease", 100)
        Aim(400, 651, 5, 5)
        Assert.Equal("Game Over", Answer("Yes", AddressOf Tick))
        Assert.Equal({0, 3, 1, 0}, {Field("score"), Field("lives"), Field("level"), Field("lastSpeedIncrease")})
        Assert.Equal(40, CType(Field("bricks"), List(Of Rectangle)).Count)
        Assert.False(TimerOn())
        Press(Keys.Space)
        Assert.True(TimerOn())
        SetField("lives", 1)
        Aim(400, 651, 5, 5)
        ' Answering No closes the form, which disposes it.
        Assert.Equal("Game Over", Answer("No", AddressOf Tick))
        Assert.True(game.IsDisposed)
    End Sub

    <Fact>
    Public Sub LevelClearedLoadsTheNextLevelFaster()
        Dim health As List(Of Integer) = Field("brickHealth")
        ' With every brick at 999, nothing breakable remains, and one tick is expected to load
        ' level 2 with 50 bricks of health 2.
        For i = 0 To health.Count - 1
            health(i) = 999
        Next
        Aim(400, 300, 5, 5)
        Tick()
        Assert.Equal(2, Field("level"))
        Assert.Equal(Enumerable.Repeat(2, 50), health)
        Assert.Equal(Paddle().Y - 20, Ball().Y)
        Assert.Equal(New Point(7, -7), Speed())
        SetField("ballSpeedY", 0)
        ' Calling LoadLevel directly while the Y speed is 0 is expected to set it to -3.
        game.LoadLevel(2)
        Assert.Equal(-3, Speed().Y)
    End Sub

    <Fact>
    Public Sub EveryHundredPointsSpeedsTheBallUpFivePercent()
        SetField("score", 100)
        Aim(400, 300, 20, -20)
        Tick()
        ' 20 × 1.05 = 21 for each axis, keeping the sign. The second tick at the same score leaves
        ' the speed alone, so each hundred points counts once.
        Assert.Equal(New Point(21, -21), Speed())
        Tick()
        Assert.Equal(New Point(21, -21), Speed())
    End Sub

    <Fact>
    Public Sub ClearingLevelTenWinsAndYesPlaysAgain()
        Press(Keys.Space)
        SetField("level", 10)
        SetField("score", 50)
        ' Empty lists at level 10 mean the level is cleared on the next tick, which is expected to
        ' bring up the Victory dialog.
        CType(Field("bricks"), List(Of Rectangle)).Clear()
        CType(Field("brickHealth"), List(Of Integer)).Clear()
        Assert.Equal("Victory", Answer("Yes", AddressOf Tick))
        Assert.Equal({0, 3, 1}, {Field("score"), Field("lives"), Field("level")})
        Assert.Equal(40, CType(Field("bricks"), List(Of Rectangle)).Count)
        Assert.False(TimerOn())
        Assert.False(Field("gameStarted"))
    End Sub

    <Fact>
    Public Sub HudFollowsScoreLivesAndLevel()
        ' These HUD bands start at 0, 3 and 1, so setting 7 must change the pixels drawn in each
        ' one.
        For Each c In {New With {.Name = "score", .X = 10}, New With {.Name = "lives", .X = 120}, New With {.Name = "level", .X = 220}}
            Dim area As New Rectangle(c.X, 10, 100, 20)
            Dim before = Pixels(area)
            SetField(c.Name, 7)
            Assert.NotEqual(before, Pixels(area))
        Next
    End Sub
End Class

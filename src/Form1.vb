Imports System.Media

Public Class Form1

    ' Ball variables
    Dim ball As Rectangle
    Dim ballSpeedX As Integer = 4
    Dim ballSpeedY As Integer = -4
    ' Paddle variables
    Dim paddle As Rectangle
    Dim paddleSpeed As Integer = 12
    Dim moveLeft As Boolean
    Dim moveRight As Boolean
    ' Bricks (list for easy removal)
    Dim bricks As New List(Of Rectangle)
    ''' <summary>
    ''' Holds the hit points for the brick at the same index in bricks, so both lists must always be
    ''' added to and removed from together; 999 marks a brick that never breaks.
    ''' </summary>
    Dim brickHealth As New List(Of Integer)
    ' Score, level, lives
    Dim score As Integer = 0
    Dim level As Integer = 1
    Dim lives As Integer = 3
    ' Game state
    Dim gameStarted As Boolean = False
    Dim gamePaused As Boolean = False
    ' Power-ups
    Dim powerUps As New List(Of Rectangle)
    ''' <summary>
    ''' Holds "expand" or "life" for the power-up at the same index in powerUps; both lists must
    ''' stay aligned.
    ''' </summary>
    Dim powerUpType As New List(Of String)
    Dim powerUpSpeed As Integer = 5
    Dim rnd As New Random()
    ' Sounds
    Dim bounceSound As New SoundPlayer()
    Dim brickSound As New SoundPlayer()
    ' Ball speed increase threshold
    Dim lastSpeedIncrease As Integer = 0
    Dim hudFont As New Font("Arial", 12)
    Dim startFont As New Font("Arial", 22, FontStyle.Bold)
    Dim pauseFont As New Font("Arial", 24, FontStyle.Bold)

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Font scaling may have shrunk the designer's size; the play area is 950 x 650.
        Me.ClientSize = New Size(950, 650)
        CenterToScreen()
        Me.DoubleBuffered = True
        Me.BackColor = Color.Black
        Me.Text = "Brick Breaker"
        ' Do NOT start timer here; wait for spacebar
        GameTimer.Stop()
        InitGame()
    End Sub

    Public Sub InitGame()
        ' Initialize paddle and ball
        paddle = New Rectangle(Me.Width \ 2 - 50, Me.Height - 60, 100, 15)
        ball = New Rectangle(Me.Width \ 2, Me.Height - 80, 12, 12)
        LoadLevel(level)
    End Sub

    Public Sub LoadLevel(lvl As Integer)
        bricks.Clear()
        brickHealth.Clear()
        ' Level 1 gives 4 rows of 10 bricks, each 65 px apart, so the last column ends at x = 675.
        Dim rows As Integer = 3 + lvl
        Dim cols As Integer = 10
        Dim brickWidth As Integer = 60
        Dim brickHeight As Integer = 20
        For i = 0 To rows - 1
            For j = 0 To cols - 1
                Dim br As New Rectangle(30 + j * (brickWidth + 5), 40 + i * (brickHeight + 5), brickWidth, brickHeight)
                bricks.Add(br)
                ' Indestructible block chance (10%)
                If rnd.Next(0, 10) = 0 Then
                    brickHealth.Add(999) ' Indestructible
                Else
                    ' Level 1 gives 1 hit, levels 2 and 3 give 2, levels 4 and 5 give 3.
                    brickHealth.Add(1 + lvl \ 2) ' Health increases with level
                End If
            Next
        Next

        ' Ensure ball speed is non-zero
        Dim minSpeed As Integer = 10
        ' Moves each speed one step away from zero while under 10; a zero X stays zero here and
        ' becomes 1 below.
        If Math.Abs(ballSpeedX) < minSpeed Then ballSpeedX += Math.Sign(ballSpeedX)
        If Math.Abs(ballSpeedY) < minSpeed Then
            ballSpeedY += Math.Sign(ballSpeedY)
            If ballSpeedY = 0 Then ballSpeedY = -1
        End If
        ' Increase ball speed each level: every caller resets it to 4 and -4 first, so level n adds n.
        ballSpeedX += lvl
        ballSpeedY -= lvl
    End Sub

    ''' <summary>
    ''' Runs every 16 ms once started. Later steps read positions and speeds set by earlier ones.
    ''' </summary>
    Private Sub gameTimer_Tick(sender As Object, e As EventArgs) Handles GameTimer.Tick
        ' Move paddle
        If moveLeft Then paddle.X -= paddleSpeed
        If moveRight Then paddle.X += paddleSpeed
        If paddle.X < 0 Then paddle.X = 0
        If paddle.X + paddle.Width > Me.ClientSize.Width Then paddle.X = Me.ClientSize.Width - paddle.Width

        ' Move ball
        ball.X += ballSpeedX
        ball.Y += ballSpeedY

        ' Ball collision with walls
        If ball.X <= 0 Or ball.X + ball.Width >= Me.ClientSize.Width Then ballSpeedX = -ballSpeedX
        If ball.Y <= 0 Then ballSpeedY = -ballSpeedY
        If ball.Y > Me.ClientSize.Height Then
            lives -= 1
            If lives <= 0 Then
                GameTimer.Stop()
                Dim result = MessageBox.Show("Game Over!" & vbCrLf & "Score: " & score & vbCrLf & vbCrLf & "Restart the game?", "Game Over", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    RestartGame()
                Else
                    Me.Close()
                End If
            Else
                ResetBall()
            End If
        End If

        ' Ball collision with paddle
        If ball.IntersectsWith(paddle) Then
            ' Calculate collision angle based on where the ball hits the paddle
            Dim hitPoint As Double = ((ball.X + ball.Width / 2) - paddle.X) / paddle.Width
            ' A hit at the paddle centre sends the ball straight up. A hit at either end tilts it
            ' by up to pi/3, which is 60 degrees.
            Dim angle As Double = (hitPoint - 0.5) * Math.PI / 1.5 ' Max angle ~60 degrees
            Dim speed As Double = Math.Sqrt(ballSpeedX * ballSpeedX + ballSpeedY * ballSpeedY)
            ballSpeedX = CInt(speed * Math.Sin(angle))
            ' The total speed is kept apart from rounding, and the ball always leaves upward.
            ballSpeedY = CInt(-Math.Abs(speed * Math.Cos(angle)))
            ' Prevent ball from sticking
            ball.Y = paddle.Y - ball.Height
        End If

        ' Ensure ball never moves too slow horizontally
        If Math.Abs(ballSpeedX) < 2 Then
            ' A near-vertical ball gets a random sideways speed of 2, so it cannot bounce straight
            ' up and down forever.
            If rnd.Next(0, 2) = 0 Then ballSpeedX = 2 Else ballSpeedX = -2
        End If

        ' Increase ball speed with score
        If score >= lastSpeedIncrease + 100 Then
            ' At 10 points a brick, this runs every 10 bricks. Each size is rounded up, so a speed of
            ' 6 gives 6.3, which becomes 7.
            ballSpeedX = CInt(Math.Sign(ballSpeedX) * Math.Ceiling(Math.Abs(ballSpeedX) * 1.05))
            ballSpeedY = CInt(Math.Sign(ballSpeedY) * Math.Ceiling(Math.Abs(ballSpeedY) * 1.05))
            lastSpeedIncrease += 100
        End If

        ' Ball collision with bricks (segmented, with health and indestructible blocks)
        For i = bricks.Count - 1 To 0 Step -1
            If ball.IntersectsWith(bricks(i)) Then
                ' Indestructible check
                If brickHealth(i) <> 999 Then brickHealth(i) -= 1
                Dim brick = bricks(i)
                ' Collision direction detection
                Dim fromLeft As Integer = ball.Right - brick.Left
                Dim fromRight As Integer = brick.Right - ball.Left
                Dim fromTop As Integer = ball.Bottom - brick.Top
                Dim fromBottom As Integer = brick.Bottom - ball.Top
                ' Find the smallest overlap
                Dim minOverlap As Integer = Math.Min(Math.Min(fromLeft, fromRight), Math.Min(fromTop, fromBottom))
                If minOverlap = fromLeft Then
                    ' Hit left side of brick
                    ball.X -= fromLeft
                    ballSpeedX = -Math.Abs(ballSpeedX)
                ElseIf minOverlap = fromRight Then
                    ' Hit right side of brick
                    ball.X += fromRight
                    ballSpeedX = Math.Abs(ballSpeedX)
                ElseIf minOverlap = fromTop Then
                    ' Hit top of brick
                    ball.Y -= fromTop
                    ballSpeedY = -Math.Abs(ballSpeedY)
                Else
                    ' Hit bottom of brick
                    ball.Y += fromBottom
                    ballSpeedY = Math.Abs(ballSpeedY)
                End If
                If brickHealth(i) <= 0 Then
                    ' Random power-up drop
                    If rnd.Next(0, 100) < 25 Then ' 25% chance
                        ' This must run before RemoveAt, because it reads the brick's position.
                        powerUps.Add(New Rectangle(bricks(i).X, bricks(i).Y, 15, 15))
                        If rnd.Next(0, 2) = 0 Then
                            powerUpType.Add("expand")
                        Else
                            powerUpType.Add("life")
                        End If
                    End If
                    bricks.RemoveAt(i)
                    brickHealth.RemoveAt(i)
                    score += 10
                End If
                Exit For
            End If
        Next

        ' Power-ups movement and collision
        For i = powerUps.Count - 1 To 0 Step -1
            powerUps(i) = New Rectangle(powerUps(i).X, powerUps(i).Y + powerUpSpeed, 15, 15)
            If powerUps(i).IntersectsWith(paddle) Then
                If powerUpType(i) = "expand" Then
                    ' A 100 px paddle grows to 140, then 180, and then stays at 200.
                    paddle.Width = Math.Min(paddle.Width + 40, 200)
                End If
                If powerUpType(i) = "life" Then
                    lives += 1
                End If
                powerUps.RemoveAt(i)
                powerUpType.RemoveAt(i)
            ElseIf powerUps(i).Y > Me.ClientSize.Height Then
                powerUps.RemoveAt(i)
                powerUpType.RemoveAt(i)
            End If
        Next

        ' Check if all destructible bricks are cleared
        Dim breakableLeft As Boolean = False
        ' The level advances only when no breakable brick remains, so unbreakable bricks never
        ' block a level, and an empty list also advances it.
        For Each h In brickHealth
            If h <> 999 Then
                breakableLeft = True
                Exit For
            End If
        Next
        If Not breakableLeft Then
            level += 1
            If level > 10 Then
                GameTimer.Stop()
                Dim result = MessageBox.Show("You Win!" & vbCrLf & "Final Score: " & score & vbCrLf & vbCrLf & "Play again?", "Victory", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                If result = DialogResult.Yes Then
                    RestartGame()
                Else
                    Me.Close()
                End If
            End If
            ' The ball is reset before the level loads, so the speed-up in LoadLevel starts again
            ' from 4 and -4.
            ResetBall()
            LoadLevel(level)
        End If

        Me.Invalidate()
    End Sub

    Public Sub ResetBall()
        ' Place ball on top of paddle
        ball.X = ClientSize.Width \ 2 - ball.Width \ 2
        ball.Y = paddle.Y - 20
        ballSpeedX = 4
        ballSpeedY = -4
    End Sub

    ' Draw the game and HUD
    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' Draw ball
        Dim g As Graphics = e.Graphics
        g.FillEllipse(Brushes.White, ball)
        ' Draw paddle
        g.FillRectangle(Brushes.Blue, paddle)
        ' Draw bricks
        Dim i As Integer
        For i = 0 To bricks.Count - 1
            Dim br = bricks(i)
            Dim health = brickHealth(i)
            Dim brickColor = Brushes.Red
            ' Colour shows hits left: grey for unbreakable, yellow for 3 or more, orange for 2,
            ' red for 1.
            If health = 999 Then
                brickColor = Brushes.Gray
            ElseIf health >= 3 Then
                brickColor = Brushes.Yellow
            ElseIf health = 2 Then
                brickColor = Brushes.Orange
            End If
            g.FillRectangle(brickColor, br)
        Next
        ' HUD: Score, Lives, Level
        g.DrawString("Score: " & score, hudFont, Brushes.White, 10, 10)
        g.DrawString("Lives: " & lives, hudFont, Brushes.White, 120, 10)
        g.DrawString("Level: " & level, hudFont, Brushes.White, 220, 10)
        ' Draw "Press SPACE to Start"
        If Not gameStarted Then
            g.DrawString("Press SPACE to Start", startFont, Brushes.White, CSng(Me.Width / 2 - 150), CSng(Me.Height / 2))
        End If
        ' Draw "PAUSED" if paused
        If gamePaused Then
            g.DrawString("PAUSED", pauseFont, Brushes.Yellow, CSng(Me.Width / 2 - 80), CSng(Me.Height / 2))
        End If
        ' Draw power-ups
        For i = 0 To powerUps.Count - 1
            If powerUpType(i) = "expand" Then
                g.FillEllipse(Brushes.Green, powerUps(i))
            Else
                g.FillEllipse(Brushes.Pink, powerUps(i))
            End If
        Next
    End Sub

    ' Input handling
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Left Then moveLeft = True
        If e.KeyCode = Keys.Right Then moveRight = True
        ' The first Space starts the timer, and each Space after that toggles pause.
        If e.KeyCode = Keys.Space Then
            If Not gameStarted Then
                gameStarted = True
                GameTimer.Start()
            Else
                gamePaused = Not gamePaused
                If gamePaused Then
                    GameTimer.Stop()
                    Me.Invalidate()
                Else
                    GameTimer.Start()
                End If
            End If
        End If
    End Sub

    Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Left Then moveLeft = False
        If e.KeyCode = Keys.Right Then moveRight = False
    End Sub

    ' Restart the game after game over or victory
    Public Sub RestartGame()
        score = 0
        level = 1
        lives = 3
        lastSpeedIncrease = 0
        bricks.Clear()
        brickHealth.Clear()
        powerUps.Clear()
        powerUpType.Clear()
        gameStarted = False
        gamePaused = False
        ' The base speeds are restored before InitGame, so the level 1 load again gives 6 and -6.
        ' Space is needed to start again.
        ballSpeedX = 4
        ballSpeedY = -4
        InitGame()
        Me.Invalidate()
    End Sub
End Class

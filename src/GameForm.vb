' Runs an arcade loop in which a ship collects drifting circles while a triangle swallows those
' that drift into it. A Windows Forms timer calls OnTick about 60 times a second. OnTick advances
' the wave, fog, lightning and shake state, moves and scores each object, moves the ship from the
' held-key flags, and then requests a repaint. OnPaint reads the same fields to draw the frame.
' The key handlers only set flags, so every position change happens inside OnTick. Sounds play on
' background tasks, and the screen shake is handed back to the UI thread.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Media

Public Class GameForm
    Inherits Form

    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so OnTick, the key handlers and OnPaint
    ''' never run at the same time.
    ''' </summary>
    Private gameTimer As Timer
    ''' <summary>
    ''' Client-area rectangle used both for collision tests and as the destination of the ship
    ''' sprite.
    ''' </summary>
    Private ship As RectangleF
    ''' <summary>
    ''' Pixels moved per tick for each held arrow key; holding two keys moves on both axes at once.
    ''' </summary>
    Private shipSpeed As Single = 6

    Private objects As New List(Of FloatingObject)
    Private rnd As New Random
    Private score As Integer = 0
    Private lblScore As Label
    Private lblMsg As Label
    Private paused As Boolean = False
    Private fps As Integer = 60
    Private waveOffset As Single = 0
    ''' <summary>
    ''' Set to 255 on a strike and lowered by 20 per tick, so it reaches 0 after 13 ticks;
    ''' lightningTimer (15 to 39) blocks a new strike until after that.
    ''' </summary>
    Private lightningAlpha As Integer = 0
    Private lightningTimer As Integer = 0
    Private fogOffset As Single = 0
    Private thunderPending As Boolean = False
    Private shakeTime As Integer = 0
    Private shakeOffset As PointF = PointF.Empty

    ''' <summary>
    ''' Triangle corners as fractions of the client width and height; a 1000 by 700 client gives
    ''' (550, 56), (120, 490) and (880, 490).
    ''' </summary>
    Private triangleRel As PointF() = {
        New PointF(0.55F, 0.08F),
        New PointF(0.12F, 0.7F),
        New PointF(0.88F, 0.7F)
    }

    Private collectSound As SoundPlayer
    Private vanishSound As SoundPlayer
    Private bgMusic As SoundPlayer
    Private thunderSound As SoundPlayer

    Private shipSprite As Image
    Private objectSprite As Image

    Private shipLeft, shipRight, shipUp, shipDown As Boolean

    Public Sub New()
        Text = "Bermuda Triangle Mystery Game"
        DoubleBuffered = True
        Width = 1000
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        ' Width and Height are the outer form size here; MoveShip later clamps the ship inside the
        ' client area.
        ship = New RectangleF(Width / 2 - 25, Height - 120, 50, 50)

        lblScore = New Label() With {
            .Text = "Score: 0",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(12, 12)
        }
        Controls.Add(lblScore)

        lblMsg = New Label() With {
            .Text = "Use arrow keys to move. Collect items, but beware the Triangle!",
            .Font = New Font("Segoe UI", 9),
            .AutoSize = True,
            .Location = New Point(12, 40)
        }
        Controls.Add(lblMsg)

        shipSprite = CreateShipSprite()
        objectSprite = CreateObjectSprite()
        ' Any failure here only shows a warning, and the game keeps running. Players not yet
        ' assigned stay Nothing, and PlayEffect and the ?. call skip them.
        Try
            collectSound = LoadSound("collect.wav")
            vanishSound = LoadSound("vanish.wav")
            bgMusic = LoadSound("bg.wav")
            thunderSound = LoadSound("thunder.wav")
            bgMusic.PlayLooping()
        Catch ex As Exception
            MessageBox.Show("Error loading sound files: " & ex.Message, "Sound Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' CInt(1000 / 60) gives a 17 ms interval.
        gameTimer = New Timer With {.Interval = CInt(1000 / fps)}
        AddHandler gameTimer.Tick, AddressOf OnTick
        gameTimer.Start()

        ' Each object gets a radius of 20 to 39 and a drift in [-1, 1).
        For i As Integer = 1 To 8
            objects.Add(New FloatingObject(
                GetRandomPointAboveBottom(),
                rnd.Next(20, 40),
                rnd.NextDouble() * 2 - 1
            ))
        Next

        AddHandler Me.KeyDown, AddressOf GameForm_KeyDown
        AddHandler Me.KeyUp, AddressOf GameForm_KeyUp
    End Sub


    ' Load reads the file at once, so a missing or unreadable file fails here, before the
    ' player is assigned, and not later in Play.
    Private Function LoadSound(path As String) As SoundPlayer
        Dim player As New SoundPlayer(path)
        player.Load()
        Return player
    End Function

    ' SoundPlayer plays one sound at a time, so an effect stops the looping music; the music
    ' starts again once the effect has finished.
    Private Sub PlayEffect(effect As SoundPlayer)
        If effect Is Nothing Then Return
        ' PlaySync blocks a thread-pool thread instead of the UI thread, so ticks and painting
        ' continue while the effect plays.
        Task.Run(Sub()
                     effect.PlaySync()
                     bgMusic?.PlayLooping()
                 End Sub)
    End Sub

    ''' <summary>
    ''' A 50 by 50 upward triangle, the same size as the ship rectangle, so DrawImage does not
    ''' stretch it.
    ''' </summary>
    Private Function CreateShipSprite() As Image
        Dim bmp As New Bitmap(50, 50)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using br As New SolidBrush(Color.CadetBlue)
                g.FillPolygon(br, New PointF() {New PointF(25, 0), New PointF(50, 50), New PointF(0, 50)})
            End Using
            g.DrawPolygon(Pens.Navy, New PointF() {New PointF(25, 0), New PointF(50, 50), New PointF(0, 50)})
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Drawn once; OnPaint scales it to 2 × Radius for each object.
    ''' </summary>
    Private Function CreateObjectSprite() As Image
        Dim bmp As New Bitmap(40, 40)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using br As New SolidBrush(Color.Goldenrod)
                g.FillEllipse(br, 0, 0, 40, 40)
            End Using
            g.DrawEllipse(Pens.Brown, 0, 0, 40, 40)
        End Using
        Return bmp
    End Function

    Private Sub OnTick(sender As Object, e As EventArgs)
        ' While paused no state advances, but the frame is still repainted.
        If paused Then
            Invalidate()
            Return
        End If

        waveOffset += 0.08F
        fogOffset += 0.02F
        ' Subtracting 2π leaves the sine values unchanged and keeps the phase small.
        If waveOffset > 2 * Math.PI Then waveOffset -= 2 * Math.PI
        If fogOffset > 2 * Math.PI Then fogOffset -= 2 * Math.PI

        ' A 1% chance per idle tick gives about one strike per 100 ticks.
        If lightningTimer <= 0 AndAlso rnd.NextDouble() < 0.01 Then
            lightningTimer = rnd.Next(15, 40)
            lightningAlpha = 255
            thunderPending = True

            ' 70% of strikes get thunder 0.5 to 1.5 s later, then a 25-tick shake.
            If rnd.NextDouble() < 0.7 Then
                Dim thunderDelay As Integer = rnd.Next(500, 1500)
                Task.Run(Sub()
                             Threading.Thread.Sleep(thunderDelay)
                             PlayEffect(thunderSound)
                             ' shakeTime is read and counted down by the UI timer, so it is set on
                             ' the UI thread.
                             BeginInvoke(New MethodInvoker(Sub() shakeTime = 25))
                         End Sub)
            End If

        ElseIf lightningTimer > 0 Then
            lightningTimer -= 1
            lightningAlpha = Math.Max(0, lightningAlpha - 20)
        End If

        If shakeTime > 0 Then
            shakeTime -= 1
            ' The shake shrinks linearly: with shakeTime at 24 the intensity is 3.84, so each
            ' offset is within ±1.92 px, and on the last tick it is 0.
            Dim shakeIntensity As Single = 4 * (shakeTime / 25.0F)
            shakeOffset = New PointF(
            CSng((rnd.NextDouble() - 0.5) * shakeIntensity),
            CSng((rnd.NextDouble() - 0.5) * shakeIntensity))
        Else
            shakeOffset = PointF.Empty
        End If

        For Each obj In objects.ToList()
            ' Each tick moves the object 1.3 × Drift px sideways and 0.4 px down.
            obj.Position = New PointF(obj.Position.X + CSng(obj.Drift) * 1.3F, obj.Position.Y + 0.4F)
            ' Objects 60 px below the bottom respawn near the top with their vanish state cleared;
            ' their old Explanation is only shown again once they vanish.
            If obj.Position.Y > ClientSize.Height + 60 Then
                obj.Position = GetRandomPointAboveBottom()
                obj.IsVanished = False
                obj.VanishProgress = 0
            End If
            If IsPointInTriangle(obj.Center, GetTrianglePolygon()) AndAlso Not obj.IsVanished Then
                ' Progress grows by 0.02 to 0.04 per tick inside the triangle, so vanishing takes
                ' about 25 to 50 ticks; a vanished object keeps drifting until it respawns.
                obj.VanishProgress += 0.02F + CSng(rnd.NextDouble()) * 0.02F
                If obj.VanishProgress >= 1 Then
                    obj.IsVanished = True
                    PlayEffect(vanishSound)
                    obj.Explanation = PickExplanation()
                End If
            End If
            ' Vanished objects cannot be collected. A collected one respawns at once and keeps its
            ' VanishProgress.
            If Not obj.IsVanished AndAlso ship.IntersectsWith(obj.Bounds) Then
                score += 1
                lblScore.Text = "Score: " & score
                PlayEffect(collectSound)
                obj.Position = GetRandomPointAboveBottom()
            End If
        Next

        MoveShip()
        Invalidate()
    End Sub

    Private Function GetRandomPointAboveBottom() As PointF
        ' X runs from 40 to width − 41 and Y from −200 to 139. Math.Max makes a client narrower
        ' than 80 px give Next(40, 40), which returns 40.
        Return New PointF(rnd.Next(40, Math.Max(40, ClientSize.Width - 40)), rnd.Next(-200, 140))
    End Function

    Private Sub GameForm_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Left : shipLeft = True
            Case Keys.Right : shipRight = True
            Case Keys.Up : shipUp = True
            Case Keys.Down : shipDown = True
            ' Each KeyDown flips the state, so key auto-repeat while P is held toggles it again.
            Case Keys.P : paused = Not paused
        End Select
    End Sub

    Private Sub GameForm_KeyUp(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Left : shipLeft = False
            Case Keys.Right : shipRight = False
            Case Keys.Up : shipUp = False
            Case Keys.Down : shipDown = False
        End Select
    End Sub

    Private Sub MoveShip()
        If shipLeft Then ship.X -= shipSpeed
        If shipRight Then ship.X += shipSpeed
        If shipUp Then ship.Y -= shipSpeed
        If shipDown Then ship.Y += shipSpeed
        ' Keeps the whole ship inside the client area; opposite keys held together cancel out.
        ship.X = Math.Max(0, Math.Min(ClientSize.Width - ship.Width, ship.X))
        ship.Y = Math.Max(0, Math.Min(ClientSize.Height - ship.Height, ship.Y))
    End Sub


    ''' <summary>
    ''' Layers are drawn in this order: sea, triangle, ship, objects, fog, lightning, captions.
    ''' Everything before the hint shares the shake offset.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TranslateTransform(shakeOffset.X, shakeOffset.Y)

        ' The sea lines go into a separate bitmap, and then one DrawImage copies it under the
        ' shake transform.
        Using backBuffer As New Bitmap(ClientSize.Width, ClientSize.Height)
            Using g2 As Graphics = Graphics.FromImage(backBuffer)
                g2.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Sea waves with lightning tint
                For i As Integer = 0 To ClientSize.Height Step 3
                    ' The blue level follows a sine over the rows, from 1 to 255; row 0 with
                    ' waveOffset 0 gives 128.
                    Dim waveIntensity = CInt(128 + 127 * Math.Sin(i / 40.0 + waveOffset))
                    ' Add lightning flash tint
                    Dim lightningBoost = CInt(lightningAlpha * 0.3)
                    Dim finalIntensity = Math.Min(255, waveIntensity + lightningBoost)
                    Dim waveColor = Color.FromArgb(255, 0, 0, finalIntensity)

                    Using linePen As New Pen(waveColor, 2)
                        g2.DrawLine(linePen, 0, i, ClientSize.Width, i)
                    End Using
                Next
            End Using
            g.DrawImage(backBuffer, 0, 0)
        End Using

        Dim tri = GetTrianglePolygon()
        Using triFill As New SolidBrush(Color.FromArgb(80, Color.Black))
            g.FillPolygon(triFill, tri)
        End Using
        Using triPen As New Pen(Color.DarkBlue, 3)
            g.DrawPolygon(triPen, tri)
        End Using

        g.DrawImage(shipSprite, ship)

        For Each obj In objects
            If obj.IsVanished Then
                ' Vanished objects have VanishProgress of at least 1, so alpha is 0 or below, and
                ' they are drawn at the floor alpha of 30.
                Dim alpha As Integer = 255 - CInt(obj.VanishProgress * 255)
                Using br As New SolidBrush(Color.FromArgb(Math.Max(30, alpha), Color.Yellow))
                    g.FillEllipse(br, obj.Center.X - obj.Radius, obj.Center.Y - obj.Radius, obj.Radius * 2, obj.Radius * 2)
                End Using
            Else
                g.DrawImage(objectSprite, obj.Position.X - obj.Radius, obj.Position.Y - obj.Radius, obj.Radius * 2, obj.Radius * 2)
            End If
        Next

        ' A full flash scales the fog to 0.6, so the white flash shows through.
        Dim fogDim As Single = 1 - (lightningAlpha / 255.0F) * 0.4F
        For barIdx = 0 To 8
            ' Fog alpha ranges from 35 to 85 before dimming. The nine 100 px bars, spaced 80 px
            ' apart, overlap by 20 px.
            Dim fogIntensity As Integer = 60 + CInt(25 * Math.Sin(fogOffset + barIdx))
            Dim adjustedFog As Integer = CInt(fogIntensity * fogDim)
            Using fogBr As New Drawing2D.LinearGradientBrush(
            New Rectangle(0, barIdx * 80, ClientSize.Width, 100),
            Color.FromArgb(adjustedFog, 200, 200, 200),
            Color.FromArgb(adjustedFog, 160, 160, 160),
            Drawing2D.LinearGradientMode.Horizontal)
                g.FillRectangle(fogBr, 0, barIdx * 80, ClientSize.Width, 100)
            End Using
        Next

        If lightningAlpha > 0 Then
            Using lightningBr As New SolidBrush(Color.FromArgb(lightningAlpha, Color.White))
                g.FillRectangle(lightningBr, Me.ClientRectangle)
            End Using
            ' The bolt is re-randomized on every paint, so it jumps around while the flash fades.
            Dim boltX As Integer = rnd.Next(0, ClientSize.Width)
            For b = 0 To 3
                Dim y1 As Integer = rnd.Next(0, ClientSize.Height \ 3)
                Dim y2 As Integer = y1 + rnd.Next(50, 200)
                Using p As New Pen(Color.FromArgb(255, 255, 255, 200), 2)
                    g.DrawLine(p, boltX + rnd.Next(-20, 20), y1, boltX + rnd.Next(-40, 40), y2)
                End Using
            Next
        End If

        For Each obj In objects
            If obj.IsVanished Then
                Dim exp = obj.Explanation
                Using font As New Font("Segoe UI", 8)
                    ' Wraps the caption at 220 px. The box is centered on the object above its top
                    ' edge, with 5 px side and 3 px top padding.
                    Dim areaSize = g.MeasureString(exp, font, 220)
                    Dim rect = New RectangleF(
                    obj.Position.X - areaSize.Width / 2,
                    obj.Position.Y - obj.Radius - areaSize.Height - 5,
                    areaSize.Width + 10,
                    areaSize.Height + 6)
                    Using textBg As New SolidBrush(Color.FromArgb(180, Color.Black))
                        g.FillRectangle(textBg, rect)
                    End Using
                    g.DrawString(exp, font, Brushes.White, New RectangleF(rect.X + 5, rect.Y + 3, 220, areaSize.Height))
                End Using
            End If
        Next

        ' Removes the shake so the control hint stays still.
        g.ResetTransform()
        Using hintFont As New Font("Segoe UI", 9)
            g.DrawString("Controls: ←↑↓→ move | P pause", hintFont, Brushes.White, 10, ClientSize.Height - 25)
        End Using
    End Sub

    Private Function GetTrianglePolygon() As PointF()
        ' Rebuilt from the current ClientSize on each call, so the triangle follows resizing.
        Return triangleRel.Select(Function(p) New PointF(p.X * ClientSize.Width, p.Y * ClientSize.Height)).ToArray()
    End Function

    Private Function IsPointInTriangle(pt As PointF, tri As PointF()) As Boolean
        Dim p0 = tri(0), p1 = tri(1), p2 = tri(2)
        ' s is twice the signed area of the triangle. Dividing by it gives barycentric weights t,
        ' u and v that sum to 1 whichever way the corners wind.
        Dim s = (p1.Y - p2.Y) * (p0.X - p2.X) + (p2.X - p1.X) * (p0.Y - p2.Y)
        Dim t = ((p1.Y - p2.Y) * (pt.X - p2.X) + (p2.X - p1.X) * (pt.Y - p2.Y)) / s
        Dim u = ((p2.Y - p0.Y) * (pt.X - p2.X) + (p0.X - p2.X) * (pt.Y - p2.Y)) / s
        Dim v = 1 - t - u
        ' All weights at or above 0 mean inside or on an edge; the centroid gives 1/3 for each.
        Return (t >= 0 AndAlso u >= 0 AndAlso v >= 0)
    End Function

    Private Function PickExplanation() As String
        Dim explanations = {
            "Magnetic anomalies may affect compasses and cause navigation errors.",
            "Storms and rogue waves can strike without warning, sinking ships.",
            "The Gulf Stream current sweeps wreckage far from its source.",
            "Underwater methane eruptions can reduce water density, making vessels sink.",
            "Myth and overreporting exaggerate the Triangle's danger."
        }
        ' Next(5) returns 0 to 4, so each caption is equally likely.
        Return explanations(rnd.Next(explanations.Length))
    End Function
End Class

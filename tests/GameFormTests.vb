Imports System.Reflection

''' <summary>
''' Tests drive a GameForm through a subclass that raises key events, and through reflection that
''' reads its private fields and calls its private OnTick, GetTrianglePolygon and IsPointInTriangle.
''' Each test builds its own form and replaces the contents of the private objects list through
''' SetItems, so only the test's own items are at sea. It then presses or releases keys and calls
''' Tick a set number of times before checking the ship, the items and the score. One test moves
''' collect.wav aside and puts it back in a Finally block.
''' </summary>
Public Class GameFormTests
    ' The game's own KeyDown/KeyUp handlers run through the form's OnKeyDown/OnKeyUp.
    Private Class KeyedGameForm
        Inherits GameForm
        Public Sub Press(key As Keys)
            OnKeyDown(New KeyEventArgs(key))
        End Sub
        Public Sub Release(key As Keys)
            OnKeyUp(New KeyEventArgs(key))
        End Sub
    End Class

    ''' <summary>
    ''' Private instance members only. GetField and GetMethod return Nothing for a name that does
    ''' not match, so a renamed member fails here with a NullReferenceException.
    ''' </summary>
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private Shared Function GetField(form As GameForm, name As String) As Object
        ' For a value-type field such as the ship RectangleF, GetValue returns a boxed copy, so
        ' Ship gives a snapshot. The objects list is a reference, so SetItems changes the form's
        ' own list.
        Return GetType(GameForm).GetField(name, Flags).GetValue(form)
    End Function

    Private Shared Sub Tick(form As GameForm, Optional times As Integer = 1)
        For i = 1 To times
            ' Each call is one frame, passing the sender and arguments a timer Tick handler would
            ' receive.
            GetType(GameForm).GetMethod("OnTick", Flags).Invoke(form, {Nothing, EventArgs.Empty})
        Next
    End Sub

    Private Shared Function Ship(form As GameForm) As RectangleF
        Return CType(GetField(form, "ship"), RectangleF)
    End Function

    ' Leaves the given items as the only ones at sea.
    Private Shared Sub SetItems(form As GameForm, ParamArray items As FloatingObject())
        Dim objects = CType(GetField(form, "objects"), List(Of FloatingObject))
        objects.Clear()
        objects.AddRange(items)
    End Sub

    Private Shared Function TriangleCentre(form As GameForm) As PointF
        Dim tri = CType(GetType(GameForm).GetMethod("GetTrianglePolygon", Flags).Invoke(form, Nothing), PointF())
        ' The centroid is the average of the three vertices and lies strictly inside any
        ' non-degenerate triangle.
        Return New PointF((tri(0).X + tri(1).X + tri(2).X) / 3, (tri(0).Y + tri(1).Y + tri(2).Y) / 3)
    End Function

    <Fact>
    Public Sub ArrowKeysSteerTheShipInsideTheClientArea()
        Using form As New KeyedGameForm()
            SetItems(form)
            Dim start = Ship(form).Location
            form.Press(Keys.Right)
            Tick(form)
            ' Holding Right for one frame moves the ship 6 pixels. After the release the next
            ' frame adds nothing, so movement follows held keys rather than single presses.
            Assert.Equal(start.X + 6, Ship(form).X)
            form.Release(Keys.Right)
            Tick(form)
            Assert.Equal(start.X + 6, Ship(form).X)

            form.Press(Keys.Left)
            form.Press(Keys.Down)
            ' 300 frames at 6 pixels is 1800 pixels, which pushes the ship into its limits: X
            ' stops at 0 and Y stops at ClientSize.Height minus the ship height.
            Tick(form, 300)
            Assert.Equal(0, Ship(form).X)
            Assert.Equal(form.ClientSize.Height - Ship(form).Height, Ship(form).Y)
            form.Release(Keys.Left)
            form.Release(Keys.Down)

            Dim before = Ship(form)
            ' A key with no binding neither moves the ship nor pauses the game.
            form.Press(Keys.A)
            Tick(form)
            Assert.Equal(before, Ship(form))
            Assert.False(CBool(GetField(form, "paused")))
        End Using
    End Sub

    <Fact>
    Public Sub PFreezesShipAndItemsUntilPressedAgain()
        Using form As New KeyedGameForm()
            Dim item As New FloatingObject(New PointF(60, 100), 20, 0)
            SetItems(form, item)
            form.Press(Keys.Up)
            form.Press(Keys.P)
            Dim shipBefore = Ship(form)
            ' While paused, five frames leave the ship and the item untouched even though Up is
            ' still held.
            Tick(form, 5)
            Assert.Equal(shipBefore, Ship(form))
            Assert.Equal(New PointF(60, 100), item.Position)

            form.Press(Keys.P)
            Tick(form)
            Assert.Equal(shipBefore.Y - 6, Ship(form).Y)
            ' One frame after unpausing, the held Up key moves the ship 6 pixels and the item
            ' drifts from 100 to 100.4.
            Assert.Equal(100.4F, item.Position.Y)
        End Using
    End Sub

    <Fact>
    Public Sub AnItemOnTheShipIsCollectedUnlessItHasVanished()
        Using form As New KeyedGameForm()
            Dim shipRect = Ship(form)
            Dim onShip As New PointF(shipRect.X + shipRect.Width / 2, shipRect.Y + shipRect.Height / 2)
            ' The item sits at the ship's centre, but because it has vanished it must not score.
            Dim ghost As New FloatingObject(onShip, 20, 0) With {.IsVanished = True}
            SetItems(form, ghost)
            Tick(form)
            Assert.Equal(0, CInt(GetField(form, "score")))

            Dim item As New FloatingObject(onShip, 20, 0)
            SetItems(form, item)
            Tick(form)
            Assert.Equal(1, CInt(GetField(form, "score")))
            Assert.Equal("Score: 1", CType(GetField(form, "lblScore"), Label).Text)
            ' After collection the item has been moved up, above Y 140.
            Assert.True(item.Position.Y < 140)
        End Using

        ' A missing effect sound shows the warning at the start (closed here by a timer), and the
        ' game then collects without it.
        IO.File.Move("collect.wav", "collect.wav.hidden")
        ' Counts the forms closed by the timer. A Windows Forms timer fires only while a message
        ' loop runs, so its Tick falls inside the warning shown by the constructor.
        Dim warnings = 0
        Dim closeWarning As New Timer With {.Interval = 200}
        AddHandler closeWarning.Tick, Sub()
                                          ' The list is copied first because closing a form
                                          ' changes Application.OpenForms during the loop.
                                          For Each shown In Application.OpenForms.Cast(Of Form).ToList()
                                              shown.Close()
                                              warnings += 1
                                          Next
                                      End Sub
        Try
            closeWarning.Start()
            Using form As New KeyedGameForm()
                ' Stopping right after construction keeps the count to the warnings raised while
                ' the form was being built.
                closeWarning.Stop()
                Assert.Equal(1, warnings)
                Dim shipRect = Ship(form)
                SetItems(form, New FloatingObject(New PointF(shipRect.X + 25, shipRect.Y + 25), 20, 0))
                Tick(form)
                Assert.Equal(1, CInt(GetField(form, "score")))
            End Using
        Finally
            closeWarning.Dispose()
            ' The sound file is restored even if an assertion fails, so later tests still find it.
            IO.File.Move("collect.wav.hidden", "collect.wav")
        End Try
    End Sub

    <Fact>
    Public Sub AnItemHeldInTheTriangleVanishesWithAnExplanation()
        Using form As New KeyedGameForm()
            Dim centre = TriangleCentre(form)
            Dim inside As New FloatingObject(centre, 20, 0)
            Dim outside As New FloatingObject(New PointF(40, centre.Y), 20, 0)
            SetItems(form, inside, outside)
            ' Positions are reset every frame, so the inside item stays at the centroid while its
            ' vanishing builds up over 50 frames. The item at X 40 stays outside and its
            ' VanishProgress remains 0.
            For i = 1 To 50
                inside.Position = centre
                outside.Position = New PointF(40, centre.Y)
                Tick(form)
            Next
            Assert.True(inside.IsVanished)
            Assert.NotEmpty(inside.Explanation)
            Assert.False(outside.IsVanished)
            Assert.Equal(0, outside.VanishProgress)

            ' Drifting off the bottom brings it back at the top as a fresh item.
            inside.Position = New PointF(centre.X, form.ClientSize.Height + 61)
            ' The item starts below ClientSize.Height + 61, so this frame brings it back as a
            ' fresh item with its vanishing state reset.
            Tick(form)
            Assert.False(inside.IsVanished)
            Assert.True(inside.VanishProgress < 0.05F)
        End Using
    End Sub

    <Fact>
    Public Sub IsPointInTriangleCountsEdgesAsInsideInEitherVertexOrder()
        Using form As New KeyedGameForm()
            Dim method = GetType(GameForm).GetMethod("IsPointInTriangle", Flags)
            Dim clockwise = {New PointF(0, 0), New PointF(10, 0), New PointF(0, 10)}
            ' Reversing the vertices flips the winding, so the checks run for both orientations.
            Dim anticlockwise = clockwise.Reverse().ToArray()
            For Each tri In {clockwise, anticlockwise}
                Assert.True(CBool(method.Invoke(form, {New PointF(2, 2), tri})))
                ' (5,5) lies on the edge x + y = 10 and must count as inside. (6,6) gives 12,
                ' which is outside.
                Assert.True(CBool(method.Invoke(form, {New PointF(5, 5), tri})))
                Assert.False(CBool(method.Invoke(form, {New PointF(6, 6), tri})))
            Next
        End Using
    End Sub
End Class

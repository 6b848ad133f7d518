''' <summary>
''' Exercises the editor on a composition holding Box at (200, 200) sized 100x50. The tests cover
''' undo change sets and monitors, storyboard undo, and mouse handling for notch resizing, layer
''' scaling, rotation and guide snapping. Edit selects an object and composes and renders the editor
''' item into a RecordingContext, whose filled rectangles reveal the guides. Drag presses, moves
''' without Shift and releases.
''' </summary>
Public Class EditorTests
    Private c As GraphicsComposition = NewComposition()
    Private box As New RectangleObject(c) With {.Name = "Box", .Location = New GraphicsVector(200, 200, 0), .Dimensions = New GraphicsVector(100, 50, 0)}
    Private editor As New GraphicsEditor(c, c.Device.GetUserInterface())
    Private undo As GraphicsEditorUndo = editor.Undo

    ''' <summary>
    ''' Records the rectangles composed, so the guides can be seen.
    ''' </summary>
    Private Class RecordingContext
        Inherits DummyContext
        Public Rectangles As New List(Of GraphicsRectangleF)
        Public Sub New(d As DummyDevice)
            MyBase.New(d)
        End Sub
        Public Overrides Sub FillRectangle(props As GraphicsRectangleProperties)
            Rectangles.Add(props.Rectangle)
        End Sub
    End Class

    Public Sub New()
        c.Add(box, True)
    End Sub

    ''' <summary>
    ''' Compose runs before Render on the same recording context, and the context is returned so a
    ''' test can inspect what was filled.
    ''' </summary>
    Private Function Edit(o As GraphicsObject) As RecordingContext
        Dim ctx As New RecordingContext(CType(c.Device, DummyDevice))
        editor.Item.EditingObject = o
        editor.Item.Compose(ctx)
        editor.Item.Render(ctx)
        Return ctx
    End Function

    Private Sub Drag(from As GraphicsVector2, ParamArray moves As GraphicsVector2())
        ' Asserts that MouseDown reports a hit before any move is made.
        Assert.True(editor.Item.MouseDown(from))
        For Each m As GraphicsVector2 In moves
            editor.Item.MouseMove(m, False)
        Next
        editor.Item.MouseUp()
    End Sub

    <Fact>
    Sub ChangeSetsUndoAndRedoInOrder()
        undo.Begin("Move")
        undo.Add(box, "Location")
        box.Location = New GraphicsVector(1, 1, 0)
        undo.Commit(False)
        undo.Begin("Colour")
        undo.Add(box, "Fill.Color")
        box.Fill.Color = ColorF.Green
        undo.Commit(False)
        ' Each Begin and Commit pair with a real change adds one checkpoint, and Undo takes them
        ' back newest first.
        Assert.Equal(2, undo.CheckpointCount)
        undo.Undo()
        Assert.Equal(ColorF.White, box.Fill.Color)
        Assert.Equal(New GraphicsVector(1, 1, 0), box.Location)
        undo.Undo()
        Assert.Equal(New GraphicsVector(200, 200, 0), box.Location)
        Assert.False(undo.CanUndo())
        undo.Redo()
        undo.Redo()
        Assert.Equal(New GraphicsVector(1, 1, 0), box.Location)
        Assert.Equal(ColorF.Green, box.Fill.Color)
        ' Undoing to the first item also undoes every later one, leaving both changes reverted and
        ' both redoable.
        undo.Undo(undo.GetItems()(0))
        Assert.Equal(ColorF.White, box.Fill.Color)
        Assert.Equal(New GraphicsVector(200, 200, 0), box.Location)
        Assert.True(undo.CanRedo())
        ' Begin drops the redo list. A set whose recorded Location never changed commits nothing,
        ' while Commit(True) records even an empty set.
        undo.Begin("Nothing")
        Assert.False(undo.CanRedo())
        undo.Add(box, "Location")
        undo.Commit(False)
        Assert.False(undo.CanUndo())
        undo.Checkpoint()
        undo.Begin("Forced")
        undo.Commit(True)
        Assert.Equal(1, undo.CheckpointCount)
    End Sub

    <Fact>
    Sub MonitorRecordsEachChangeOrTheWholeObject()
        ' Monitoring per change folds the two Location sets and the colour change into one step,
        ' whose Undo restores the first values.
        Using m As New GraphicsEditorUndoMonitor(undo, "Edit", box, False)
            box.Location = New GraphicsVector(5, 5, 0)
            box.Location = New GraphicsVector(9, 9, 0)
            box.Fill.Color = ColorF.DarkBlue
        End Using
        undo.Undo()
        Assert.Equal(New GraphicsVector(200, 200, 0), box.Location)
        Assert.Equal(ColorF.White, box.Fill.Color)

        ' Monitoring the whole object restores every property on Undo, including name and
        ' thickness, and Redo puts the new ones back.
        Using m As New GraphicsEditorUndoMonitor(undo, "Replace", box, True)
            box.Name = "Renamed"
            box.StrokeThickness = 4
            box.Fill.Color = ColorF.Black
        End Using
        undo.Undo()
        Assert.Equal("Box", box.Name)
        Assert.Equal(0.0F, box.StrokeThickness)
        Assert.Equal(ColorF.White, box.Fill.Color)
        undo.Redo()
        Assert.Equal("Renamed", box.Name)
    End Sub

    <Fact>
    Sub StoryboardChangeIsUndone()
        Dim item As New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FadeTransition(c))
        undo.Begin("Add transition")
        c.GetEvents("Box").Add(item)
        ' The storyboard change is recorded as an Add at index 0. Undo removes it, and Redo
        ' restores the same item instance.
        undo.Add(c, "Box", item, 0, GraphicsEditorChangeStoryboardType.Add)
        undo.Commit(False)
        undo.Undo()
        Assert.Empty(c.GetEvents("Box"))
        undo.Redo()
        Assert.Same(item, c.GetEvents("Box").Single())
    End Sub

    <Fact>
    Sub DraggingNotchesResizesAsTheCommentsSay()
        Edit(box)
        ' Not touching the composition's edge, so the notches sit outside the object.
        Assert.True(editor.Item.NotchHitTest(New GraphicsVector2(190, 190)))
        Assert.False(editor.Item.NotchHitTest(New GraphicsVector2(205, 205)))
        ' Dragging the notch by (+10, +5) moves the corner to (210, 205) and shrinks Box to 90x45,
        ' so the far corner stays at (300, 250).
        Drag(New GraphicsVector2(190, 190), New GraphicsVector2(200, 195))
        Assert.Equal(New GraphicsVector(210, 205, 0), box.Location)
        Assert.Equal(New GraphicsVector(90, 45, 0), box.Dimensions)
        undo.Undo()
        Assert.Equal(New GraphicsVector(100, 50, 0), box.Dimensions)

        Edit(box)
        Assert.True(editor.Item.MouseDown(New GraphicsVector2(305, 255)))
        ' With Shift, the bottom-right drag keeps the 2:1 shape: 10 more down gives height 60 and
        ' width 120.
        editor.Item.MouseMove(New GraphicsVector2(305, 265), True)
        editor.Item.MouseUp()
        Assert.Equal(New GraphicsVector(120, 60, 0), box.Dimensions)
        Edit(box)
        ' Dragging past the opposite corner to (0, 0) clamps the size at 1x1.
        Drag(New GraphicsVector2(305 + 20, 255 + 10), New GraphicsVector2(0, 0))
        Assert.Equal(New GraphicsVector(1, 1, 0), box.Dimensions)
        Assert.Equal(2, undo.GetItems().Length)

        ' A click without movement commits nothing.
        Edit(box)
        Drag(New GraphicsVector2(190, 190))
        Assert.Equal(2, undo.GetItems().Length)

        box.Location = GraphicsVector.Zero
        box.Dimensions = New GraphicsVector(100, 50, 0)
        Edit(box)
        ' With Box at the composition's corner, the notch is expected inside it, at (5, 5).
        Assert.True(editor.Item.NotchHitTest(New GraphicsVector2(5, 5)))
    End Sub

    <Fact>
    Sub LayerChildrenScaleWithTheLayerAndComeBackOnUndo()
        Dim l As New LayerObject(c) With {.Name = "Score", .Location = New GraphicsVector(400, 400, 0), .Dimensions = New GraphicsVector(200, 100, 0)}
        Dim child As New RectangleObject(l.Composition) With {.Location = New GraphicsVector(100, 50, 0), .Dimensions = New GraphicsVector(100, 50, 0)}
        l.Composition.Add(child, True)
        c.Add(l, True)
        Edit(l)
        Drag(New GraphicsVector2(605, 445), New GraphicsVector2(805, 445))
        Assert.Equal(400.0F, l.Width)
        Assert.Equal(New GraphicsVector(200, 50, 0), child.Location)
        Assert.Equal(New GraphicsVector(200, 50, 0), child.Dimensions)
        undo.Undo()
        Assert.Equal(200.0F, l.Width)
        Assert.Equal(New GraphicsVector(100, 50, 0), child.Location)
        Assert.Equal(New GraphicsVector(100, 50, 0), child.Dimensions)
    End Sub

    <Fact>
    Sub RotateHandleTurnsInWholeDegreesAndSnapsWithShift()
        Edit(box)
        Assert.True(editor.Item.MouseDown(New GraphicsVector2(450, 160)))
        editor.Item.MouseMove(New GraphicsVector2(453, 153), False)
        ' The first move is expected to give exactly 7 degrees and the Shift move −45, a snapped
        ' step. One Undo restores 0.
        Assert.Equal(7.0F, GraphicsHelper.RadiansToDegrees(box.Transform.Rotate.Z), 3)
        editor.Item.MouseMove(New GraphicsVector2(493.4F, 153), True)
        Assert.Equal(-45.0F, GraphicsHelper.RadiansToDegrees(box.Transform.Rotate.Z), 3)
        editor.Item.MouseUp()
        undo.Undo()
        Assert.Equal(0.0F, box.Transform.Rotate.Z)
    End Sub

    <Fact>
    Sub EdgesSnapToGuidesAndReleasePastFive()
        c.Add(New RectangleObject(c) With {.Location = New GraphicsVector(500, 200, 0), .Dimensions = New GraphicsVector(100, 50, 0)}, True)
        Edit(box)
        Assert.True(editor.Item.MouseDown(New GraphicsVector2(305, 225)))
        ' Box's right edge, dragged to x 502, snaps to the other rectangle's left edge at 500.
        ' This gives width 500 − 200 = 300 and draws a 2-wide guide at x 500.
        editor.Item.MouseMove(New GraphicsVector2(502, 225), False)
        Assert.Equal(300.0F, box.Width)
        Dim ctx As RecordingContext = Edit(box)
        Assert.Contains(New GraphicsRectangleF(500, 0, 2, 1080), ctx.Rectangles)
        ' Moving on to 515, 15 past the edge, releases the snap: the width exceeds 305 and no
        ' guide is drawn.
        For x As Integer = 503 To 515
            editor.Item.MouseMove(New GraphicsVector2(x, 225), False)
        Next
        Assert.True(box.Width > 305)
        Assert.DoesNotContain(Edit(box).Rectangles, Function(r) r.Width = 2)
        editor.Item.MouseUp()
        ' The whole drag, with all its moves, leaves a single undo item.
        Assert.Single(undo.GetItems())
    End Sub
End Class

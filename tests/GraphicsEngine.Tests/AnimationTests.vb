''' <summary>
''' Drives transitions on a one-object composition and checks animated values frame by frame. Each
''' test gets a fresh composition, a started clock and the Title text object at (100,300) sized
''' 200x90. Play attaches a builder to an event on a named object and begins the storyboard. Tick
''' advances the clock one frame per step, and the expected values fit transitions that finish after
''' 60 ticks. Folder and Logo give an image object a folder of numbered files for the image sequence
''' tests.
''' </summary>
Public Class AnimationTests
    Private c As GraphicsComposition = NewComposition()
    ''' <summary>
    ''' Title's location and size are the base that the fly, expand and bounce expectations are
    ''' computed from.
    ''' </summary>
    Private title As New TextObject(c) With {.Name = "Title", .Location = New GraphicsVector(100, 300, 0), .Dimensions = New GraphicsVector(200, 90, 0)}

    Public Sub New()
        c.Add(title, True)
        c.GetClock().Start()
    End Sub

    ''' <summary>
    ''' Registers the builder as an event item on the named object and asserts that the composition
    ''' reports an animation for that event before the storyboard is begun.
    ''' </summary>
    Private Function Play(b As GraphicsAnimationBuilder, Optional e As GraphicsEventType = GraphicsEventType.DataChangeIn, Optional name As String = "Title") As GraphicsTimeline
        c.GetEvents(name).Add(New GraphicsEventItem(e, b))
        Assert.True(c.HasAnimations(e, Nothing))
        Return c.BeginStoryboard(e, Nothing)
    End Function

    Private Sub Tick(n As Integer)
        For i As Integer = 1 To n
            c.GetClock().Tick()
        Next
    End Sub

    ''' <summary>
    ''' Makes a new directory under the temp path holding empty files 001.png, 002.png and so on;
    ''' the tests use it only for its number of frames.
    ''' </summary>
    Private Function Folder(frames As Integer) As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(d)
        For i As Integer = 1 To frames
            IO.File.WriteAllText(IO.Path.Combine(d, i.ToString("000") & ".png"), "")
        Next
        Return d
    End Function

    <Fact>
    Sub FadeShowsAnimatedValuesThenTheStaticValue()
        ' With the static Opacity at 0.6, halfway through the fade (30 of 60 ticks) gives 0.6 ×
        ' 0.5 = 0.3.
        title.Opacity = 0.6F
        Dim sources As New List(Of IChangeSource)
        ' The first recorded change source is expected to be the timeline, and the last one
        ' Nothing, once the static value shows again.
        AddHandler title.PropertyChanged, Sub(s, e) If e.Property.Name = "Opacity" Then sources.Add(e.Source)
        Dim t As GraphicsTimeline = Play(New FadeTransition(c))
        Assert.Equal(0.0F, title.Opacity)
        Assert.Equal(GraphicsTimelineState.Running, c.TimelineState)
        Assert.Equal(GraphicsEventType.DataChangeIn, c.TimelineType)
        Tick(30)
        ' The fade ends at the object's own Opacity.
        Assert.Equal(0.3F, title.Opacity, 4)
        Assert.False(t.StoppedOrHolding)
        ' A static change made during the animation shows only once it ends.
        title.Opacity = 0.8F
        Assert.Equal(0.3F, title.Opacity, 4)
        Tick(30)
        Assert.True(t.StoppedOrHolding)
        Assert.False(t.IsActive)
        Assert.Equal(0.8F, title.Opacity)
        Assert.Same(t, sources.First())
        Assert.Null(sources.Last())
        Assert.Equal(GraphicsTimelineState.Stopped, c.TimelineState)
    End Sub

    <Fact>
    Sub ReversedFadePlaysBackAndHoldsTheEnd()
        ' Played as DataChangeOut, the fade runs backwards from the default 1.0. One tick gives 1
        ' − 1/60 = 59/60, and after the end it holds at 0 while staying active, with the static
        ' value untouched.
        Dim t As GraphicsTimeline = Play(New FadeTransition(c), GraphicsEventType.DataChangeOut)
        Tick(1)
        Assert.Equal(59 / 60.0F, title.Opacity, 4)
        Tick(70)
        Assert.Equal(0.0F, title.Opacity)
        Assert.True(t.StoppedOrHolding)
        Assert.True(t.IsActive)
        Assert.Equal(GraphicsTimelineState.Stopped, c.TimelineState)
        Assert.Equal(GraphicsEventType.DataChangeOut, c.TimelineType)
        Assert.Equal(1.0F, title.GetProperty("Opacity").StaticValue)
    End Sub

    <Fact>
    Sub FlyStartsJustOutsideTheNamedEdge()
        ' Each row is a direction and the expected start X and Y: −200 is minus Title's width and
        ' −90 minus its height. After 30 ticks Title is midway; for example, Left gives ((−200 +
        ' 100) / 2, 300) = (−50, 300).
        For Each d As Object() In {New Object() {GraphicsDirection.Left, -200, 300}, New Object() {GraphicsDirection.Top, 100, -90}, New Object() {GraphicsDirection.BottomRight, 1920, 1080}}
            Dim t As GraphicsTimeline = Play(New FlyTransition(c) With {.Direction = d(0)})
            Assert.Equal(New GraphicsVector(d(1), d(2), 0), title.Location)
            Tick(30)
            Assert.Equal(New GraphicsVector((d(1) + 100) / 2, (d(2) + 300) / 2, 0), title.Location)
            Tick(30)
            Assert.False(t.IsActive)
            Assert.Equal(New GraphicsVector(100, 300, 0), title.Location)
            ' The events are cleared so each row's storyboard holds only its own item.
            c.GetEvents("Title").Clear()
        Next
    End Sub

    <Fact>
    Sub ExpandGrowsFromTheZeroedAxisAndShiftedLocation()
        ' Bottom zeroes the height and moves Y down by it, 300 + 90 = 390, so the bottom edge
        ' stays at 390. After 30 ticks, height 45 and Y 345 still sum to 390.
        Play(New ExpandTransition(c) With {.Direction = GraphicsDirection.Bottom})
        Assert.Equal(New GraphicsVector(200, 0, 0), title.Dimensions)
        Assert.Equal(New GraphicsVector(100, 390, 0), title.Location)
        Tick(30)
        Assert.Equal(New GraphicsVector(200, 45, 0), title.Dimensions)
        Assert.Equal(New GraphicsVector(100, 345, 0), title.Location)
        c.GetEvents("Title").Clear()
        Tick(30)
        ' Center zeroes both sizes at the centre, (100 + 200/2, 300 + 90/2) = (200, 345). Right is
        ' then begun without a tick and still expects X = 100 + 200 = 300, taken from the static
        ' size and not from Center's zeroed one.
        Play(New ExpandTransition(c) With {.Direction = GraphicsDirection.Center})
        Assert.Equal(GraphicsVector.Zero, title.Dimensions)
        Assert.Equal(New GraphicsVector(200, 345, 0), title.Location)
        c.GetEvents("Title").Clear()
        Play(New ExpandTransition(c) With {.Direction = GraphicsDirection.Right})
        Assert.Equal(New GraphicsVector(0, 90, 0), title.Dimensions)
        Assert.Equal(New GraphicsVector(300, 300, 0), title.Location)
    End Sub

    <Fact>
    Sub BounceMovesYFrom270To300()
        ' Bounce starts at X −200 and 30 pixels above the final Y. After 15 of 60 ticks, Y is 270
        ' + 30 × 0.4727 ≈ 284.18.
        Play(New BounceTransition(c))
        Assert.Equal(New GraphicsVector(-200, 270, 0), title.Location)
        Tick(15)
        ' BounceOut(0.25) is 0.4727, well off the straight line's 277.5.
        Assert.Equal(284.18F, title.Y, 2)
        Tick(45)
        Assert.Equal(New GraphicsVector(100, 300, 0), title.Location)
    End Sub

    <Fact>
    Sub FillOffsetScrollsTheFillContinuously()
        Dim r As New RectangleObject(c) With {.Name = "Box"}
        c.Add(r, True)
        Dim b As New FillOffsetTransition(c)
        ' Speed 3 moves the fill offset by 3 over 60 ticks, and the timeline keeps running rather
        ' than stopping or holding.
        b.GetProperty(GraphicsAnimationBuilder.SPEED_PROPERTY).Value = 3.0F
        Dim t As GraphicsTimeline = Play(b, name:="Box")
        Tick(60)
        Assert.Equal(3.0F, r.Fill.Offset.X, 3)
        Assert.False(t.StoppedOrHolding)
    End Sub

    <Fact>
    Sub BlinkTurnsVisibleOnAndOffOnceASecond()
        ' Title is visible at tick 10, hidden at 40 and visible at 70, which fits a toggle every
        ' 30 ticks.
        Play(New BlinkContinuousTransition(c))
        Tick(10)
        Assert.True(title.Visible)
        Tick(30)
        Assert.False(title.Visible)
        Tick(30)
        Assert.True(title.Visible)
    End Sub

    Private Function Logo(source As String) As ImageObject
        Dim img As New ImageObject(c) With {.Name = "Logo"}
        img.Bitmap.Source = source
        c.Add(img, True)
        Return img
    End Function

    <Fact>
    Sub ImageSequencePlaysPositionOnceAndHolds()
        ' With five frames, Position still runs from 0 to 1 over 60 ticks, reaching 0.5 at tick
        ' 30, then holds at 1 while the timeline stays active.
        Dim img As ImageObject = Logo(Folder(5))
        Dim t As GraphicsTimeline = Play(New ImageSequenceTransition(c), name:="Logo")
        Assert.Equal(0.0F, img.Bitmap.GetPropertySingle("Position"))
        Tick(30)
        Assert.Equal(0.5F, img.Bitmap.GetPropertySingle("Position"), 4)
        Tick(40)
        Assert.Equal(1.0F, img.Bitmap.GetPropertySingle("Position"))
        Assert.True(t.StoppedOrHolding)
        Assert.True(t.IsActive)
        c.GetEvents("Logo").Clear()
        ' Play with the default name targets Title, a text object, and the timeline it makes is
        ' expected to hold no animations.
        Assert.Empty(Play(New ImageSequenceTransition(c)).Animations)
    End Sub

    <Fact>
    Sub ImageSequenceLoopAdvancesBySpeedOverFrameCount()
        ' Speed 2 over 25 frames adds 2/25 = 0.08 per tick, so Position is 0.8 after 10 ticks.
        ' Switching to a 20-frame folder makes the next tick add 2/20 = 0.1, reaching 0.9.
        Dim img As ImageObject = Logo(Folder(25))
        Dim b As New ImageSequenceLoopTransition(c)
        b.GetProperty(GraphicsAnimationBuilder.SPEED_PROPERTY).Value = 2.0F
        Play(b, name:="Logo")
        Tick(10)
        Assert.Equal(0.8F, img.Bitmap.GetPropertySingle("Position"), 4)
        img.Bitmap.Source = Folder(20)
        Tick(1)
        Assert.Equal(0.9F, img.Bitmap.GetPropertySingle("Position"), 4)
        c.GetEvents("Logo").Clear()
        Assert.Empty(Play(New ImageSequenceLoopTransition(c)).Animations)
    End Sub
End Class

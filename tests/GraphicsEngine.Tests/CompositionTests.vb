''' <summary>
''' Checks a composition's save and load, references by name and property path, the background
''' renderer, frame tasks, invalidation and three destination types. Scene fills a composition with
''' a text, a rectangle, an image, a layer holding two children and a ticker, and returns the text
''' object. Most tests push frames by hand through a GraphicsInstance. The renderer test instead
''' lets GraphicsRenderer run frames on its own thread and counts them through CountingDestination.
''' </summary>
Public Class CompositionTests

    ''' <summary>
    ''' Counts rendered frames with Interlocked, since FrameRendered is called on the renderer's
    ''' thread while the test thread reads Frames.
    ''' </summary>
    Private Class CountingDestination
        Inherits GraphicsDestination
        Public Frames As Integer
        Public Sub New(d As GraphicsDevice)
            MyBase.New(d)
        End Sub
        Public Overrides Sub FrameRendered(rt As GraphicsRenderTarget)
            Threading.Interlocked.Increment(Frames)
        End Sub
    End Class

    ''' <summary>
    ''' Counts its runs and, when Next is set, queues Next on Composition from inside its own
    ''' Process, so the test can see when a task added mid-frame runs.
    ''' </summary>
    Private Class RecordingTask
        Implements IGraphicsTask
        Public Runs As Integer
        Public [Next] As IGraphicsTask
        Public Composition As GraphicsCompositionRenderBase
        Public Sub Process() Implements IGraphicsTask.Process
            Runs += 1
            If [Next] IsNot Nothing Then Composition.AddTask([Next])
        End Sub
    End Class

    Private Shared Function Scene(c As GraphicsComposition) As TextObject
        Dim t As New TextObject(c) With {.Name = "Title", .Text = "Hello", .FontSize = 30, .Location = New GraphicsVector(10, 20, 0)}
        c.Add(t, True)
        Dim r As New RectangleObject(c) With {.Name = "Box", .StrokeThickness = 2}
        r.Fill.Color = ColorF.Green
        c.Add(r, True)
        Dim img As New ImageObject(c) With {.Name = "Logo"}
        c.Add(img, True)
        ' The layer's Width of 400 is what the invalidation test later finds as the width of its
        ' surface.
        Dim l As New LayerObject(c) With {.Name = "Score", .Width = 400}
        l.Composition.Add(New TextObject(l.Composition) With {.Name = "Home", .Text = "3"}, True)
        l.Composition.Add(New RectangleObject(l.Composition) With {.Name = "Back", .X = 50}, True)
        c.Add(l, True)
        c.Add(New TickerObject(c) With {.Name = "Crawl", .Text = "News", .Speed = 5, .Direction = GraphicsTickerDirection.Top}, True)
        Return t
    End Function

    <Fact>
    Sub CompositionSavesAndLoadsItsObjectsWithTheirChildren()
        Dim c As GraphicsComposition = NewComposition()
        Scene(c)
        Dim n As Xml.XmlNode = ToXml(c)
        Dim c2 As GraphicsComposition = NewComposition()
        ' Loading takes FromXML for the composition and ImportObjects for its objects, both from
        ' the same node.
        c2.FromXML(n)
        c2.ImportObjects(n)
        Assert.Equal(5, c2.Count)
        For i As Integer = 0 To 4
            ' Each loaded object is compared with the original at the same index, so the object
            ' order must survive the round trip.
            Assert.True(CType(c(i), GraphicsProperties) = c2(i))
        Next
        Assert.Equal("Hello", CType(c2.FindObject("Title"), TextObject).Text)
        Assert.Equal(30.0F, CType(c2.FindObject("Title"), TextObject).FontSize)
        Assert.Equal(ColorF.Green, CType(c2.FindObject("Box"), RectangleObject).Fill.Color)
        Dim layer As GraphicsCompositionLayer = CType(c2.FindObject("Score"), LayerObject).Composition
        Assert.Equal({"Home", "Back"}, layer.Objects().Select(Function(o) o.Name))
        Assert.Equal("3", CType(layer(0), TextObject).Text)
        Assert.Equal(50.0F, layer(1).X)
        Dim crawl As TickerObject = c2.FindObject("Crawl")
        Assert.Equal("News", crawl.Text)
        Assert.Equal(GraphicsTickerDirection.Top, crawl.Direction)
        ' Loaded children belong to the layer's own composition, whose root is the loaded
        ' composition.
        Assert.Same(layer, layer(0).OwnerComposition)
        Assert.Same(c2, layer.GetRootComposition())
    End Sub

    <Fact>
    Sub ReferencesFindObjectsAndPropertiesByNameAndPath()
        Dim c As GraphicsComposition = NewComposition()
        Dim title As TextObject = Scene(c)
        Dim o As New GraphicsObjectReferenceImpl(c) With {.Object = "Title"}
        Assert.Same(title, o.CurrentObject)
        o.Object = "Nope"
        Assert.Null(o.CurrentObject)

        ' A dotted path such as Location.Y resolves to the Y sub-property of Location.
        Dim p As New GraphicsPropertyReferenceImpl(c) With {.Object = "Title", .Property = "Location.Y"}
        Assert.Equal("Y", p.CurrentProperty.Name)
        p.CurrentProperty.SetValue(55.0F, New GraphicsTimeline(c))
        Assert.Equal(New GraphicsVector(10, 55, 0), title.Location)
        ' The static value stays; only the animated value changed.
        Assert.Equal(New GraphicsVector(10, 20, 0), title.GetProperty("Location").StaticValue)

        Assert.Equal("X", New GraphicsPropertyReferenceImpl(c) With {.Object = "Box", .Property = "Fill.Offset.X"}.CurrentProperty.Name)
        Assert.Equal("Position", New GraphicsPropertyReferenceImpl(c) With {.Object = "Logo", .Property = "Bitmap.Position"}.CurrentProperty.Name)
        ' An empty path, a trailing dot, an unknown name and a path into Text's Length all give
        ' Nothing, as does an unknown object.
        For Each path As String In {"", "Location.", "Nothing.Here", "Text.Length"}
            Assert.Null(New GraphicsPropertyReferenceImpl(c) With {.Object = "Title", .Property = path}.CurrentProperty)
        Next
        Assert.Null(New GraphicsPropertyReferenceImpl(c) With {.Object = "Missing", .Property = "Location"}.CurrentProperty)

        title.Name = "Headline"
        ' RefreshObjectName updates the stored Object string to the renamed object's name.
        p.RefreshObjectName()
        Assert.Equal("Headline", p.Object)
        Assert.Same(title, p.CurrentObject)
        ' A new Object keeps the path and resolves it on the new object.
        p.Object = "Box"
        p.CurrentProperty.SetValue(66.0F, New GraphicsTimeline(c))
        Assert.Equal(66.0F, c.FindObject("Box").Y)
        p.Object = "Nope"
        Assert.Null(p.CurrentProperty)
    End Sub

    <Fact>
    Sub RendererPlaysAndPresentsInstancesOnItsThreadUntilDisposed()
        Dim d As GraphicsDevice = NewDevice()
        Dim c As New GraphicsComposition(d)
        Dim title As New TextObject(c) With {.Name = "Title"}
        c.Add(title, True)
        c.GetEvents("Title").Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FadeTransition(c)))
        Dim tickThread As Integer
        ' Records the thread of the last frame tick. It must end up non-zero and differ from the
        ' test thread, showing that the clock ticks on the renderer's thread.
        AddHandler c.GetClock().FrameTick, Sub() tickThread = Environment.CurrentManagedThreadId
        c.GetClock().Start()
        Dim t As GraphicsTimeline = c.BeginStoryboard(GraphicsEventType.DataChangeIn, Nothing)
        Dim dest As New CountingDestination(d)
        Dim i1 As New GraphicsInstance(d, c)
        Dim i2 As New GraphicsInstance(d, NewComposition())
        i1.AddDestination(dest)
        Dim r As New GraphicsRenderer(d)
        r.AddInstance(i1)
        r.AddInstance(i2)
        ' After half a second the renderer should report 10 to 40 frames, the fade should be
        ' partway through, and the destination should have seen at least that many frames.
        Threading.Thread.Sleep(500)
        Dim fps As Integer = r.FPS
        Assert.InRange(fps, 10, 40)
        Assert.InRange(title.Opacity, 0.1F, 0.9F)
        Assert.True(dest.Frames >= fps)
        ' A second read of FPS right after the first is expected to be much lower, 0 to 5.
        Assert.InRange(r.FPS, 0, 5)
        ' Waits up to 5 seconds for the fade to end, after which Opacity is back at its static
        ' 1.0.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not t.IsActive, 5000))
        Assert.Equal(1.0F, title.Opacity)
        Assert.NotEqual(0, tickThread)
        Assert.NotEqual(Environment.CurrentManagedThreadId, tickThread)
        ' After Dispose the frame count must not move over 100 ms, so no more frames are rendered.
        r.Dispose()
        Dim frames As Integer = dest.Frames
        Threading.Thread.Sleep(100)
        Assert.Equal(frames, dest.Frames)
    End Sub

    <Fact>
    Sub TaskAddedDuringAFrameRunsOnTheNext()
        Dim c As GraphicsComposition = NewComposition()
        Dim i As New GraphicsInstance(c.Device, c)
        Dim second As New RecordingTask
        Dim first As New RecordingTask With {.Next = second, .Composition = c}
        ' First runs on frame one and queues second then. Second runs only on frame two, and first
        ' does not run again.
        c.AddTask(first)
        Frames(i, 1)
        Assert.Equal(1, first.Runs)
        Assert.Equal(0, second.Runs)
        Frames(i, 1)
        Assert.Equal(1, second.Runs)
        Assert.Equal(1, first.Runs)
    End Sub

    <Fact>
    Sub ObjectsRenderWhenInvalidatedAndComposeEveryFrame()
        Dim c As GraphicsComposition = NewComposition()
        Dim t As TextObject = Scene(c)
        Dim i As New GraphicsInstance(c.Device, c)
        ' New objects start invalidated for render. One frame clears this, and setting X marks the
        ' object again.
        Assert.Equal(InvalidatedType.Render, t.Invalidated)
        Frames(i, 1)
        Assert.Equal(InvalidatedType.None, t.Invalidated)
        t.X = 30
        Assert.Equal(InvalidatedType.Render, t.Invalidated)
        Dim layer As LayerObject = c.FindObject("Score")
        Frames(i, 1)
        Assert.Equal(InvalidatedType.None, layer.Invalidated)
        ' Changing a child inside the layer marks the layer itself for render.
        layer.Composition(0).Y = 3
        Assert.Equal(InvalidatedType.Render, layer.Invalidated)
        Frames(i, 1)
        Assert.Equal(New GraphicsSize(400, 100), layer.Composition.RenderTarget.Surface.Size)
        ' After X = 30, Title starts at (30, 20), so that point hits while a point 100 further
        ' right misses.
        Assert.True(t.HitTest(New GraphicsVector2(30, 20)))
        Assert.False(t.HitTest(New GraphicsVector2(130, 20)))
        c.Remove(t, False, True)
        Assert.Null(c.FindObject("Title"))
    End Sub

    <Fact>
    Sub MemoryDestinationHandsOutFramesFromAPoolOfFive()
        Dim c As GraphicsComposition = NewComposition()
        ' At 320x180, each frame row is 320 × 4 = 1280 bytes.
        c.Resize(New GraphicsSize(320, 180))
        Dim i As New GraphicsInstance(c.Device, c)
        Dim m As New GraphicsMemoryDestination(c.Device)
        i.AddDestination(m)
        Frames(i, 1)
        Dim f As GraphicsData = m.Lock()
        Assert.Equal(New GraphicsSize(320, 180), f.Size)
        Assert.Equal(1280, f.Stride)
        Assert.NotEqual(IntPtr.Zero, f.Data)
        ' A second Lock before Unlock throws.
        Assert.Throws(Of GraphicsException)(Function() m.Lock())
        m.Unlock()
        ' Seven more frames leave only five ready, the pool's limit. One Lock and Unlock takes one
        ' away, leaving four.
        Frames(i, 7)
        Assert.Equal(5, m.ReadyCount)
        m.Lock()
        m.Unlock()
        Assert.Equal(4, m.ReadyCount)
    End Sub

    <Fact>
    Sub ScaledDestinationReturnsTheLatestFrameBytes()
        Dim c As GraphicsComposition = NewComposition()
        Dim i As New GraphicsInstance(c.Device, c)
        Dim s As New GraphicsScaledDestination(c.Device, New GraphicsSize(32, 18))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' With no destination attached yet, GetData waits at least 1.9 seconds and then returns
        ' Nothing.
        Assert.Null(s.GetData())
        Assert.True(sw.ElapsedMilliseconds >= 1900)
        i.AddDestination(s)
        Frames(i, 1)
        ' One frame gives 32 × 18 × 4 = 2304 bytes.
        Assert.Equal(32 * 18 * 4, s.GetData().Length)
    End Sub

    <Fact>
    Sub SwapChainDestinationPresentsEachFrameLetterboxedToSixteenByNine()
        Dim d As New StandInSwapChainDevice(New GraphicsRational(60, 1))
        Dim i As New GraphicsInstance(d, New GraphicsComposition(d))
        Dim s As New GraphicsSwapChainDestination(d, New GraphicsWindow(New GraphicsSize(1920, 1200)))
        i.AddDestination(s)
        Frames(i, 3)
        Assert.Equal(3, d.SwapChain.Presented)
        Assert.Equal(ColorF.DarkerGray, d.SwapChain.GetRenderTarget().BackgroundColor)
        Dim rt As New GraphicsSize(1280, 800)
        ' The zoom ratio is the smaller of the width and height ratios. For 1920x1200, 1920/1280 =
        ' 1.5 and 1200/800 = 1.5 give 1.5. After the resize to 2560x1080, 2560/1280 = 2.0 and
        ' 1080/800 = 1.35 give 1.35.
        Assert.Equal(1.5F, s.GetZoomRatio(rt))
        Dim resized As Integer
        AddHandler s.SizeChanged, Sub() resized += 1
        d.SwapChain.Resize(New GraphicsSize(2560, 1080))
        Assert.Equal(1, resized)
        Assert.Equal(1.35F, s.GetZoomRatio(rt))
        Frames(i, 1)
        Assert.Equal(4, d.SwapChain.Presented)
        Assert.Equal(New GraphicsSize(2560, 1080), d.SwapChain.GetRenderTarget().Surface.Size)
    End Sub
End Class

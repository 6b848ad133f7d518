''' <summary>
''' Checks the base pieces of the graphics library against its headless device: device services,
''' property change notices and defaults, XML round trips, drag stepping, helper math, on-demand
''' vertex buffers and fonts. Most tests build their device or composition through the TestHelper
''' module, so each test starts from fresh objects. Only the geometry test swaps in BufferDevice,
''' which records every vertex buffer it makes so that creation, reuse and disposal can be counted.
''' </summary>
Public Class FoundationTests

    ''' <summary>
    ''' Counts the vertex buffers a device makes, so the on-demand resource can be watched.
    ''' </summary>
    Private Class BufferDevice
        Inherits DummyDevice
        ''' <summary>
        ''' Holds every buffer in creation order; CreateVertexBuffer returns the entry it just
        ''' added, so the test can compare instances and read their Disposed flags.
        ''' </summary>
        Public Made As New List(Of Buffer)
        Public Sub New()
            MyBase.New(New GraphicsRational(25, 1))
        End Sub
        Public Overrides Function CreateVertexBuffer(v As GraphicsVertexDescription) As GraphicsVertexBufferResource
            Made.Add(New Buffer With {.Description = v})
            Return Made.Last()
        End Function
    End Class

    ''' <summary>
    ''' Keeps the description it was made from and sets Disposed when the base class runs
    ''' DisposeInternal, before passing the call on.
    ''' </summary>
    Private Class Buffer
        Inherits GraphicsVertexBufferResource
        Public Description As GraphicsVertexDescription
        Public Disposed As Boolean
        Protected Overrides Sub DisposeInternal()
            Disposed = True
            MyBase.DisposeInternal()
        End Sub
    End Class

    <Fact>
    Sub HeadlessDeviceMakesSurfacesBitmapsAndSharedParts()
        Dim d As GraphicsDevice = NewDevice()
        ' The headless device from NewDevice reports this fixed interval, unlike BufferDevice,
        ' which is built with 25/1.
        Assert.Equal(166666, d.FrameRate.ToInterval)
        Dim s As GraphicsSurface = d.CreateSurface(New GraphicsSurfaceProperties With {.Size = New GraphicsSize(64, 32)})
        Assert.Equal(New GraphicsSize(64, 32), s.Size)
        ' The stride is 64 pixels times 4 bytes, and the stream length below shows that ToStream
        ' writes exactly one 4-byte pixel per position (8192 bytes) with no header.
        Assert.Equal(256, s.Stride)
        Using m As New IO.MemoryStream
            s.ToStream(m)
            Assert.Equal(64 * 32 * 4, m.Length)
        End Using
        ' The path is never read, and the headless device reports a 100 by 100 bitmap for any
        ' source.
        Assert.Equal(New GraphicsSize(100, 100), d.CreateBitmap("any.png").Size)
        Assert.Equal(New GraphicsSize(7, 9), d.CreateBitmap(New GraphicsBitmapGeneratorProperties With {.Size = New GraphicsSize(7, 9)}).Size)
        ' GetContext and GetUserInterface hand back one shared instance per device, not a new one
        ' per call.
        Assert.Same(d.GetContext(), d.GetContext())
        Assert.Same(d.GetUserInterface(), d.GetUserInterface())
        d.GetUserInterface().SetClipboard("copied")
        ' The headless interface does not keep what is set, so reading the clipboard back gives an
        ' empty string.
        Assert.Equal("", d.GetUserInterface().GetClipboard())
    End Sub

    <Fact>
    Sub PropertyNoticesCarryPathPreviousValueAndDefaults()
        Dim c As GraphicsComposition = NewComposition()
        Dim r As New RectangleObject(c)
        Dim paths As New List(Of String)
        ' With Nothing as the argument, GetSourceName gives the dotted path from the rectangle
        ' down to the changed property, here "Fill.Color".
        AddHandler r.PropertyChanged, Sub(sender, e) paths.Add(e.GetSourceName(Nothing))
        r.Fill.Color = ColorF.Green
        Assert.Equal({"Fill.Color"}, paths)
        Dim p As GraphicsProperty = r.Fill.GetProperty(GraphicsBrush.COLOR_PROPERTY)
        ' PreviousValue holds the brush colour from before the change, which was white.
        Assert.Equal(ColorF.White, p.PreviousValue)
        Assert.False(p.IsDefault())
        ' SetAsDefault takes the current green as the new default, so IsDefault flips to True
        ' without the value changing.
        p.SetAsDefault()
        Assert.True(p.IsDefault())
        ' A value equal to the current one changes nothing and sends no notice.
        r.Fill.Color = ColorF.Green
        Assert.Single(paths)
        ' Two later changes do not dispose the instance held as the default.
        Dim fill As GraphicsProperty = r.GetProperty(RectangleObject.FILL_PROPERTY)
        fill.SetAsDefault()
        fill.Value = New GraphicsBrush(c) With {.Color = ColorF.Black}
        fill.Value = New GraphicsBrush(c)
        Assert.NotEqual(0, CType(fill.DefaultValue, GraphicsProperties).PropertyCount)

        Dim a As New GraphicsGradientStop, b As New GraphicsGradientStop
        ' Gradient stops compare by value, so two fresh stops are equal, and a clone equals its
        ' source.
        Assert.True(a = b)
        b.Color = ColorF.Black
        Assert.True(a <> b)
        Assert.True(b = CType(b.Clone(), GraphicsGradientStop))
    End Sub

    <Fact>
    Sub ResourcesRoundTripThroughXmlLeavingDefaultsOut()
        Dim c As GraphicsComposition = NewComposition()
        Dim e As New GraphicsEffect(c) With {.Type = GraphicsEffectType.Shadow, .BlurAmount = 2.5F, .Color = ColorF.DarkBlue, .Angle = New GraphicsVector2(45, 0)}
        Dim n As Xml.XmlNode = ToXml(e)
        Assert.Equal("Effect", n.Name)
        ' Only the four values set away from their defaults become attributes; IncludeDefault
        ' writes all eight, even for a fresh effect.
        Assert.Equal(4, n.Attributes.Count)
        Assert.Equal(8, ToXml(New GraphicsEffect(c), GraphicsXMLFlags.IncludeDefault).Attributes.Count)
        Dim e2 As GraphicsEffect = RoundTrip(e, c)
        Assert.True(e = e2)
        Assert.Equal(ColorF.DarkBlue, e2.Color)

        Dim g As GraphicsGeometry = RoundTrip(New GraphicsGeometry(c) With {.Type = GraphicsGeometryType.Cube}, c)
        Assert.Equal(GraphicsGeometryType.Cube, g.Type)

        Dim l As New GraphicsPropertiesList
        l.Add(GraphicsGradientStop.Create(0, ColorF.Black))
        l.Add(GraphicsGradientStop.Create(0.75F, ColorF.White))
        Dim ln As Xml.XmlNode = l.ToXML(New Xml.XmlDocument(), "Stops")
        ' An element with an unknown name is added to check that FromXML skips it: the list still
        ' reads back only its two stops, and CreateByName returns Nothing for that name.
        ln.AppendChild(ln.OwnerDocument.CreateElement("Unknown"))
        Dim l2 As New GraphicsPropertiesList
        l2.FromXML(ln, c)
        Assert.Equal(2, l2.Count)
        Assert.True(l = l2)
        Assert.Equal(0.75F, CType(l2(1), GraphicsGradientStop).Position)
        Assert.Null(GraphicsXML.CreateByName("Unknown", c))
    End Sub

    <Fact>
    Sub XmlValueConversionsRoundTrip()
        For Each v As Object In {True, New GraphicsSize(1280, 720)}
            ' Each value is written with ObjectToString and read back by its type, covering a
            ' Boolean and a size structure.
            Assert.Equal(v, GraphicsXML.CreateFromString(v.GetType(), GraphicsXML.ObjectToString(v)))
        Next
    End Sub

    <Fact>
    Sub DragStepsAreWholePixelsFromTheLastAppliedPosition()
        Dim d As New GraphicsDrag
        d.Begin(New GraphicsVector2(0, 0), False)
        ' Steps are rounded to whole pixels, so 0.3 gives no step and 0.6 rounds to a step of 1.
        Assert.Equal(GraphicsVector2.Zero, d.Move(New GraphicsVector2(0.3F, 0)))
        Assert.Equal(New GraphicsVector2(1, 0), d.Move(New GraphicsVector2(0.6F, 0)))
        ' 0.5 from the last applied position (1, not 0.6) rounds to even, so nothing moves.
        Assert.Equal(GraphicsVector2.Zero, d.Move(New GraphicsVector2(1.5F, 0)))
        ' From the last applied x of 1, 3.6 is 2.6 further and rounds to 3, while y moves a whole
        ' -2.
        Assert.Equal(New GraphicsVector2(3, -2), d.Move(New GraphicsVector2(3.6F, -2)))
        ' End returns True after a drag that applied movement and clears Dragging.
        Assert.True(d.End())
        Assert.False(d.Dragging)

        ' With True passed to Begin, a move straight away gives no step and End returns False.
        ' After a 150 ms wait, the same kind of move applies the full 45 in x, with no change in
        ' y.
        d.Begin(New GraphicsVector2(5, 5), True)
        Assert.Equal(GraphicsVector2.Zero, d.Move(New GraphicsVector2(50, 50)))
        Assert.False(d.End())
        d.Begin(New GraphicsVector2(5, 5), True)
        Threading.Thread.Sleep(150)
        Assert.Equal(New GraphicsVector2(45, 0), d.Move(New GraphicsVector2(50, 5)))
    End Sub

    <Fact>
    Sub HelperMathMatchesItsComments()
        Assert.Equal(180.0F, GraphicsHelper.RadiansToDegrees(CSng(Math.PI)), 3)
        Assert.Equal(CSng(Math.PI / 2), GraphicsHelper.DegreesToRadians(90), 5)
        Assert.Equal(New GraphicsSize(1920, 1080), GraphicsHelper.GetSizeFromFormat(GraphicsFormat.HD1080))
        Assert.Equal(New GraphicsSize(3840, 2160), GraphicsHelper.GetSizeFromFormat(GraphicsFormat.UHD2160))
        Assert.Equal(New GraphicsSize(1280, 720), GraphicsHelper.GetSizeFromFormat(GraphicsFormat.HD720))
        ' A height of 720 is enough to pick HD720 even with a width of 1, while 640 by 480, which
        ' matches no format, gives HD1080.
        Assert.Equal(GraphicsFormat.HD720, GraphicsHelper.GetFormatFromSize(New GraphicsSize(1, 720)))
        Assert.Equal(GraphicsFormat.HD1080, GraphicsHelper.GetFormatFromSize(New GraphicsSize(640, 480)))
        ' MinSingle returns the other argument when one of them is NaN.
        Assert.Equal(1.0F, GraphicsHelper.MinSingle(Single.NaN, 1))
        Assert.Equal({0.0F, 0.0F, 1.0F, 0.0F}, GraphicsHelper.AngleToPoints(0))
        ' At 60 degrees the ends are moved along the line onto the top and bottom edges.
        Dim g() As Single = GraphicsHelper.AngleToPoints(60)
        Assert.Equal(60.0F, GraphicsHelper.PointsToAngle(g(0), g(1), g(2), g(3)), 3)
        Assert.Equal({0.0F, 1.0F}, {g(1), g(3)})
        ' With a width of 4 and a height of 3, the horizontal line at 0 degrees runs from -0.5 to
        ' 4.5 in x.
        Assert.Equal({-0.5F, 0.0F, 4.5F, 0.0F}, GraphicsHelper.AngleToPoints(0, 4, 3))
        ' A line pointing down in y gives 270, and two equal points give 0 rather than an error.
        Assert.Equal(270.0F, GraphicsHelper.PointsToAngle(0, 0, 0, -1))
        Assert.Equal(0.0F, GraphicsHelper.PointsToAngle(2, 2, 2, 2))
        Dim v As New GraphicsVector(0.5F, 3, 0)
        v.Min(GraphicsVector.One2D)
        Assert.Equal(New GraphicsVector(1, 3, 0), v)
    End Sub

    <Fact>
    Sub EffectAndGeometrySettingsCopyAndMakeTheirResourceOnDemand()
        Dim c As GraphicsComposition = NewComposition()
        Dim e As New GraphicsEffect(c)
        Dim p As GraphicsEffectProperties = e.ToProperties()
        ' A new effect starts with an angle of (30, 0) and a depth of 0.5, which ToProperties
        ' copies out.
        Assert.Equal(New GraphicsVector2(30, 0), p.Angle)
        Assert.Equal(0.5F, p.Depth)
        p.Type = GraphicsEffectType.Blur
        p.Depth = 2
        p.Color = ColorF.DarkBlue
        e.FromProperties(p)
        Dim e2 As GraphicsEffect = e.Clone()
        Assert.Equal(GraphicsEffectType.Blur, e2.Type)
        Assert.Equal(2.0F, e2.Depth)
        Assert.Equal(ColorF.DarkBlue, e2.Color)
        ' On the headless device, neither an effect nor a geometry gets a resource.
        Assert.Null(e.Resource)
        Assert.Null(New GraphicsGeometry(c).Resource)

        Dim d As New BufferDevice
        Dim g As New GraphicsGeometry(New GraphicsComposition(d))
        ' The first read creates the buffer and later reads return the same one; the default type
        ' has 6 vertices.
        Dim first As Buffer = g.Resource
        Assert.Same(first, g.Resource)
        Assert.Equal(6, first.Description.Vertices.Length)
        ' Changing Type disposes the current buffer, and the next read builds a new one, 36
        ' vertices for a cube and 3 for a triangle.
        g.Type = GraphicsGeometryType.Cube
        Assert.True(first.Disposed)
        Assert.Equal(36, CType(g.Resource, Buffer).Description.Vertices.Length)
        Assert.Equal(GraphicsGeometryType.Cube, CType(g.Clone(), GraphicsGeometry).Type)
        g.Type = GraphicsGeometryType.Triangle
        Assert.Equal(3, CType(g.Resource, Buffer).Description.Vertices.Length)
        ' A custom description comes before Type.
        g.CustomVertexDescription = GraphicsVertexBufferResource.CreatePlane()
        Assert.Equal(6, CType(g.Resource, Buffer).Description.Vertices.Length)
        ' Four buffers were made: the default, the cube, the triangle and the custom plane;
        ' neither repeated reads nor the clone made any more.
        Assert.Equal(4, d.Made.Count)
    End Sub

    <Fact>
    Sub FontKeepsItsValuesAndTheHeadlessDeviceListsNone()
        Dim f As New GraphicsFont("Sans", "Sans Bold", GraphicsFontWeight.Bold, GraphicsFontStyle.Italic)
        Assert.Equal("Sans", f.FamilyName)
        Assert.Equal("Sans Bold", f.Name)
        ' The Bold weight maps to the number 700.
        Assert.Equal(700, f.Weight)
        Assert.Equal(GraphicsFontStyle.Italic, f.Style)
        ' Each NewDevice call makes its own headless device, and none of them lists any fonts or
        ' font families.
        Assert.Empty(NewDevice().GetFonts())
        Assert.Empty(NewDevice().GetFontFamilyNames())
    End Sub
End Class

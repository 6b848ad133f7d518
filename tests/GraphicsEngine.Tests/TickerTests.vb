''' <summary>
''' Drives a ticker through whole frames and checks where its pieces enter, move, leave and loop,
''' for each direction and in both replace and add modes. Each test gets a fresh composition,
''' instance and 800 by 200 ticker moving 10 per frame, with a 300 by 100 text template, because
''' xUnit builds a new class instance per test. The pieces on screen live in the ticker's own inner
''' composition, which Items reads. Starting the clock and running frames through Frames is what
''' creates and moves pieces, and data updates reach the ticker through BeginUpdate and EndUpdate
''' batches.
''' </summary>
Public Class TickerTests
    Private c As GraphicsComposition = NewComposition()
    Private i As New GraphicsInstance(c.Device, c)
    Private ticker As New TickerObject(c) With {.Name = "Ticker", .Width = 800, .Height = 200, .Speed = 10}

    Public Sub New()
        Dim t As TextObject = ticker.Template
        t.Width = 300
        t.Height = 100
        ticker.Text = "Breaking"
        c.Add(ticker, True)
    End Sub

    ''' <summary>
    ''' The pieces currently shown by the ticker, read from its inner composition rather than from
    ''' c.
    ''' </summary>
    Private ReadOnly Property Items As GraphicsObject()
        Get
            Return ticker.Composition.Objects()
        End Get
    End Property

    <Fact>
    Sub ReplaceModeEntersAtTheRightMovesSpeedAFrameAndLoops()
        ticker.Text = String.Join(" ", Enumerable.Repeat("word", 30))
        c.GetClock().Start()
        Frames(i, 2)
        Dim first As TextObject = Items.Single()
        ' After two frames the first piece sits at 790: it enters at the right edge of 800 and has
        ' moved one step of 10. Its height follows the ticker's 200, not the template's 100.
        Assert.Equal(790.0F, first.X)
        Assert.Equal(200.0F, first.Height)
        Frames(i, 1)
        ' The second piece is placed against the first one's tail, outside the entry edge.
        Assert.Equal({780.0F, 1080.0F}, Items.Select(Function(o) o.X))
        Assert.StartsWith(" word", CType(Items(1), TextObject).Text)
        Frames(i, 108)
        ' After 108 more frames the piece is at 780 - 1080 = -300, just off the left edge but
        ' still shown; one frame later it is removed.
        Assert.Equal(-300.0F, first.X)
        Assert.Contains(first, Items)
        Frames(i, 1)
        Assert.DoesNotContain(first, Items)
        Dim n As Integer = 0
        ' In replace mode the text loops, so the first piece comes back, and the cap of 200 frames
        ' stops the loop if it never does.
        Do Until Items.Contains(first) OrElse n > 200
            Frames(i, 1)
            n += 1
        Loop
        Assert.InRange(first.X, 490.0F, 800.0F)
    End Sub

    <Fact>
    Sub EachDirectionEntersAtItsEdgeAndLeavesAtTheOpposite()
        ' Each entry holds a direction, the position after two frames (one step in from the entry
        ' edge, taking the 300 by 100 template size into account) and the farthest position seen
        ' toward the exit edge.
        For Each d As Object() In {New Object() {GraphicsTickerDirection.Right, -290, 800}, New Object() {GraphicsTickerDirection.Top, 190, -100},
                                  New Object() {GraphicsTickerDirection.Bottom, -90, 200}}
            ticker.Direction = d(0)
            Dim vertical As Boolean = d(0) = GraphicsTickerDirection.Top OrElse d(0) = GraphicsTickerDirection.Bottom
            ' Vertical tickers split the text by lines and use fewer words, since a piece is 100
            ' high against the ticker's 200.
            ticker.Text = String.Join(If(vertical, vbLf, " "), Enumerable.Repeat("word", If(vertical, 5, 100)))
            Dim pos As Func(Of GraphicsObject, Single) = Function(o) If(vertical, o.Y, o.X)
            c.GetClock().Start()
            Frames(i, 2)
            Assert.Equal(CSng(d(1)), pos(Items.Single()))
            Dim seen As New List(Of Single)
            For k As Integer = 1 To 150
                Frames(i, 1)
                seen.AddRange(Items.Select(pos))
                ' Each item follows the one before it with no gap.
                Dim os As GraphicsObject() = Items.OrderBy(pos).ToArray()
                For n As Integer = 1 To os.Length - 1
                    Assert.Equal(pos(os(n - 1)) + If(vertical, os(n - 1).Height, os(n - 1).Width), pos(os(n)))
                Next
            Next
            ' A negative expected end is checked against the lowest position seen, and any other
            ' against the highest.
            Assert.Equal(CSng(d(2)), If(d(2) < 0, seen.Min(), seen.Max()))
        Next
    End Sub

    <Fact>
    Sub AddModePassesEachItemOnceAndKeepsAtMostFifty()
        ticker.Type = GraphicsTickerType.Add
        c.GetClock().Start()
        Frames(i, 5)
        ' In add mode nothing shows until data arrives, even while frames run.
        Assert.Empty(Items)
        Dim d As IGraphicsData = ticker.GetData()
        Update(d, "Ticker.Text", "Goal")
        Frames(i, 3)
        Dim item As TextObject = Items.Single()
        ' The text shown for an added item ends with a space.
        Assert.Equal("Goal ", item.Text)
        Frames(i, 115)
        Assert.Empty(Items)
        ' After passing, the item is gone from the ticker and has no properties left.
        Assert.Equal(0, item.PropertyCount)

        For k As Integer = 1 To 55
            Update(d, "Ticker.Text", "News " & k)
        Next
        Dim seen As New HashSet(Of GraphicsObject)
        For k As Integer = 1 To 2000
            Frames(i, 1)
            seen.UnionWith(Items)
        Next
        ' Of the 55 queued items, only 50 ever appear, and each appears once, with nothing left
        ' after 2000 frames.
        Assert.Equal(50, seen.Count)
        Assert.Empty(Items)

        Update(d, "Ticker.Text", "Late")
        Frames(i, 3)
        Assert.Single(Items)
        ' Restarting the clock clears an item that is already on screen.
        c.GetClock().Start()
        Frames(i, 3)
        Assert.Empty(Items)
    End Sub

    <Fact>
    Sub LayerTemplateItemsAreFilledFromData()
        Dim l As New LayerObject(ticker.Composition) With {.Name = "Item", .Width = 300}
        l.Composition.Add(New TextObject(l.Composition) With {.Name = "Headline", .Text = "x"}, True)
        Dim img As New ImageObject(l.Composition) With {.Name = "Logo"}
        img.Bitmap.Source = "a.png"
        l.Composition.Add(img, True)
        ticker.Template = l
        Dim d As IGraphicsData = ticker.GetData()
        ' The data names come from the template's child names under the ticker's name, one per
        ' filled value.
        Assert.Equal({"Ticker.Headline.Text", "Ticker.Logo.Source"}, d.GetNames())
        c.GetClock().Start()
        d.BeginUpdate()
        d.GetItem("Ticker.Headline.Text").Value = "Goal"
        d.GetItem("Ticker.Logo.Source").Value = "b.png"
        d.EndUpdate()
        Frames(i, 3)
        Dim shown As LayerObject = Items.Single()
        ' The piece shown is a separate object from the template, yet the template's own text is
        ' updated as well.
        Assert.NotSame(l, shown)
        Assert.Equal("Goal", CType(shown.Composition.FindObject("Headline"), TextObject).Text)
        Assert.Equal("b.png", CType(shown.Composition.FindObject("Logo"), ImageObject).Bitmap.Source)
        Assert.Equal("Goal", CType(l.Composition.FindObject("Headline"), TextObject).Text)
        ' A batch with no text item, still pending when the template becomes text, shows its text.
        Update(d, "Ticker.Headline.Text", "Late")
        ticker.Template = New TextObject(ticker.Composition) With {.Text = "Plain"}
        Frames(i, 3)
        Assert.Equal("Plain", CType(Items.Single(), TextObject).Text)
    End Sub

    <Fact>
    Sub TextDirectionRestartAndDisposeResetTheContent()
        c.GetClock().Start()
        Frames(i, 10)
        ticker.Text = "Second"
        ' Setting Text clears the shown pieces at once, and the new text enters again at 790.
        Assert.Empty(Items)
        Frames(i, 2)
        Assert.Equal("Second", CType(Items.Single(), TextObject).Text)
        Assert.Equal(790.0F, Items.Single().X)

        Update(ticker.GetData(), "Ticker.Text", "Third")
        Frames(i, 3)
        Assert.Equal("Third ", CType(Items.Single(), TextObject).Text)
        ' An update through data also writes the ticker's Text, trailing space included.
        Assert.Equal("Third ", ticker.Text)

        ticker.Direction = GraphicsTickerDirection.Right
        Frames(i, 2)
        ' Switching to Right makes pieces enter from the left, at -290 after two frames, and a
        ' clock restart clears them before they enter again.
        Assert.Equal(-290.0F, Items.Single().X)
        Frames(i, 10)
        c.GetClock().Start()
        Assert.Empty(Items)
        Frames(i, 2)
        Assert.Equal(-290.0F, Items.Single().X)

        c.Remove(ticker, False, True)
        ' Removing the ticker with these arguments leaves its Composition as Nothing, and the
        ' frames that follow are expected to run without an exception.
        Assert.Null(ticker.Composition)
        Frames(i, 5)
    End Sub
End Class

''' <summary>
''' Checks how data item values reach objects: values are set between BeginUpdate and EndUpdate,
''' then applied on a later frame. When the clock runs, a change can first play a DataChangeOut
''' storyboard. Board builds a named layer of text objects whose text is the layer name joined to
''' the child name; for example, Board("Lower", "Home") holds Home with text "LowerHome".
''' </summary>
Public Class DataTests
    Private c As GraphicsComposition = NewComposition()
    Private i As New GraphicsInstance(c.Device, c)

    Private Function Board(name As String, ParamArray children As String()) As LayerObject
        Dim l As New LayerObject(c) With {.Name = name}
        For Each n As String In children
            l.Composition.Add(New TextObject(l.Composition) With {.Name = n, .Text = name & n}, True)
        Next
        c.Add(l, True)
        Return l
    End Function

    <Fact>
    Sub ChangedItemReachesItsObjectOnALaterFrame()
        Dim t As New TextObject(c) With {.Name = "Title"}
        c.Add(t, True)
        Dim texts As New List(Of String)
        ' Collects each Text value the object is set to, so that merged updates can be seen.
        AddHandler t.PropertyChanged, Sub(s, e) If e.Property.Name = TextObjectBase.TEXT_PROPERTY Then texts.Add(t.Text)
        Dim d As IGraphicsData = t.GetData()
        d.BeginUpdate()
        d.GetItem("Title.Text").Value = "One"
        d.GetItem("Title.Text").Value = "Two"
        Assert.True(d.HasChanges)
        ' Two sets in one update reach the object as a single change carrying the last value, and
        ' only on the next frame.
        d.EndUpdate()
        Assert.Equal("", t.Text)
        Frames(i, 1)
        Assert.Equal({"Two"}, texts)

        Dim impl As GraphicsDataImpl = CType(d, GraphicsDataImpl)
        ' Writing the value the item already holds leaves nothing pending.
        Update(d, "Title.Text", "Two")
        Assert.False(impl.IsPending())

        d.BeginUpdate()
        d.BeginUpdate()
        d.GetItem("Title.Text").Value = "Three"
        ' Updates nest, so only the outermost EndUpdate makes the change pending.
        d.EndUpdate()
        Assert.False(impl.IsPending())
        d.EndUpdate()
        Assert.True(impl.IsPending())
        Frames(i, 1)
        Assert.Equal("Three", t.Text)

        ' Marking ItemChanged as handled keeps "Four" from reaching the object.
        AddHandler impl.ItemChanged, Sub(s, e) e.Handled = True
        Update(d, "Title.Text", "Four")
        Frames(i, 1)
        Assert.Equal("Three", t.Text)
    End Sub

    <Fact>
    Sub LayerDataIsGatheredWithTheTopLayerWinning()
        Board("Lower", "Home", "Clock")
        Board("Upper", "Home")
        Dim dc As New GraphicsDataComposition(c)
        ' Names come from each layer's children in the order they were added, with duplicates
        ' kept. GetItem on a shared name returns the value from the layer added last.
        Assert.Equal({"Home.Text", "Clock.Text", "Home.Text"}, dc.GetNames())
        Assert.Equal("UpperHome", dc.GetItem("Home.Text").Value)
        Assert.Null(dc.GetItem("Away.Text"))
    End Sub

    <Fact>
    Sub DataChangePlaysInThenCommitsAndWaitsForOut()
        Dim b As LayerObject = Board("Board", "Away")
        Board("Other", "Clock")
        c.GetEvents("Board").Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FadeTransition(c)))
        c.GetEvents("Board").Add(New GraphicsEventItem(GraphicsEventType.DataChangeOut, New FlyTransition(c)))
        c.GetEvents("Other").Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FlyTransition(c)))
        Dim away As TextObject = b.Composition(0)
        c.GetClock().Start()
        Dim dc As New GraphicsDataComposition(c)
        ' With the clock running, the first frame starts Board's DataChangeOut fly, which reaches
        ' X −50 after 31 frames and −100 at the end. The new value is still absent after 60 frames
        ' and present after 62.
        Update(dc, "Away.Text", "5")
        Frames(i, 1)
        Assert.Equal(GraphicsEventType.DataChangeOut, c.TimelineType)
        Assert.Equal(0.0F, b.Opacity)
        Frames(i, 30)
        Assert.Equal(-50.0F, b.X)
        ' "Other" holds no changed field, so it does not move.
        Assert.Equal(0.0F, c.FindObject("Other").X)
        Frames(i, 29)
        Assert.Equal("BoardAway", away.Text)
        Frames(i, 2)
        Assert.Equal("5", away.Text)
        Assert.Equal(-100.0F, b.X)
        Assert.Equal(GraphicsTimelineState.Stopped, c.TimelineState)
        ' A second update plays both storyboards again; the held Out timeline stops.
        Dim held As GraphicsTimeline = c.Timeline
        ' A second update stops the held Out timeline and plays the fly again over the same frame
        ' counts.
        Update(dc, "Away.Text", "6")
        Frames(i, 31)
        Assert.False(held.IsActive)
        Assert.Equal(-50.0F, b.X)
        Frames(i, 29)
        Assert.Equal("5", away.Text)
        Frames(i, 2)
        Assert.Equal("6", away.Text)
    End Sub

    <Fact>
    Sub WithoutChangesOrWithTheClockStoppedValuesCommitAtOnce()
        Dim b As LayerObject = Board("Board", "Away")
        c.GetEvents("Board").Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FadeTransition(c)))
        Dim dc As New GraphicsDataComposition(c)
        ' With the clock never started, the value commits within two frames and no storyboard
        ' runs.
        Update(dc, "Away.Text", "7")
        Frames(i, 2)
        Assert.Equal("7", CType(b.Composition(0), TextObject).Text)
        Assert.Equal(GraphicsTimelineState.Stopped, c.TimelineState)

        c.GetClock().Start()
        ' An update with no changes starts no timeline, even with the clock running.
        dc.BeginUpdate()
        dc.EndUpdate()
        Frames(i, 2)
        Assert.Null(c.Timeline)
    End Sub

    <Fact>
    Sub UpdateDuringARunningDataChangeInWaitsForIt()
        Dim b As LayerObject = Board("Board", "Away")
        c.GetEvents("Board").Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FadeTransition(c)))
        c.GetClock().Start()
        ' An In storyboard begun by hand is running when the update arrives after 10 frames. The
        ' value is still unchanged 40 frames later and applied 12 frames after that.
        c.BeginStoryboard(GraphicsEventType.DataChangeIn, Nothing)
        Frames(i, 10)
        Update(New GraphicsDataComposition(c), "Away.Text", "9")
        Frames(i, 40)
        Assert.Equal("BoardAway", CType(b.Composition(0), TextObject).Text)
        Frames(i, 12)
        Assert.Equal("9", CType(b.Composition(0), TextObject).Text)
    End Sub
End Class

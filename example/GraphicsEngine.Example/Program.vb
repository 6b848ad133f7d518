''' <summary>
''' What a caller does: a device, a composition with a fading title and a ticker, an instance with a
''' memory destination, a renderer and the clock; then a data update to the ticker. It prints the
''' library's own state for about two seconds and the composition as XML.
''' </summary>
Module Program
    Sub Main()
        Dim device As GraphicsDevice = New DummyFactory().CreateDevice()
        Dim c As New GraphicsComposition(device)
        Dim title As New TextObject(c) With {.Name = "Title", .Text = "Evening News", .Location = New GraphicsVector(100, 100, 0), .Dimensions = New GraphicsVector(800, 80, 0)}
        c.Add(title, True)
        c.GetEvents("Title").Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, New FadeTransition(c)))
        Dim ticker As New TickerObject(c) With {.Name = "Ticker", .Location = New GraphicsVector(0, 1000, 0), .Width = 1920, .Height = 60, .Speed = 8}
        CType(ticker.Template, TextObject).Width = 600
        ticker.Text = "Markets open higher"
        c.Add(ticker, True)

        Dim instance As New GraphicsInstance(device, c)
        Dim memory As New GraphicsMemoryDestination(device)
        instance.AddDestination(memory)
        c.GetClock().Start()
        c.BeginStoryboard(GraphicsEventType.DataChangeIn, Nothing)

        Dim frames As Integer = 0
        Using renderer As New GraphicsRenderer(device)
            renderer.AddInstance(instance)
            For k As Integer = 1 To 8
                Threading.Thread.Sleep(250)
                frames += renderer.FPS
                If k = 4 Then
                    Dim d As IGraphicsData = ticker.GetData()
                    d.BeginUpdate()
                    d.GetItem("Ticker.Text").Value = "Storm warning for the coast"
                    d.EndUpdate()
                    Console.WriteLine("data update: Ticker.Text = Storm warning for the coast")
                End If
                Dim f As GraphicsData = memory.Lock()
                memory.Unlock()
                Dim items As String = String.Join(", ", ticker.Composition.Objects().Select(Function(o) $"'{CType(o, TextObject).Text}' at X {o.X}"))
                Console.WriteLine($"{k * 250,5} ms  frames {frames,4}  frame {f.Size.Width}x{f.Size.Height}  Title.Opacity {title.Opacity:0.00}  ticker: {items}")
            Next
        End Using
        Console.WriteLine("frames presented: " & frames)
        Dim x As New Xml.XmlDocument()
        x.AppendChild(c.ToXML(x))
        Dim w As New IO.StringWriter()
        x.Save(w)
        Console.WriteLine(w.ToString())
    End Sub
End Module

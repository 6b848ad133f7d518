''' <summary>
''' What every test starts from: the library's headless device and a composition on it.
''' </summary>
Module TestHelper
    Function NewDevice() As GraphicsDevice
        Return New DummyFactory().CreateDevice()
    End Function

    Function NewComposition() As GraphicsComposition
        Return New GraphicsComposition(NewDevice())
    End Function

    ''' <summary>
    ''' Runs n frames of an instance as GraphicsRenderer does.
    ''' </summary>
    Sub Frames(i As GraphicsInstance, n As Integer)
        For k As Integer = 1 To n
            i.Render()
            i.Compose()
            i.Present()
        Next
    End Sub

    ''' <summary>
    ''' One update of one data item, as a data source's caller makes it.
    ''' </summary>
    Sub Update(d As IGraphicsData, name As String, value As String)
        d.BeginUpdate()
        d.GetItem(name).Value = value
        d.EndUpdate()
    End Sub

    Function ToXml(p As GraphicsProperties, Optional flags As GraphicsXMLFlags = GraphicsXMLFlags.None) As Xml.XmlNode
        Return p.ToXML(New Xml.XmlDocument(), flags)
    End Function

    ''' <summary>
    ''' Writes p to XML and reads it into a fresh object made by name, as a loader does.
    ''' </summary>
    Function RoundTrip(p As GraphicsProperties, c As GraphicsCompositionBase) As GraphicsProperties
        Dim n As Xml.XmlNode = ToXml(p)
        Dim r As GraphicsProperties = GraphicsXML.CreateByName(n.Name, c)
        r.FromXML(n)
        Return r
    End Function
End Module

' Scrolls a stream of graphics objects across the ticker's area in one of four directions.
' Incoming data goes through UpdateData, where CreateTemplate turns it into objects: text pieces
' split from a text template, or a clone of a layer template with the data applied. These objects
' wait in m_Queue. On each clock FrameTick, Tick moves queued objects into the private layer
' m_CompositionRender until the visible content covers the screen length. It then shifts every
' active object by Speed and takes off the ones that have left the screen. In Replace mode those
' finished objects go back to the queue, so the content loops; in Add mode they are dropped. Queue
' access is serialized on m_Queue itself, while the clock handlers and disposal share m_Lock.
Imports System.Xml, System.xml.serialization
Imports System.Linq

<GraphicsEngine.GraphicsXMLAttribute("Ticker", True)> Public Class TickerObject
    Inherits GraphicsEngine.TextObjectBase
    Implements GraphicsEngine.IGraphicsTicker


    ''' <summary>
    ''' Property keys used with AddProperty/GetProperty, and matched against property names in
    ''' OnPropertyChanged.
    ''' </summary>
    Public Const SPEED_PROPERTY As String = "Speed"
    Public Const DIRECTION_PROPERTY As String = "Direction"
    Public Const TYPE_PROPERTY As String = "Type"
    Public Const TEMPLATE_PROPERTY As String = "Template"

    ''' <summary>
    ''' Objects waiting to scroll in, in entry order; also the lock object for every read or write
    ''' of the queue, including the hand-off to the layer in Tick and ResetTicker.
    ''' </summary>
    Private m_Queue As New Queue(Of GraphicsObject)
    Private m_CurrentPosition As Single = 0

    ''' <summary>
    ''' Declared WithEvents so FrameTick drives Tick and ClockRestart resets the ticker;
    ''' DisposeInternal sets it to Nothing, which the handlers check before acting.
    ''' </summary>
    Private WithEvents m_Clock As GraphicsClock
    ''' <summary>
    ''' Makes the first visible Tick run ResetTicker(False) once, so objects are formatted with the
    ''' ticker's current properties before any movement.
    ''' </summary>
    Private m_FirstTick As Boolean = True
    ''' <summary>
    ''' Holds the objects currently scrolling, in the order they entered; GetLastPosition relies on
    ''' the last entry being the newest, and its render target backs the ticker's surface.
    ''' </summary>
    Private m_CompositionRender As GraphicsCompositionLayer
    ''' <summary>
    ''' Cached copy of the Template property value; OnPropertyChanged refreshes it only when a
    ''' different instance is assigned.
    ''' </summary>
    Private m_Template As GraphicsObject = Nothing

    Public ReadOnly Property Composition() As GraphicsCompositionLayer
        Get
            Return m_CompositionRender
        End Get
    End Property

    Protected Overrides Function GetDefaultLockedValue() As Boolean
        Return False
    End Function

    Public Property Template As GraphicsObject
        Get
            Return GetProperty(TEMPLATE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsObject)
            GetProperty(TEMPLATE_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the objects for one data update. For a text template, the text comes from the item
    ''' named "&lt;Name&gt;.&lt;TEXT_PROPERTY&gt;" (plus a direction separator) and is split into
    ''' pieces. For any other template, one clone is returned, with stored data applied first and
    ''' incoming data second so that incoming items override matching names.
    ''' </summary>
    Private Function CreateTemplate(ByVal data() As GraphicsEngine.IGraphicsDataItem) As GraphicsEngine.GraphicsObject()

        If (TypeOf m_Template Is GraphicsEngine.TextObject) Then

            Dim szText As String = CType(m_Template, GraphicsEngine.TextObject).Text
            ' With no incoming data, or none for the ticker text, the template's own text is used.
            If (Not data Is Nothing) Then
                ' GetTextData returns Nothing when no item matches, so If falls back to the
                ' template's own text.
                szText = If(GetTextData(data), szText)
            End If

            Return CreateObjectsFromText(szText)
        Else
            Dim newObject As GraphicsEngine.GraphicsObject = CType(m_Template.Clone(), GraphicsEngine.GraphicsObject)

            ' m_Data may carry the values exposed by UpdateDataItems; applying them before the
            ' incoming data lets a partial update keep the other children's current values.
            ApplyDataToLayer(newObject, m_Data.GetItems)
            ApplyDataToLayer(newObject, data)

            Return New GraphicsEngine.GraphicsObject() {newObject}
        End If

    End Function

    ''' <summary>
    ''' In Add mode UpdateData ignores new data once on-screen plus queued objects reach this count;
    ''' the check happens before creation, so one update can push past it (48 objects plus a 5-piece
    ''' update gives 53).
    ''' </summary>
    Public Const MAXIMUM_QUEUED As Integer = 50


    ''' <summary>
    ''' Upper bound on characters per piece when text is split for horizontal scrolling.
    ''' </summary>
    Public Const MAX_TEXT_PER_OBJECT_X As Integer = 100
    Public Const MAX_TEXT_PER_OBJECT_Y As Integer = 500

    ''' <summary>
    ''' Produces one TextObject per piece; only called when m_Template is a TextObject, because each
    ''' piece is a clone of it.
    ''' </summary>
    Private Function CreateObjectsFromText(ByVal szData As String) As GraphicsEngine.GraphicsObject()
        Dim newObjects As New List(Of GraphicsEngine.GraphicsObject)

        Dim szData_Split As String() = Nothing
        Select Case Direction
            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top

                szData_Split = SplitTextVertical(szData)
            Case Else

                szData_Split = SplitTextHorizontal(szData, MAX_TEXT_PER_OBJECT_X)

        End Select

        For Each sz As String In szData_Split

            Dim t As GraphicsEngine.TextObject = CType(m_Template.Clone(), GraphicsEngine.TextObject)
            ' FormatTextObject copies the ticker's own properties onto the clone, so the piece
            ' text is assigned afterwards so that it is the value that remains.
            FormatTextObject(t)

            t.Text = sz

            newObjects.Add(t)
        Next sz


        Return newObjects.ToArray

    End Function

    ''' <summary>
    ''' One piece per line; StringReader.ReadLine splits on CR, LF or CRLF, and a trailing newline
    ''' yields no extra line, so "A\r\n\r\nB\r\n" gives {"A", " ", "B"}. Empty input yields no
    ''' pieces.
    ''' </summary>
    Private Function SplitTextVertical(ByVal s As String) As String()
        Dim a As New List(Of String)

        Using sr As New IO.StringReader(s)
            Do
                Dim line As String = sr.ReadLine

                If (line Is Nothing) Then
                    Exit Do
                ElseIf line = "" Then
                    ' An empty line becomes a single space so it still produces an object and
                    ' keeps its slot in the vertical flow.
                    a.Add(" ")
                Else
                    a.Add(line)
                End If
            Loop

        End Using

        Return a.ToArray
    End Function


    ''' <summary>
    ''' Cuts text into pieces of at most maxLength characters, breaking at the last space inside the
    ''' window. When includeSpace is True the break space starts the next piece. With maxLength 10,
    ''' "hello world again" gives {"hello", " world", " again"}.
    ''' </summary>
    Private Function SplitTextHorizontal(ByVal s As String, ByVal maxLength As Integer, Optional ByVal includeSpace As Boolean = True) As String()
        Dim a As New List(Of String)

        Do

            If s.Length <= maxLength Then
                a.Add(s)
                Exit Do
            End If

            Dim sPart As String = s.Substring(0, maxLength)
            Dim lastSpace As Integer = sPart.LastIndexOf(" ")

            ' A space at index 0 is not a usable break, which stops the leading space left by the
            ' previous cut from producing an empty piece; with no usable space the text is cut
            ' hard at maxLength.
            If lastSpace > 0 Then
                sPart = s.Substring(0, lastSpace)
                If Not includeSpace Then
                    s = s.Substring(lastSpace + 1)
                Else
                    s = s.Substring(lastSpace)
                End If
            Else
                s = s.Substring(maxLength)
            End If
            a.Add(sPart)

        Loop

        Return a.ToArray
    End Function

    Private Function GetTextData(ByVal data() As IGraphicsDataItem) As String
        Return GetTextData(Name & "." & TextObjectBase.TEXT_PROPERTY, data, True)
    End Function

    ''' <summary>
    ''' Returns the first item whose name matches exactly, or Nothing when data is Nothing or
    ''' nothing matches; callers treat Nothing as "no value".
    ''' </summary>
    Private Function GetTextData(ByVal szName As String, ByVal data() As IGraphicsDataItem, ByVal directionFormat As Boolean) As String

        If Not data Is Nothing Then
            For Each itm As GraphicsEngine.IGraphicsDataItem In data
                If itm.Name = szName Then
                    ' For ticker text a separator is appended: CRLF for vertical directions, so
                    ' the value ends on its own line, and a space for horizontal ones, so
                    ' consecutive updates do not run together.
                    If directionFormat Then
                        Select Case Direction
                            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top

                                Return itm.Value & vbCrLf

                            Case Else
                                Return itm.Value & " "
                        End Select
                    Else
                        Return itm.Value
                    End If
                End If
            Next itm
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Only acts on a LayerObject with non-Nothing data. Each child TextObject takes its text from
    ''' "&lt;Name&gt;.&lt;child&gt;.&lt;TEXT_PROPERTY&gt;". Each child ImageObject with a bitmap
    ''' takes its Source from "&lt;Name&gt;.&lt;child&gt;.&lt;SOURCE_PROPERTY&gt;". Children with no
    ''' matching item keep their current values.
    ''' </summary>
    Private Sub ApplyDataToLayer(ByVal o As GraphicsEngine.GraphicsObject, ByVal data() As IGraphicsDataItem)
        If Not data Is Nothing AndAlso TypeOf (o) Is LayerObject Then

            For Each obj As GraphicsObject In (CType(o, LayerObject)).Composition.Objects
                If TypeOf (obj) Is TextObject Then
                    Dim t As TextObject = CType(obj, TextObject)

                    Dim newText As String = GetTextData(Name & "." & t.Name & "." & TextObjectBase.TEXT_PROPERTY, data, False)

                    If Not newText Is Nothing Then
                        t.Text = newText
                    End If

                ElseIf TypeOf (obj) Is ImageObject Then
                    Dim i As ImageObject = CType(obj, ImageObject)
                    Dim b As GraphicsBitmapSource = i.Bitmap

                    If Not b Is Nothing Then

                        For Each d As IGraphicsDataItem In data
                            If (d.Name = Name & "." & i.Name & "." & GraphicsBitmapSource.SOURCE_PROPERTY) Then
                                b.Source = d.Value
                                Exit For
                            End If
                        Next d
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Copies every ticker property onto the text object, then fixes the size across the scroll
    ''' axis and lets the object grow along it. That extent along the axis is what GetObjectLength
    ''' later measures.
    ''' </summary>
    Private Sub FormatTextObject(ByVal t As GraphicsEngine.TextObject)

        Select Case Direction
            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top

                t.FromProperties(Me.ToProperties)

                t.AutoSize = GraphicsAutoSize.Height
                t.WordWrapping = GraphicsWordWrapping.Wrap
                ' And Not clears only the SingleLine bit, leaving any other effect flags set.
                t.TextEffect = t.TextEffect And Not GraphicsTextEffect.SingleLine

                ' Vertical pieces wrap inside the ticker's width and auto-size their height;
                ' horizontal pieces stay on one line at the ticker's height and auto-size their
                ' width.
                t.Width = Width


            Case Else

                t.FromProperties(Me.ToProperties)

                t.AutoSize = GraphicsAutoSize.Width
                t.WordWrapping = GraphicsWordWrapping.NoWrap
                t.TextEffect = t.TextEffect Or GraphicsTextEffect.SingleLine

                t.Height = Height

        End Select

    End Sub

    ''' <summary>
    ''' The surface is the private layer's render target; it is handed to UpdateRenderTarget only
    ''' when missing or when its size differs from the layer, which happens after a Dimensions
    ''' change resizes the layer.
    ''' </summary>
    Protected Overrides Sub CreateSurface()
        If m_Surface Is Nothing OrElse m_Surface.Size <> m_CompositionRender.Size Then
            m_CompositionRender.UpdateRenderTarget(m_Surface)
        End If
    End Sub

    Public Sub New(ByVal c As GraphicsEngine.GraphicsCompositionBase)
        MyBase.New(c)


        ' Defaults are a speed of 1 per tick, leftward movement and Replace mode.
        AddProperty(SPEED_PROPERTY, 1.0F)
        AddProperty(DIRECTION_PROPERTY, GraphicsEngine.GraphicsTickerDirection.Left)
        AddProperty(TYPE_PROPERTY, GraphicsEngine.GraphicsTickerType.Replace)


        ' The clock is shared from the owning composition; assigning the WithEvents field hooks
        ' its FrameTick and ClockRestart events.
        m_Clock = m_Composition.GetClock()
        m_CompositionRender = New GraphicsEngine.GraphicsCompositionLayer(c)
        m_CompositionRender.AlwaysCreateRenderTarget = True

        m_CompositionRender.SetOwner(Me)
        m_CompositionRender.Resize(New GraphicsEngine.GraphicsSize(CInt(Width), CInt(Height)))

        ' The default template is a TextObject created on the private layer; UpdateDataItems and
        ' UpdateTextPropertyFromTemplate both read m_Template, so it must be set before they run.
        m_Template = New GraphicsEngine.TextObject(m_CompositionRender)
        AddProperty(TEMPLATE_PROPERTY, m_Template)
        UpdateDataItems()
        UpdateTextPropertyFromTemplate()

    End Sub

    ''' <summary>
    ''' Rebuilds the data items this ticker exposes from the current template, registering each
    ''' against the ticker's IGraphicsTicker interface. A text template yields one text item. A
    ''' layer template yields one item per text child and one per image child that has a bitmap. Any
    ''' other template leaves the list empty.
    ''' </summary>
    Private Sub UpdateDataItems()
        Dim sender As IGraphicsTicker = Me

        m_Data.Clear()

        Select Case True
            Case TypeOf (m_Template) Is TextObject

                Dim t As TextObject = CType(m_Template, TextObject)

                CType(m_Data.Add(TextObjectBase.TEXT_PROPERTY, GraphicsDataType.Text, Me, Nothing, t.Text), GraphicsDataItemImpl).AddInterface(sender)

            Case TypeOf (m_Template) Is LayerObject

                For Each obj As GraphicsObject In (CType(m_Template, LayerObject)).Composition.Objects
                    If TypeOf (obj) Is TextObject Then
                        Dim t As TextObject = CType(obj, TextObject)
                        CType(m_Data.Add(t.Name & "." & TextObjectBase.TEXT_PROPERTY, GraphicsDataType.Text, t, Nothing, t.Text), GraphicsDataItemImpl).AddInterface(sender)

                    ElseIf TypeOf (obj) Is ImageObject Then
                        Dim i As ImageObject = CType(obj, ImageObject)

                        Dim b As GraphicsBitmapSource = i.Bitmap
                        If Not b Is Nothing Then
                            CType(m_Data.Add(i.Name & "." & GraphicsBitmapSource.SOURCE_PROPERTY, GraphicsDataType.Image, Nothing, Nothing, b.Source), GraphicsDataItemImpl).AddInterface(sender)
                        End If
                    End If
                Next

        End Select

    End Sub

    ''' <summary>
    ''' Mirrors the text template's text into the ticker's Text property and marks that value as the
    ''' default; layer templates leave Text untouched.
    ''' </summary>
    Private Sub UpdateTextPropertyFromTemplate()
        If Not m_Template Is Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                Dim t As TextObject = CType(m_Template, TextObject)
                Dim p As GraphicsProperty = Me.GetProperty(TextObjectBase.TEXT_PROPERTY)
                p.SetValue(t.Text, Nothing, True)
                p.SetAsDefault()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverse of UpdateTextPropertyFromTemplate, used when text arrives through SetTextData.
    ''' </summary>
    Private Sub UpdateTemplateFromTextProperty()
        If Not m_Template Is Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                Dim t As TextObject = CType(m_Template, TextObject)
                Dim p As GraphicsProperty = Me.GetProperty(TextObjectBase.TEXT_PROPERTY)
                t.Text = CStr(p.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the stored data back into the template so objects built later start from the latest
    ''' values.
    ''' </summary>
    Private Sub UpdateTemplateFromCurrentData()
        If Not m_Template Is Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                CType(m_Template, TextObject).Text = GetTextData(m_Data.GetItems)
            Else
                ApplyDataToLayer(m_Template, m_Data.GetItems)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Template objects live on the private layer, so property handling for Template resolves
    ''' against that composition rather than the ticker's parent.
    ''' </summary>
    Protected Overrides Function GetCompositionForProperty(ByVal p As GraphicsEngine.GraphicsProperty) As GraphicsEngine.GraphicsCompositionBase
        Select Case p.Name
            Case TEMPLATE_PROPERTY
                Return m_CompositionRender
            Case Else
                Return MyBase.GetCompositionForProperty(p)
        End Select
    End Function

    Protected Overrides Sub OnProcessTextData(ByVal i() As IGraphicsDataItem)
        UpdateData(i)
    End Sub

    ''' <summary>
    ''' In Add mode new objects are only appended while the clock runs and the count is under
    ''' MAXIMUM_QUEUED; otherwise the update is ignored for display. In Replace mode everything is
    ''' rebuilt from the data. Either way the template and Text property are refreshed afterwards.
    ''' </summary>
    Protected Sub UpdateData(ByVal itm() As GraphicsEngine.IGraphicsDataItem)

        If Type = GraphicsEngine.GraphicsTickerType.Add Then
            Dim currentCount As Integer = GetActiveAndQueuedCount()
            If m_Clock.Running And currentCount < MAXIMUM_QUEUED Then
                QueueObjects(CreateTemplate(itm))
            End If
        Else
            UpdateDataReplace(itm)
        End If

        'update our current text
        UpdateTemplateFromCurrentData()

        'update our text property
        UpdateTextPropertyFromTemplate()
   
    End Sub

    ''' <summary>
    ''' Both counts return 0 once disposal has cleared their backing objects.
    ''' </summary>
    Private Function GetActiveAndQueuedCount() As Integer
        Return GetActiveCount() + GetQueuedCount()
    End Function

    Private Function GetQueuedCount() As Integer
        If Not m_Queue Is Nothing Then
            Return m_Queue.Count
        Else
            Return 0
        End If
    End Function

    Private Function GetActiveCount() As Integer
        If Not m_CompositionRender Is Nothing Then
            Return m_CompositionRender.Count
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Prefers the first on-screen object and falls back to the head of the queue; Nothing when
    ''' both are empty.
    ''' </summary>
    Private Function GetFirstObject() As GraphicsObject
        SyncLock m_Queue
            If Not m_CompositionRender Is Nothing AndAlso m_CompositionRender.Count > 0 Then
                Return m_CompositionRender.Objects()(0)
            ElseIf m_Queue.Count > 0 Then
                Return m_Queue.ToArray()(0)
            End If
        End SyncLock

        Return Nothing
    End Function

    ''' <summary>
    ''' A Replace update discards current objects and queues fresh ones built from itm.
    ''' </summary>
    Private Sub UpdateDataReplace(ByVal itm() As GraphicsEngine.IGraphicsDataItem)
        ResetTicker(True, itm)
    End Sub

    ''' <summary>
    ''' The queue head is rendered here when flagged for rendering, because Tick will not move a
    ''' flagged object onto the layer; Tick requests this render and retries on a later frame.
    ''' </summary>
    Protected Overrides Sub OnRender(ByVal ctx As GraphicsEngine.GraphicsContext)

        SyncLock m_Queue
            If (m_Queue.Count > 0) Then
                Dim item As GraphicsEngine.GraphicsObject = m_Queue.Peek

                If (item.Invalidated = InvalidatedType.Render) Then
                    item.Render(ctx)
                End If
            End If
        End SyncLock

        If Not m_CompositionRender Is Nothing Then
            m_CompositionRender.Render()
        End If

    End Sub

    ''' <summary>
    ''' Distance every active object moves per frame tick along Direction.
    ''' </summary>
    Public Property Speed() As Single Implements IGraphicsTicker.Speed
        Get
            Return GetPropertySingle(SPEED_PROPERTY)

        End Get
        Set(ByVal Value As Single)
            SetPropertySingle(SPEED_PROPERTY, Value)

        End Set
    End Property

    Public Property Direction() As GraphicsEngine.GraphicsTickerDirection Implements IGraphicsTicker.Direction
        Get
            Return GetProperty(DIRECTION_PROPERTY).Value

        End Get
        Set(ByVal Value As GraphicsEngine.GraphicsTickerDirection)
            GetProperty(DIRECTION_PROPERTY).Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Sums how much of each active object still lies on the exit side of the screen along the
    ''' scroll axis. Parts already past the exit edge are subtracted, while objects waiting beyond
    ''' the entry edge count in full. For Left, X=-30 with Width 100 counts 70, and X=-120 with
    ''' Width 100 counts nothing.
    ''' </summary>
    Private Function GetActiveLength(ByVal screenLength As Single) As Single
        Dim totalPos As Single = 0
        Dim currentDirection As GraphicsEngine.GraphicsTickerDirection = Direction

        Dim objs() As GraphicsEngine.GraphicsObject = m_CompositionRender.Objects

        If Not objs Is Nothing Then
            Dim currentWidth As Single = 0

            For Each o As GraphicsEngine.GraphicsObject In objs

                Select Case currentDirection

                    Case GraphicsEngine.GraphicsTickerDirection.Top

                        If o.Y >= 0 Then
                            currentWidth = o.Height
                        Else
                            currentWidth = o.Y + o.Height
                        End If

                    Case GraphicsEngine.GraphicsTickerDirection.Bottom

                        If o.Y + o.Height <= screenLength Then
                            currentWidth = o.Height
                        Else
                            currentWidth = screenLength - o.Y
                        End If

                    Case GraphicsEngine.GraphicsTickerDirection.Right

                        If o.X + o.Width <= screenLength Then
                            currentWidth = o.Width
                        Else
                            currentWidth = screenLength - o.X
                        End If

                    Case Else

                        If o.X >= 0 Then
                            currentWidth = o.Width
                        Else
                            currentWidth = o.X + o.Width
                        End If
                End Select

                If currentWidth > 0 Then
                    totalPos += (currentWidth)
                End If
            Next o
        End If

        Return totalPos
    End Function

    ''' <summary>
    ''' The ticker's own height for vertical directions and its width otherwise.
    ''' </summary>
    Private Function GetScreenLength() As Single
        Return GetObjectLength(Me)
    End Function

    Private Function GetObjectLength(ByVal o As GraphicsEngine.GraphicsObject) As Single
        Select Case Direction
            Case GraphicsEngine.GraphicsTickerDirection.Bottom, GraphicsEngine.GraphicsTickerDirection.Top
                Return o.Height
            Case Else
                Return o.Width
        End Select
    End Function

    ''' <summary>
    ''' Returns the trailing edge, the side that passes last in the direction of motion: right edge
    ''' for Left, left edge for Right, bottom for Top, top for Bottom. The next object attaches
    ''' there.
    ''' </summary>
    Private Function GetObjectLastPosition(ByVal o As GraphicsEngine.GraphicsObject) As Single

        Select Case Direction

            Case GraphicsEngine.GraphicsTickerDirection.Right
                Return o.X

            Case GraphicsEngine.GraphicsTickerDirection.Top
                Return o.Y + o.Height

            Case GraphicsEngine.GraphicsTickerDirection.Bottom
                Return o.Y

            Case Else
                Return o.X + o.Width
        End Select

    End Function

    ''' <summary>
    ''' The last layer object is the newest, so its trailing edge is where the next one should
    ''' begin; an empty layer gives 0, which Tick treats as on-screen and so places the first object
    ''' off-screen.
    ''' </summary>
    Private Function GetLastPosition() As Single


        Dim objs() As GraphicsEngine.GraphicsObject = m_CompositionRender.Objects

        If Not objs Is Nothing AndAlso objs.Length > 0 Then
            Return GetObjectLastPosition(objs(objs.Length - 1))
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Re-formats every queued and active text object so property changes take effect, then takes
    ''' all active objects off the layer. With clearObjects False the active objects go back to the
    ''' front of the queue ahead of the earlier queued ones, keeping their order; otherwise the
    ''' queue is emptied through ClearQueue. In Replace mode an empty queue is refilled from data.
    ''' </summary>
    Protected Sub ResetTicker(ByVal clearObjects As Boolean, Optional ByVal data() As GraphicsEngine.IGraphicsDataItem = Nothing)
        If Not m_CompositionRender Is Nothing Then
            SyncLock m_Queue

                ' Snapshot taken before clearing so the previously queued objects can be re-added
                ' after the active ones.
                Dim qArray() As GraphicsEngine.GraphicsObject = m_Queue.ToArray

                Dim current() As GraphicsEngine.GraphicsObject = Nothing

                For Each t As GraphicsEngine.GraphicsObject In qArray

                    If TypeOf (t) Is TextObject Then
                        FormatTextObject(CType(t, TextObject))
                    End If

                Next t


                current = m_CompositionRender.Objects

                For Each o As GraphicsEngine.GraphicsObject In current
                    If TypeOf (o) Is TextObject Then
                        FormatTextObject(CType(o, TextObject))
                    End If

                    'remove the object, dispose it, i am clearing the queue
                    If clearObjects Then
                        m_CompositionRender.Remove(o, False, True)
                    Else
                        m_CompositionRender.Remove(o, True, True)
                    End If

                Next o

                If clearObjects Then
                    Me.ClearQueue()
                Else

                    m_Queue.Clear()

                    For Each o As GraphicsEngine.GraphicsObject In current
                        m_Queue.Enqueue(o)
                    Next o

                    For Each o As GraphicsEngine.GraphicsObject In qArray
                        m_Queue.Enqueue(o)
                    Next o

                End If

                ' After a clearing reset the queue is always empty, so Replace mode always
                ' rebuilds here; QueueObjects takes m_Queue again, which is allowed because
                ' Monitor locks are re-entrant on the same thread.
                If Type = GraphicsEngine.GraphicsTickerType.Replace And m_Queue.Count = 0 Then _
                    QueueObjects(CreateTemplate(data))
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' After the base reset the ticker repacks its objects from the start without discarding any.
    ''' </summary>
    Protected Overrides Sub ResetText()
        MyBase.ResetText()
        ResetTicker(False, Nothing)
    End Sub

    ''' <summary>
    ''' Also False once the layer has been disposed.
    ''' </summary>
    Private Function IsReplace() As Boolean
        If Not m_CompositionRender Is Nothing AndAlso Type = GraphicsTickerType.Replace Then
            Return True
        End If

        Return False
    End Function


    Private Sub QueueObject(ByVal value As GraphicsEngine.GraphicsObject)
        SyncLock m_Queue
            m_Queue.Enqueue(value)
        End SyncLock
    End Sub

    Private Sub QueueObjects(ByVal value() As GraphicsEngine.GraphicsObject)
        SyncLock m_Queue
            For Each o As GraphicsEngine.GraphicsObject In value
                m_Queue.Enqueue(o)
            Next o
        End SyncLock
    End Sub

    ''' <summary>
    ''' Places o so its leading edge sits at pos, directly behind the previous object, and zeroes
    ''' the cross-axis coordinate. For Left, a previous object at X=350 with Width 200 gives pos 550
    ''' and X=550.
    ''' </summary>
    Private Sub SetObjectPosition(ByVal o As GraphicsEngine.GraphicsObject, ByVal pos As Single)
        Dim currentDirection As GraphicsEngine.GraphicsTickerDirection = Direction

        Select Case currentDirection

            Case GraphicsEngine.GraphicsTickerDirection.Left
                o.X = pos
                o.Y = 0
            Case GraphicsEngine.GraphicsTickerDirection.Right
                o.X = pos - o.Width
                o.Y = 0

            Case GraphicsEngine.GraphicsTickerDirection.Bottom
                o.Y = pos - o.Height
                o.X = 0
            Case Else
                o.Y = pos
                o.X = 0
        End Select
    End Sub

    ''' <summary>
    ''' Places o just outside the entry edge, so its first movement brings it into view.
    ''' </summary>
    Private Sub SetObjectPositionOffscreen(ByVal o As GraphicsEngine.GraphicsObject, ByVal screenLength As Single)
        Dim currentDirection As GraphicsEngine.GraphicsTickerDirection = Direction

        Select Case currentDirection

            Case GraphicsEngine.GraphicsTickerDirection.Left
                o.X = screenLength
                o.Y = 0

            Case GraphicsEngine.GraphicsTickerDirection.Right
                o.X = -o.Width
                o.Y = 0

            Case GraphicsEngine.GraphicsTickerDirection.Bottom
                o.Y = -o.Height
                o.X = 0
            Case Else
                o.Y = screenLength
                o.X = 0
        End Select
    End Sub

    ''' <summary>
    ''' Right and Bottom finish once the leading side is beyond screenLength; Left and Top finish
    ''' once the trailing edge is below 0. Touching the edge still counts as visible.
    ''' </summary>
    Private Function IsObjectPositionCompleted(ByVal o As GraphicsEngine.GraphicsObject, ByVal screenLength As Single) As Boolean
        Dim currentDirection As GraphicsEngine.GraphicsTickerDirection = Direction

        Select Case currentDirection
            Case GraphicsEngine.GraphicsTickerDirection.Right
                If (o.X > screenLength) Then
                    Return True
                End If

            Case GraphicsEngine.GraphicsTickerDirection.Bottom
                If (o.Y > screenLength) Then
                    Return True
                End If

            Case Else
                Dim l As Single = GetObjectLastPosition(o)

                If (l < 0) Then
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' An invisible ticker neither fills nor moves, so content resumes where it stopped when it
    ''' becomes visible again.
    ''' </summary>
    Protected Sub Tick()
        If Visible = False Then Exit Sub

        If (m_FirstTick) Then
            ResetTicker(False)
            m_FirstTick = False
        End If

        Dim screenLength As Single = GetScreenLength()
        Dim totalLength As Single = GetActiveLength(screenLength)

        ' Keeps pulling from the queue until the visible length exceeds the screen length. It also
        ' stops when the queue is empty or its head still needs rendering. With a Left screen of
        ' 500, 300 already active and a 250-wide head, one object is added and the total of 550
        ' ends the loop.
        Do While (totalLength <= screenLength)

            Dim toAdd As GraphicsEngine.GraphicsObject = Nothing

            SyncLock m_Queue
                If (m_Queue.Count > 0) Then
                    toAdd = m_Queue.Peek

                    ' A head still flagged for rendering stays queued; invalidating the ticker
                    ' makes OnRender draw it so a later tick can take it.
                    If toAdd.Invalidated = InvalidatedType.Render Then
                        Invalidate(InvalidatedType.Render)
                        Exit Do
                    End If

                    toAdd = m_Queue.Dequeue()
                End If
            End SyncLock


            If (toAdd Is Nothing) Then
                Exit Do
            End If


            totalLength += GetObjectLength(toAdd)

            Dim lastPos As Single = GetLastPosition()

            ' If the newest object's trailing edge is already inside the screen, a gap has opened,
            ' so the new object enters from off-screen. Otherwise it is chained directly behind.
            ' With a Left screen of 500, a trailing edge of 420 puts the new object at 500, and
            ' 550 puts it at 550.
            If lastPos >= 0 And lastPos <= screenLength Then
                SetObjectPositionOffscreen(toAdd, screenLength)
            Else
                SetObjectPosition(toAdd, lastPos)
            End If


            m_CompositionRender.Add(toAdd, True)
          
        Loop

        Dim objs() As GraphicsEngine.GraphicsObject = m_CompositionRender.Objects

        If objs.Length > 0 Then
            Dim currentDirection As GraphicsEngine.GraphicsTickerDirection = Direction

            'tick items now
            If Not objs Is Nothing Then
                ' Left and Top move toward lower coordinates, Right and Bottom toward higher ones.
                For Each o As GraphicsEngine.GraphicsObject In objs

                    Select Case currentDirection

                        Case GraphicsEngine.GraphicsTickerDirection.Right
                            o.X = o.X + Speed
                        Case GraphicsEngine.GraphicsTickerDirection.Top
                            o.Y = o.Y - Speed
                        Case GraphicsEngine.GraphicsTickerDirection.Bottom
                            o.Y = o.Y + Speed
                        Case Else
                            o.X = o.X - Speed
                    End Select
                Next


                ' In Replace mode a finished object is taken off the layer and re-queued at the
                ' back, so the same content cycles; in Add mode it is removed without being
                ' re-queued.
                For Each o As GraphicsEngine.GraphicsObject In objs

                    If (IsObjectPositionCompleted(o, screenLength)) Then
                        If Type = GraphicsEngine.GraphicsTickerType.Replace Then
                            m_CompositionRender.Remove(o, True, True)

                            SyncLock m_Queue
                                m_Queue.Enqueue(o)
                            End SyncLock
                        Else
                            m_CompositionRender.Remove(o, False, True)
                        End If
                    End If
                Next o
            End If

            ' Redraw only when something was on the layer to move.
            Invalidate(InvalidatedType.Render)
        End If



    End Sub

    ''' <summary>
    ''' m_Lock serializes ticks with clock restarts and disposal; after DisposeInternal clears
    ''' m_Clock the handler no longer ticks.
    ''' </summary>
    Private Sub m_Clock_FrameTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Clock.FrameTick
        SyncLock m_Lock
            If Not m_Clock Is Nothing Then Tick()
        End SyncLock
    End Sub

    ''' <summary>
    ''' In Add mode active objects are folded back into the queue and the whole queue is then
    ''' discarded, leaving nothing to show. In Replace mode a clearing reset rebuilds the content
    ''' from the template and stored data.
    ''' </summary>
    Private Sub m_Clock_ClockRestart(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Clock.ClockRestart
        SyncLock m_Lock
            If Not m_Clock Is Nothing Then
                If Not IsReplace() Then
                    ResetTicker(False)
                    ClearQueue()
                Else
                    ResetTicker(True)
                End If
            End If
        End SyncLock
    End Sub
    Public Property Type As GraphicsTickerType Implements IGraphicsTicker.Type
        Get
            Return GetProperty(TYPE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsTickerType)
            GetProperty(TYPE_PROPERTY).Value = value

        End Set
    End Property

    ''' <summary>
    ''' Text set through the data path becomes the template text and rebuilds Replace-mode content
    ''' from the template, then stays marked as the default value.
    ''' </summary>
    Protected Overrides Sub SetTextData(ByVal value As String)
        MyBase.SetTextData(value)

        UpdateTemplateFromTextProperty()
        UpdateDataReplace(Nothing)

        GetProperty(TEXT_PROPERTY).SetAsDefault()

    End Sub

    Protected Overrides Sub SetText(ByVal value As String)
        'don't do anything
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsEngine.GraphicsPropertyEventArgs)
        Dim p As GraphicsProperty = e.Property

        ' Direction changes need a full reset because placement and text formatting depend on the
        ' axis; Dimensions only resizes the layer, and CreateSurface then follows the new size.
        Select Case p.Name
            Case DIMENSIONS_PROPERTY
                m_CompositionRender.Resize(New GraphicsEngine.GraphicsSize(CInt(Width), CInt(Height)))

            Case DIRECTION_PROPERTY

                ResetTicker(True)
            Case TEMPLATE_PROPERTY
                ' Only a different template instance triggers the rebuild; m_Template is assigned
                ' first because the three calls below all read it.
                If Not ReferenceEquals(p.Value, m_Template) Then
                    m_Template = p.Value

                    UpdateTextPropertyFromTemplate()
                    UpdateDataItems()
                    ResetTicker(True)
                End If
            Case TYPE_PROPERTY
                ' Switching to Replace rebuilds the content; switching to Add leaves current
                ' objects scrolling.
                If (p.Value = GraphicsTickerType.Replace) Then
                    UpdateDataReplace(Nothing)
                End If
        End Select


        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub DisposeInternal()
        ' Setting the WithEvents field to Nothing detaches its handlers, and any handler already
        ' waiting on m_Lock sees Nothing and skips its work.
        m_Clock = Nothing


        SyncLock m_Lock
            MyBase.DisposeInternal()

            If Not m_CompositionRender Is Nothing Then
                m_CompositionRender.Dispose()
                m_CompositionRender = Nothing
            End If

            If Not m_Queue Is Nothing Then
                ClearQueue()
            End If
        End SyncLock
    End Sub

    'clears the queue, disposing each object
    Private Sub ClearQueue()
        SyncLock m_Queue
            Do While m_Queue.Count > 0
                m_Queue.Dequeue.Dispose()
            Loop
        End SyncLock
    End Sub

End Class

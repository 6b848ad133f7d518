''' <summary>
''' Defines where finished frames go. GraphicsDestination keeps the device and receives each
''' rendered target through FrameRendered, and it also gets an optional TimelineCompleted notice.
''' GraphicsFrame carries a fixed size plus a timestamp, event type and timeline state that are set
''' together by Update. GraphicsFrameDestination adds a contract for taking and returning frames.
''' GraphicsSwapChainDestination draws the rendered surface as a 16:9 plane fitted into a window and
''' presents it. GraphicsScaledDestination redraws each frame at a fixed size, copies it to a
''' readable surface and publishes the bytes for GetData.
''' </summary>
Public MustInherit Class GraphicsDestination
    Inherits GraphicsBase

    ''' <summary>
    ''' Set once by the constructor; derived classes use it to create contexts, surfaces and
    ''' buffers.
    ''' </summary>
    Protected m_Device As GraphicsDevice

    Public MustOverride Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
    ''' <summary>
    ''' Does nothing unless a derived class overrides it.
    ''' </summary>
    Public Overridable Sub TimelineCompleted()
    End Sub
    Public Sub New(ByVal dev As GraphicsDevice)
        m_Device = dev
    End Sub
End Class
''' <summary>
''' Width and height are fixed at construction; until Update runs, the timestamp, state and event
''' type hold their type defaults.
''' </summary>
Public MustInherit Class GraphicsFrame
    Private m_Width As Integer
    Private m_Height As Integer
    Private m_Timestamp As Long
    Private m_TimelineState As GraphicsTimelineState
    Private m_EventType As GraphicsEventType
    Public Sub New(ByVal w As Integer, ByVal h As Integer)
        m_Width = w
        m_Height = h
    End Sub
    Public ReadOnly Property Timestamp() As Long
        Get
            Return m_Timestamp
        End Get
    End Property
    Public ReadOnly Property TimelineState() As GraphicsTimelineState
        Get
            Return m_TimelineState
        End Get
    End Property
    Public ReadOnly Property EventType() As GraphicsEventType
        Get
            Return m_EventType
        End Get
    End Property

    ''' <summary>
    ''' Overwrites the three per-frame values together and leaves the size untouched.
    ''' </summary>
    Public Sub Update(ByVal t As Long, ByVal e As GraphicsEventType, ByVal s As GraphicsTimelineState)
        m_EventType = e
        m_Timestamp = t
        m_TimelineState = s
    End Sub

    Public ReadOnly Property Width() As Integer
        Get
            Return m_Width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return m_Height
        End Get
    End Property
End Class
Public MustInherit Class GraphicsFrameDestination
    Inherits GraphicsDestination
    Public MustOverride Function GetNextFrame() As GraphicsFrame
    Public MustOverride Sub ReturnFrame(ByVal s As GraphicsFrame)
    Public Sub New(ByVal dev As GraphicsDevice)
        MyBase.New(dev)
    End Sub
End Class
''' <summary>
''' The plane model draws the rendered surface centred in the window, and its layout is recomputed
''' whenever the swap chain reports a size change.
''' </summary>
Public Class GraphicsSwapChainDestination
    Inherits GraphicsDestination
    Protected m_Window As GraphicsWindow
    Public Event SizeChanged(ByVal sender As Object, ByVal e As EventArgs)
    Protected WithEvents m_SwapChain As GraphicsSwapChain
    Protected m_Context As GraphicsContext
    Protected m_Composition As GraphicsCompositionBase
    Protected m_Model As GraphicsModelProperties
    Public Sub New(ByVal dev As GraphicsDevice, ByVal w As GraphicsWindow)
        MyBase.New(dev)
        m_Window = w
        ' Because m_SwapChain is declared WithEvents, this assignment hooks
        ' m_SwapChain_SizeChanged.
        m_SwapChain = dev.CreateSwapChain(w)
        m_Context = m_Device.GetContext
        m_Composition = New GraphicsCompositionBase(m_Device)
        m_Model = New GraphicsModelProperties
        With m_Model
            .Opacity = 1.0
            .Transform = New GraphicsTransform(m_Composition)
            .Location = New GraphicsVector(0.0, 0.0, 0.0)
            .Perspective = GraphicsPerspective.Offset
            ' The plane's surface is not set here; FrameRendered assigns it on each frame.
            .Buffer = m_Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreatePlane)
        End With
        ' This must come after m_Model is built, because SetDimensions writes the model's
        ' Dimensions and Location.
        SetDimensions()
    End Sub
    ''' <summary>
    ''' Fits the largest 16:9 rectangle into the client area and centres it on the axis that has
    ''' spare room.
    ''' </summary>
    Private Sub SetDimensions()
        m_Composition.Resize(m_Window.ClientSize)
        Dim ws As GraphicsSize = m_Window.ClientSize
        ' A zero height gives an infinite ratio, which takes the first branch. Zero for both sides
        ' gives NaN, which fails the comparison and takes the second branch.
        Dim wr As Single = ws.Width / ws.Height
        Dim tr As Single = 16 / 9
        Dim ds As GraphicsSize = GraphicsSize.Empty
        Dim pos As GraphicsVector2 = GraphicsVector2.Zero
        ' Example: a 2560x1080 window has ratio 2.37, so the plane is 1920x1080 at X 320. A
        ' 1920x1200 window has ratio 1.6, so the plane is 1920x1080 at Y 60.
        If (wr >= tr) Then
            ' pillarbox or fill
            ds.Height = ws.Height
            ds.Width = ws.Height / 9 * 16
            pos.Y = 0
            pos.X = (ws.Width - ds.Width) / 2
        Else
            ' window box or fill
            ds.Width = ws.Width
            ds.Height = ws.Width / 16 * 9
            pos.X = 0
            pos.Y = (ws.Height - ds.Height) / 2
        End If
        m_Model.Dimensions = New GraphicsVector(ds.Width, ds.Height, 0.0F)
        m_Model.Location = New GraphicsVector(pos.X, pos.Y, 0.0F)
    End Sub
    ''' <summary>
    ''' Returns the window-to-target scale along the axis the plane fills. Dimensions.X equals the
    ''' client width in the second branch and in the exact 16:9 case. Example: a 1920x1200 window
    ''' with a 1280x720 target gives 1920/1280 = 1.5.
    ''' </summary>
    Public Function GetZoomRatio(ByVal rtSize As GraphicsSize) As Single
        If (m_Model.Dimensions.X = m_Window.ClientSize.Width) Then
            Return m_Window.ClientSize.Width / rtSize.Width
        Else
            Return m_Window.ClientSize.Height / rtSize.Height
        End If
    End Function
    Private Sub m_SwapChain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_SwapChain.SizeChanged
        ' The layout is recomputed before the event is forwarded, so handlers that read
        ' GetZoomRatio see the new sizes.
        SetDimensions()
        RaiseEvent SizeChanged(Me, e)
    End Sub
    Public ReadOnly Property Window() As GraphicsWindow
        Get
            Return m_Window
        End Get
    End Property
    ''' <summary>
    ''' Composes into the swap chain's own target over a dark grey background, then presents. The
    ''' compose must end before Present shows the result.
    ''' </summary>
    Public Overrides Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
        Dim srt As GraphicsRenderTarget = m_SwapChain.GetRenderTarget
        srt.BackgroundColor = ColorF.DarkerGray
        m_Context.BeginCompose(srt)
        ' The surface is reassigned on each call, so the plane shows whichever target this call
        ' received.
        m_Model.Surface = rt.Surface
        m_Context.DrawModel(m_Model)
        m_Context.EndCompose()
        m_SwapChain.Present()
    End Sub

    ''' <summary>
    ''' Each resource is nulled after disposal, so a repeated call skips anything already released.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        m_Window = Nothing
        If m_Model.Buffer IsNot Nothing Then
            m_Model.Buffer.Dispose()
            m_Model.Buffer = Nothing
        End If
        If m_Model.Transform IsNot Nothing Then
            m_Model.Transform.Dispose()
            m_Model.Transform = Nothing
        End If
        If m_Composition IsNot Nothing Then
            m_Composition.Dispose()
            m_Composition = Nothing
        End If
        If m_SwapChain IsNot Nothing Then
            m_SwapChain.Dispose()
            m_SwapChain = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
''' <summary>
''' Produces a fixed-size copy of each frame as bytes. Its surfaces are created lazily from the
''' first frame, because their properties come from the incoming target.
''' </summary>
Public Class GraphicsScaledDestination
    Inherits GraphicsDestination
    Private m_Size As GraphicsSize
    Private m_System As GraphicsSurface
    Private m_RenderTarget As GraphicsSurface
    Private m_Context As GraphicsContext
    Private m_Data() As Byte
    ''' <summary>
    ''' Wakes a GetData caller that is waiting for the first frame; an AutoResetEvent releases one
    ''' waiter per Set.
    ''' </summary>
    Private m_WaitEvent As Threading.AutoResetEvent
    Public Sub New(ByVal dev As GraphicsDevice, ByVal sz As GraphicsSize)
        MyBase.New(dev)
        m_Size = sz
        m_Context = m_Device.GetContext
        m_WaitEvent = New System.Threading.AutoResetEvent(False)
        AddDisp(m_WaitEvent)
    End Sub
    ''' <summary>
    ''' Runs only once, with m_System doubling as the "already created" flag. The render surface
    ''' takes the incoming surface's properties with m_Size and low quality, and the readable
    ''' surface reuses those settings with Type Read.
    ''' </summary>
    Private Sub CreateSurfaces(ByVal rt As GraphicsRenderTarget)
        If (m_System Is Nothing) Then
            Dim props As GraphicsSurfaceProperties = rt.Surface.Properties
            props.Size = m_Size
            props.Quality = GraphicsQuality.Low
            m_RenderTarget = m_Device.CreateSurface(props)
            AddDisp(m_RenderTarget)
            props.Type = GraphicsSurfaceType.Read
            m_System = m_Device.CreateSurface(props)
            AddDisp(m_System)
        End If
    End Sub
    Public Function GetData() As Byte()
        ' Only waits while no frame has arrived, and for at most 2000 ms; if nothing arrives in
        ' that time it returns Nothing.
        If (m_Data Is Nothing) Then m_WaitEvent.WaitOne(2000)
        Return m_Data
    End Function
    Public Overrides Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
        CreateSurfaces(rt)
        Using bmp As GraphicsBitmapResource = m_Device.CreateBitmap(rt.Surface)
            m_Context.BeginRender(m_RenderTarget)
            Dim props As New GraphicsBitmapProperties
            With props
                .Bitmap = bmp
                .Opacity = 1.0F
                .Source = New GraphicsRectangleF(0, 0, 1, 1)
                .Destination = New GraphicsRectangleF(0, 0, 1, 1)
            End With
            m_Context.DrawBitmap(props)
            m_Context.EndRender()
            ' The drawn surface is copied to the readable surface and serialised, so m_Data is
            ' replaced by a new array on every frame.
            m_Context.CopySurface(m_RenderTarget, m_System)
            Using ms As New IO.MemoryStream
                m_System.ToStream(ms)
                m_Data = ms.ToArray
            End Using
            ' Set only after m_Data is assigned, so a woken GetData caller sees the bytes.
            m_WaitEvent.Set()
        End Using
    End Sub
End Class

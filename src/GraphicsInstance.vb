''' <summary>
''' Where a caller starts the engine: one composition rendered into a render target of its size
''' and handed to the connected destinations each frame. Render, Compose and Present run in that
''' order, once a frame (GraphicsRenderer calls them).
''' </summary>
Public Class GraphicsInstance
    Inherits GraphicsBase

    Private m_Device As GraphicsDevice
    Private m_Composition As GraphicsCompositionRenderBase
    Private m_RenderTarget As GraphicsRenderTarget
    Private m_Destinations As New List(Of GraphicsDestination)

    Public Sub New(dev As GraphicsDevice, c As GraphicsCompositionRenderBase)
        m_Device = dev
        m_Composition = c
        Dim s As GraphicsSurface = dev.CreateSurface(New GraphicsSurfaceProperties With {.Size = c.Size})
        AddDisp(s)
        m_RenderTarget = New GraphicsRenderTarget(s)
    End Sub

    Public Sub AddDestination(d As GraphicsDestination)
        SyncLock m_Destinations
            m_Destinations.Add(d)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ticks the clock, runs the tasks queued before this frame and renders every object that
    ''' needs it.
    ''' </summary>
    Public Sub Render()
        m_Composition.GetClock().Tick()
        m_Composition.RunTasks()
        m_Composition.RenderObjects(m_Device.GetContext())
    End Sub

    Public Sub Compose()
        m_Composition.ComposeObjects(m_Device.GetContext(), m_RenderTarget)
    End Sub

    ''' <summary>
    ''' Hands the frame to each destination; True when there was one.
    ''' </summary>
    Public Function Present() As Boolean
        Dim ds As GraphicsDestination()
        SyncLock m_Destinations
            ds = m_Destinations.ToArray()
        End SyncLock
        For Each d As GraphicsDestination In ds
            d.FrameRendered(m_RenderTarget)
        Next
        Return ds.Length > 0
    End Function
End Class

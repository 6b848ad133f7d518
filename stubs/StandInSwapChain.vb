''' <summary>
''' A stand-in for a real device's swap chain, which is a host's and is not part of this library
''' (DummyDevice makes none). The device makes a swap chain whose render target is a plain memory
''' surface of the window's client size; Present only counts, and Resize reports a resized window
''' as a device does.
''' </summary>
Public Class StandInSwapChainDevice
    Inherits DummyDevice

    ''' <summary>
    ''' The swap chain made last, so the host can resize its window.
    ''' </summary>
    Public SwapChain As StandInSwapChain

    Public Sub New(fps As GraphicsRational)
        MyBase.New(fps)
    End Sub

    Public Overrides Function CreateSwapChain(w As GraphicsWindow) As GraphicsSwapChain
        SwapChain = New StandInSwapChain(Me, w)
        Return SwapChain
    End Function
End Class

Public Class StandInSwapChain
    Inherits GraphicsSwapChain

    Private m_Device As GraphicsDevice
    Private m_Window As GraphicsWindow
    Private m_RenderTarget As GraphicsRenderTarget
    ''' <summary>
    ''' Frames presented so far.
    ''' </summary>
    Public Presented As Integer

    Public Sub New(dev As GraphicsDevice, w As GraphicsWindow)
        m_Device = dev
        m_Window = w
        CreateRenderTarget()
    End Sub

    Private Sub CreateRenderTarget()
        m_RenderTarget = New GraphicsRenderTarget(m_Device.CreateSurface(New GraphicsSurfaceProperties With {.Size = m_Window.ClientSize}))
    End Sub

    Public Overrides Function GetRenderTarget() As GraphicsRenderTarget
        Return m_RenderTarget
    End Function

    Public Overrides Sub Present()
        Presented += 1
    End Sub

    ''' <summary>
    ''' The window's client size becomes size; the render target is made again at that size and
    ''' SizeChanged is raised.
    ''' </summary>
    Public Sub Resize(size As GraphicsSize)
        m_Window.ClientSize = size
        m_RenderTarget.Surface.Dispose()
        CreateRenderTarget()
        OnSizeChanged()
    End Sub
End Class

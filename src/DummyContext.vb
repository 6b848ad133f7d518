''' <summary>
''' Accepts every render, compose, clear, copy and draw call and does nothing, so compositions can
''' run without a display and surfaces are never changed.
''' </summary>
Public Class DummyContext
    Inherits GraphicsContext

    ''' <summary>
    ''' The given DummyDevice goes straight to the base constructor, so only the dummy device can
    ''' back this context.
    ''' </summary>
    Public Sub New(dev As DummyDevice)
        MyBase.New(dev)
    End Sub

    ''' <summary>
    ''' No state records an open render, so Begin and End calls need no pairing or order, and a
    ''' Nothing surface raises no error.
    ''' </summary>
    Public Overrides Sub BeginRender(s As GraphicsSurface)
    End Sub

    Public Overrides Sub EndRender()
    End Sub

    ''' <summary>
    ''' An unmatched EndCompose or a nested BeginCompose is also accepted silently.
    ''' </summary>
    Public Overrides Sub BeginCompose(rt As GraphicsRenderTarget)
    End Sub

    Public Overrides Sub EndCompose()
    End Sub

    Public Overrides Sub Clear(s As GraphicsSurface, c As ColorF)
    End Sub

    ''' <summary>
    ''' The destination keeps its earlier contents even when src and dst are the same surface.
    ''' </summary>
    Public Overrides Sub CopySurface(src As GraphicsSurface, dst As GraphicsSurface)
    End Sub

    Public Overrides Sub DrawBitmap(props As GraphicsBitmapProperties)
    End Sub

    Public Overrides Sub DrawText(t As GraphicsText, x As Single, y As Single)
    End Sub

    Public Overrides Sub DrawRectangle(props As GraphicsRectangleProperties)
    End Sub

    Public Overrides Sub FillRectangle(props As GraphicsRectangleProperties)
    End Sub

    Public Overrides Sub DrawModel(props As GraphicsModelProperties)
    End Sub

    Public Overrides Sub DrawEllipse(props As GraphicsEllipseProperties)
    End Sub

    Public Overrides Sub FillEllipse(props As GraphicsEllipseProperties)
    End Sub

    Public Overrides Sub DrawLine(props As GraphicsLineProperties)
    End Sub

    Public Overrides Sub DrawEffect(props As GraphicsDrawEffectProperties)
    End Sub

    ''' <summary>
    ''' The props argument is never read here, so Nothing passes without error.
    ''' </summary>
    Public Overrides Sub DrawFillShape(props As GraphicsDrawShapeProperties)
    End Sub
End Class

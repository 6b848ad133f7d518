' Event data that pairs a render target with the graphics context, both fixed when constructed.
Option Strict On

Public Class GraphicsCompositionEventArgs
    Inherits EventArgs

    Public RenderTarget As GraphicsRenderTarget
    Public Context As GraphicsContext

    Public Sub New(rt As GraphicsRenderTarget, ctx As GraphicsContext)
        RenderTarget = rt
        Context = ctx
    End Sub

End Class

' A graphics device that draws nothing. Most create calls return Nothing, font queries return
' empty arrays, and bitmaps are built without reading any pixels. The context and user interface
' are created once with the device and handed back on every request, so all callers share the same
' two objects.
Imports System.IO

Public Class DummyDevice
    Inherits GraphicsDevice
    ''' <summary>
    ''' Built with this device passed in, and the same instance is returned by each GetContext call.
    ''' </summary>
    Dim m_Context As New DummyContext(Me)
    ''' <summary>
    ''' Shared by each GetUserInterface call for the life of the device.
    ''' </summary>
    Dim m_UI As New DummyUserInterface()

    Public Sub New(fps As GraphicsRational)
        MyBase.New(fps)
    End Sub

    Public Overrides Function CreateSurface(props As GraphicsSurfaceProperties) As GraphicsSurface
        Return New DummySurface(props)
    End Function

    Public Overrides Function CreateVertexBuffer(v As GraphicsVertexDescription) As GraphicsVertexBufferResource
        Return Nothing
    End Function

    Public Overrides Function CreateTransform(props As GraphicsTransformProperties) As GraphicsTransformResource
        Return Nothing
    End Function

    Public Overrides Function GetContext() As GraphicsContext
        Return m_Context
    End Function

    Public Overrides Function CreateBitmap(filename As String) As GraphicsBitmapResource
        ' The size is 100 by 100 whatever the file holds; only the name is passed on.
        Return New GraphicsBitmapResource(New GraphicsSize(100, 100), filename)
    End Function

    ''' <summary>
    ''' The stream argument is not used here, so the result matches the file-name overload.
    ''' </summary>
    Public Overrides Function CreateBitmap(filename As String, s As Stream) As GraphicsBitmapResource
        Return New GraphicsBitmapResource(New GraphicsSize(100, 100), filename)
    End Function

    Public Overrides Function CreateBitmap(s As GraphicsSurface) As GraphicsBitmapResource
        ' No name is given, and the size is 100 by 100 regardless of the source surface.
        Return New GraphicsBitmapResource(New GraphicsSize(100, 100), Nothing)
    End Function

    Public Overrides Function CreateBitmap(props As GraphicsBitmapGeneratorProperties) As GraphicsBitmapResource
        ' The size follows the request, so asking for 640 by 480 gives a 640 by 480 resource.
        Return New GraphicsBitmapResource(New GraphicsSize(props.Size.Width, props.Size.Height), Nothing)
    End Function

    Public Overrides Function CreateText(props As GraphicsTextProperties) As GraphicsText
        Return Nothing
    End Function

    Public Overrides Function CreateBrush(props As GraphicsBrushProperties) As GraphicsBrushResource
        Return Nothing
    End Function

    Public Overrides Function CreateSwapChain(w As GraphicsWindow) As GraphicsSwapChain
        Return Nothing
    End Function

    Public Overrides Function CreateStrokeStyle(props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
        Return Nothing
    End Function

    Public Overrides Function CreateEffect(props As GraphicsEffectProperties) As GraphicsEffectResource
        Return Nothing
    End Function

    Public Overrides Function CreateEffectsSurface(s As GraphicsSurface) As GraphicsEffectSurface
        Return Nothing
    End Function

    Public Overrides Function GetFontFamilyNames() As String()
        ' An empty array rather than Nothing, so callers can loop over it without a null check.
        Return New String() {}
    End Function

    Public Overrides Function CreateTextVertex(props As GraphicsTextPropertiesBase, text As String) As GraphicsVertexDescription
        Return Nothing
    End Function

    Public Overrides Function GetUserInterface() As GraphicsUserInterface
        Return m_UI
    End Function

    Public Overrides Function CreateShape(props As GraphicsShapeProperties) As GraphicsShapeResource
        Return Nothing
    End Function

    Public Overrides Function GetFonts() As GraphicsFont()
        ' An empty array, so callers can loop over the fonts without a null check.
        Return New GraphicsFont() {}
    End Function
End Class

''' <summary>
''' The settings structures that devices and contexts take. Being structures, each holder keeps its
''' own copy.
''' </summary>
Public Structure GraphicsSurfaceProperties
    Public Size As GraphicsSize
    Public Quality As GraphicsQuality
    Public Type As GraphicsSurfaceType
End Structure

Public Structure GraphicsBrushProperties
    Public Type As GraphicsBrushType
    Public Color As ColorF
    Public Offset As GraphicsVector
End Structure

Public Structure GraphicsStrokeStyleProperties
    Public DashStyle As GraphicsDashStyle
End Structure

Public Structure GraphicsTransformProperties
    Public Rotate As GraphicsVector
End Structure

Public Structure GraphicsBitmapGeneratorProperties
    Public Size As GraphicsSize
End Structure

Public Structure GraphicsBitmapProperties
    Public Bitmap As GraphicsBitmapResource
    Public Opacity As Single
    Public Source As GraphicsRectangleF
    Public Destination As GraphicsRectangleF
End Structure

Public Structure GraphicsRectangleProperties
    Public Rectangle As GraphicsRectangleF
    Public Brush As GraphicsBrushResource
    Public StrokeStyle As GraphicsStrokeStyleResource
    Public StrokeThickness As Single
    Public Opacity As Single
End Structure

''' <summary>
''' A surface drawn as a model: a vertex buffer placed at Location, sized by Dimensions and turned
''' by Transform.
''' </summary>
Public Structure GraphicsModelProperties
    Public Opacity As Single
    Public Transform As GraphicsTransform
    Public Location As GraphicsVector
    Public Dimensions As GraphicsVector
    Public Perspective As GraphicsPerspective
    Public Buffer As GraphicsVertexBufferResource
    Public Surface As GraphicsSurface
End Structure

Public Class GraphicsShapeProperties
End Class

Public Class GraphicsEllipseProperties
End Class

Public Class GraphicsLineProperties
End Class

Public Class GraphicsDrawEffectProperties
End Class

Public Class GraphicsDrawShapeProperties
End Class

''' <summary>
''' Text formatting, as TextObjectBase.ToProperties and FromProperties copy it.
''' </summary>
Public Class GraphicsTextPropertiesBase
    Public FontSize As Single
    Public TextAlign As GraphicsTextAlign
    Public VerticalAlign As GraphicsVerticalAlign
    Public WordWrapping As GraphicsWordWrapping
    Public AutoSize As GraphicsAutoSize
    Public TextEffect As GraphicsTextEffect
    Public Color As ColorF
End Class

''' <summary>
''' Formatting with the text and the box it is laid out in, for GraphicsDevice.CreateText.
''' </summary>
Public Class GraphicsTextProperties
    Inherits GraphicsTextPropertiesBase
    Public Text As String
    Public Size As GraphicsVector2
End Class

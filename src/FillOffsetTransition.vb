''' <summary>
''' Offset transition bound to the "Fill" property, registered as the continuous builder named
''' FillOffset.
''' </summary>
<GraphicsAnimationBuilderXML("FillOffset", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class FillOffsetTransition
    Inherits OffsetTransition
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c, "Fill")
    End Sub
End Class

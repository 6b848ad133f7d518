''' <summary>
''' Fixed-length transition that plays an image's bitmap sequence once by animating Bitmap.Position
''' from 0 to 1. It holds the start value before the animation and the end value after it, and
''' reversed events have the animation reversed. Objects that are not images, or that have no
''' bitmap, add nothing to the timeline.
''' </summary>
<GraphicsAnimationBuilderXML("ImageSequence", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class ImageSequenceTransition
    Inherits GraphicsAnimationBuilder

    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        If o IsNot Nothing AndAlso TypeOf o Is ImageObject Then
            Dim src As GraphicsBitmapSource = CType(o, ImageObject).Bitmap
            If src IsNot Nothing Then
                Dim a As GraphicsAnimation = CreateAnimation()
                Dim p As GraphicsProperty = src.GetProperty("Position")
                a.Property = "Bitmap." & p.Name
                a.From = 0
                a.To = 1
                a.PreAction = GraphicsAnimationAction.Hold
                a.PostAction = GraphicsAnimationAction.Hold
                If GetReverse(e) Then a.Reverse()
                t.Animations.Add(a)
            End If
        End If
    End Sub
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class

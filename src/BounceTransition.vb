''' <summary>
''' Adds a vertical bounce on top of whatever the inherited fly transition builds. It animates
''' Location.Y between a point one third of the object's height above its resting Y and the resting
''' Y itself. The easing and the side that holds depend on whether GetReverse reports the event as
''' reversed.
''' </summary>
<GraphicsAnimationBuilderXML("Bounce", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class BounceTransition
    Inherits FlyTransition
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        MyBase.BuildInternal(t, e, o)
        Dim a As GraphicsAnimation = CreateAnimation()
        ' Both values are read as static values, so the bounce range is fixed when the timeline is
        ' built and does not follow later resizes or moves.
        Dim dims As GraphicsVector = CType(o.GetProperty("Dimensions").StaticValue, GraphicsVector)
        Dim loc As GraphicsVector = CType(o.GetProperty("Location").StaticValue, GraphicsVector)
        a.Property = "Location.Y"
        ' Example: Location.Y 300 and height 90 give From 270 and To 300.
        a.From = loc.Y - (dims.Y / 3)
        a.To = loc.Y
        ' The forward case eases out and holds before it starts; the reversed case eases in, holds
        ' after it ends, and then has Reverse applied.
        If (GetReverse(e)) Then
            a.Interpolation = GraphicsInterpolation.BounceIn
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.Interpolation = GraphicsInterpolation.BounceOut
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)
    End Sub
End Class

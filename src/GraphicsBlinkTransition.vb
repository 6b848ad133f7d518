''' <summary>
''' Builds a continuous animation that switches the object's Visible property on and off. The
''' builder's speed is fed as the per-step change into a BlinkChangeConverter, which turns the
''' running total into a Boolean.
''' </summary>
<GraphicsAnimationBuilderXML("Blink", GraphicsAnimationBuilderType.Continuous, True)> _
    Public Class BlinkContinuousTransition
    Inherits GraphicsAnimationBuilder
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim a As GraphicsAnimation = CreateAnimation()
        a.Property = "Visible"
        a.StopPosition = 1000.0F
        ' A higher speed makes the running total cross each half unit sooner, so the blink is
        ' faster.
        a.Change = GetSpeed()
        a.ChangeConverter = New BlinkChangeConverter
        t.Animations.Add(a)
    End Sub
End Class
''' <summary>
''' Keeps a running total across calls, so each result depends on every change this instance has
''' already received.
''' </summary>
Public Class BlinkChangeConverter
    Inherits GraphicsChangeConverter
    Private m_Value As Single = 0.0F
    Public Overrides Function Convert(ByVal value As Object, ByVal change As Object) As Object
        If TypeOf value Is Boolean AndAlso TypeOf change Is Single Then
            ' accumulate a value as the 0-1 range
            m_Value += change
            Dim trunc As Double = Math.Truncate(m_Value)
            ' Only the fractional part counts. With changes of 0.3 the totals are 0.3 (True), 0.6
            ' (False), 0.9 (False) and 1.2 (True), so Visible is on in the first half of each
            ' whole unit.
            If ((m_Value - trunc) >= 0.5) Then
                ' >= 0.5, set false
                Return False
            Else
                ' < 0.5, set true
                Return True
            End If
        Else
            ' Any other pair of types falls back to late-bound addition of the two objects.
            Return value + change
        End If
    End Function
End Class

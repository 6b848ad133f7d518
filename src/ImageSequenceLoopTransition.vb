''' <summary>
''' Builds a continuous animation of an image's bitmap Position. Its per-step change is Speed
''' divided by the frame count, so higher speed or fewer frames loops faster. Because m_Source is
''' WithEvents, a SourceChanged event from the bitmap recomputes the change for the new frame count.
''' Only the most recently built animation is kept for these updates.
''' </summary>
<GraphicsAnimationBuilderXML("ImageSequenceLoop", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class ImageSequenceLoopTransition
    Inherits GraphicsAnimationBuilder
    Private m_Animation As GraphicsAnimation = Nothing
    Private WithEvents m_Source As GraphicsBitmapSource = Nothing
    Private Sub m_Source_SourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Source.SourceChanged
        ConfigureAnimation()
    End Sub
    Private Sub ConfigureAnimation()
        If (m_Animation IsNot Nothing And m_Source IsNot Nothing) Then
            Dim loopSpeed As Single = Me.Speed
            ' With Speed at or below zero, or with no frames, Change is left as CreateAnimation
            ' set it.
            If (loopSpeed > 0) Then
                Dim frameCount As Single = m_Source.FrameCount
                If (frameCount > 0) Then
                    ' Example: 24 frames at speed 2 gives a change of 2/24, about 0.083.
                    m_Animation.Change = (1.0F / frameCount) * loopSpeed
                End If
            End If
        End If
    End Sub
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        If o IsNot Nothing AndAlso TypeOf o Is ImageObject Then
            Dim img As ImageObject = CType(o, ImageObject)
            ' Assigning the WithEvents field moves the SourceChanged subscription to this bitmap.
            m_Source = img.Bitmap
            If m_Source IsNot Nothing Then
                Dim a As GraphicsAnimation = CreateAnimation()
                Dim p As GraphicsProperty = m_Source.GetProperty("Position")
                a.Property = "Bitmap." & p.Name
                a.StartPosition = 0
                a.StopPosition = 1000
                m_Animation = a
                ConfigureAnimation()
                t.Animations.Add(a)
            End If
        End If
    End Sub
    Protected Overrides Sub DisposeInternal()
        ' Clearing the field detaches the SourceChanged handler.
        m_Source = Nothing
        MyBase.DisposeInternal()
    End Sub
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class

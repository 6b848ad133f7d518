''' <summary>
''' Base for the builders that add animations to a timeline for an event on an object. Speed 1
''' plays a fixed animation in one second.
''' </summary>
Public MustInherit Class GraphicsAnimationBuilder
    Inherits GraphicsCompositionProperties

    Public Const SPEED_PROPERTY As String = "Speed"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(SPEED_PROPERTY, 1.0F)
    End Sub

    Public ReadOnly Property Speed As Single
        Get
            Return GetPropertySingle(SPEED_PROPERTY)
        End Get
    End Property

    Public Sub Build(t As GraphicsTimeline, e As GraphicsEventType, o As GraphicsObject)
        BuildInternal(t, e, o)
    End Sub

    Protected MustOverride Sub BuildInternal(t As GraphicsTimeline, e As GraphicsEventType, o As GraphicsObject)

    Private Function GetFrameRate() As Single
        Return m_Composition.Device.FrameRate.ToSingle()
    End Function

    ''' <summary>
    ''' A fixed animation lasts one second of frames divided by Speed: 60 frames at 60 fps.
    ''' </summary>
    Protected Function CreateAnimation() As GraphicsAnimation
        Return New GraphicsAnimation With {.Duration = CInt(GetFrameRate() / Speed)}
    End Function

    ''' <summary>
    ''' DataChangeOut plays backwards.
    ''' </summary>
    Protected Function GetReverse(e As GraphicsEventType) As Boolean
        Return e = GraphicsEventType.DataChangeOut
    End Function

    ''' <summary>
    ''' Speed per frame: Speed 1 at 60 fps gives 1/60, so a continuous run advances 1 a second.
    ''' </summary>
    Protected Function GetSpeed() As Single
        Return Speed / GetFrameRate()
    End Function
End Class

''' <summary>
''' Scrolls "&lt;property&gt;.Offset.X" continuously by GetSpeed() a frame.
''' </summary>
<GraphicsAnimationBuilderXML("Offset", GraphicsAnimationBuilderType.Continuous, True)>
Public Class OffsetTransition
    Inherits GraphicsAnimationBuilder

    Private m_PropertyName As String

    Public Sub New(c As GraphicsCompositionBase, propertyName As String)
        MyBase.New(c)
        m_PropertyName = propertyName
    End Sub

    Protected Overrides Sub BuildInternal(t As GraphicsTimeline, e As GraphicsEventType, o As GraphicsObject)
        Dim a As GraphicsAnimation = CreateAnimation()
        a.Property = m_PropertyName & ".Offset.X"
        a.StopPosition = 1000.0F
        a.Change = GetSpeed()
        t.Animations.Add(a)
    End Sub
End Class

''' <summary>
''' Turns a continuous animation's value and step into the next value.
''' </summary>
Public MustInherit Class GraphicsChangeConverter
    Public MustOverride Function Convert(value As Object, change As Object) As Object
End Class

''' <summary>
''' One animated property path on an object. A fixed animation goes From to To over Duration
''' frames; a continuous one (Change set) steps its value each frame until its position, advanced
''' by Change from StartPosition, passes StopPosition.
''' </summary>
Public Class GraphicsAnimation
    Public [Property] As String
    Public From As Object
    Public [To] As Object
    Public PreAction As GraphicsAnimationAction
    Public PostAction As GraphicsAnimationAction
    Public Interpolation As GraphicsInterpolation
    Public StartPosition As Single
    Public StopPosition As Single
    Public Change As Object
    Public ChangeConverter As GraphicsChangeConverter
    ''' <summary>
    ''' Frames a fixed animation takes.
    ''' </summary>
    Public Duration As Integer

    Private m_Frame As Integer = 0
    Private m_Position As Single
    Private m_Ended As Boolean = False

    ''' <summary>
    ''' Plays To to From. PreAction and PostAction stay as they are.
    ''' </summary>
    Public Sub Reverse()
        Dim f As Object = From
        From = [To]
        [To] = f
    End Sub

    Private ReadOnly Property IsContinuous As Boolean
        Get
            Return Change IsNot Nothing OrElse StopPosition > StartPosition
        End Get
    End Property

    ''' <summary>
    ''' Ended, or holding its end value.
    ''' </summary>
    Friend ReadOnly Property Done As Boolean
        Get
            If IsContinuous Then Return m_Ended
            Return m_Frame >= Duration
        End Get
    End Property

    Friend ReadOnly Property Holding As Boolean
        Get
            Return Not IsContinuous AndAlso m_Frame >= Duration AndAlso PostAction = GraphicsAnimationAction.Hold
        End Get
    End Property

    ''' <summary>
    ''' The value shown before the first frame: From, when PreAction holds it; otherwise Nothing.
    ''' </summary>
    Friend Function StartValue() As Object
        m_Position = StartPosition
        If IsContinuous OrElse PreAction <> GraphicsAnimationAction.Hold Then Return Nothing
        Return ValueAt(0)
    End Function

    ''' <summary>
    ''' Advances one frame and returns the value to show, or Nothing when there is none.
    ''' </summary>
    Friend Function NextValue(current As Object) As Object
        If IsContinuous Then
            If m_Ended OrElse Change Is Nothing Then Return Nothing
            m_Position += CSng(Change)
            If m_Position > StopPosition Then
                m_Ended = True
                Return Nothing
            End If
            If ChangeConverter IsNot Nothing Then Return ChangeConverter.Convert(current, Change)
            Return current + Change
        End If
        m_Frame += 1
        If m_Frame > Duration AndAlso PostAction <> GraphicsAnimationAction.Hold Then Return Nothing
        Return ValueAt(If(Duration > 0, Math.Min(1.0F, CSng(m_Frame / Duration)), 1.0F))
    End Function

    Private Function ValueAt(t As Single) As Object
        Select Case Interpolation
            Case GraphicsInterpolation.BounceOut
                t = BounceOut(t)
            Case GraphicsInterpolation.BounceIn
                t = 1 - BounceOut(1 - t)
        End Select
        If TypeOf From Is GraphicsVector Then
            Dim a As GraphicsVector = CType(From, GraphicsVector)
            Dim b As GraphicsVector = CType([To], GraphicsVector)
            Return New GraphicsVector(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t)
        End If
        Return CSng(From) + (CSng([To]) - CSng(From)) * t
    End Function

    ''' <summary>
    ''' Eases out with three shrinking bounces: 0 gives 0, 1 gives 1.
    ''' </summary>
    Private Shared Function BounceOut(t As Single) As Single
        Const k As Single = 7.5625F
        If t < 1 / 2.75F Then Return k * t * t
        If t < 2 / 2.75F Then
            t -= 1.5F / 2.75F
            Return k * t * t + 0.75F
        End If
        If t < 2.5F / 2.75F Then
            t -= 2.25F / 2.75F
            Return k * t * t + 0.9375F
        End If
        t -= 2.625F / 2.75F
        Return k * t * t + 0.984375F
    End Function
End Class

''' <summary>
''' A storyboard being played. Each frame every animation writes its value through its property
''' path with this timeline as the change source. Once no animation runs or holds, the timeline
''' goes inactive and the properties show their static values again.
''' </summary>
Public Class GraphicsTimeline
    Implements IChangeSource

    Private m_Animations As New List(Of GraphicsAnimation)
    Private m_References As New List(Of GraphicsPropertyReferenceImpl)
    Private m_Composition As GraphicsCompositionBase
    Private WithEvents m_Clock As GraphicsClock
    Private m_Active As Boolean = False

    Public Event ActiveChanged(sender As Object, e As EventArgs) Implements IChangeSource.ActiveChanged

    Public Sub New(c As GraphicsCompositionBase)
        m_Composition = c
    End Sub

    Public ReadOnly Property Animations As List(Of GraphicsAnimation)
        Get
            Return m_Animations
        End Get
    End Property

    Public ReadOnly Property IsActive As Boolean Implements IChangeSource.IsActive
        Get
            Return m_Active
        End Get
    End Property

    ''' <summary>
    ''' True once every animation has ended or holds.
    ''' </summary>
    Public ReadOnly Property StoppedOrHolding As Boolean
        Get
            Return Not m_Active OrElse m_Animations.All(Function(a) a.Done)
        End Get
    End Property

    ''' <summary>
    ''' Adds the builder's animations for o, each bound to its property path on o.
    ''' </summary>
    Friend Sub Build(b As GraphicsAnimationBuilder, e As GraphicsEventType, o As GraphicsObject)
        Dim n As Integer = m_Animations.Count
        b.Build(Me, e, o)
        For i As Integer = n To m_Animations.Count - 1
            Dim r As New GraphicsPropertyReferenceImpl(o.OwnerComposition)
            r.Object = o.Name
            r.Property = m_Animations(i).Property
            m_References.Add(r)
        Next
    End Sub

    Friend Sub Start()
        m_Active = True
        For i As Integer = 0 To m_Animations.Count - 1
            Write(i, m_Animations(i).StartValue())
        Next
        m_Clock = m_Composition.GetClock()
    End Sub

    Private Sub Write(i As Integer, v As Object)
        Dim p As GraphicsProperty = m_References(i).CurrentProperty
        If p IsNot Nothing AndAlso v IsNot Nothing Then p.SetValue(v, Me)
    End Sub

    Private Sub m_Clock_FrameTick(sender As Object, e As EventArgs) Handles m_Clock.FrameTick
        For i As Integer = 0 To m_Animations.Count - 1
            Dim p As GraphicsProperty = m_References(i).CurrentProperty
            If p IsNot Nothing Then Write(i, m_Animations(i).NextValue(p.Value))
        Next
        If m_Animations.All(Function(a) a.Done AndAlso Not a.Holding) Then [Stop]()
    End Sub

    ''' <summary>
    ''' Goes inactive and leaves the clock, so the properties show their static values again.
    ''' </summary>
    Friend Sub [Stop]()
        If Not m_Active Then Return
        m_Clock = Nothing
        m_Active = False
        RaiseEvent ActiveChanged(Me, EventArgs.Empty)
    End Sub
End Class

''' <summary>
''' A builder attached to an object for an event.
''' </summary>
Public Class GraphicsEventItem
    Public EventType As GraphicsEventType
    Public Builder As GraphicsAnimationBuilder

    Public Sub New(e As GraphicsEventType, b As GraphicsAnimationBuilder)
        EventType = e
        Builder = b
    End Sub
End Class

''' <summary>
''' Builds fixed transitions, each adding one or two animations for a graphics object to a timeline.
''' DirectionBuilder registers a "Direction" property that defaults to Left and reads and writes it
''' through the property store. Expand and Fly use that direction to pick their start values, while
''' Fade has no direction. Each BuildInternal takes the object's static property values as the
''' resting end of an animation and sets From to a collapsed, offstage or transparent value. When
''' GetReverse is true for the event, the animation is reversed and held afterwards; otherwise it is
''' held before it starts.
''' </summary>
Public MustInherit Class DirectionBuilder
    Inherits GraphicsAnimationBuilder
    Public Const DIRECTION_PROPERTY As String = "Direction"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Registering the property here is what lets the Direction getter and setter find it,
        ' since GetProperty returns Nothing for a name that was never added. Because Left is the
        ' default, ToXML leaves the direction out unless it was changed.
        AddProperty(DIRECTION_PROPERTY, GraphicsDirection.Left)
    End Sub

    Public Property Direction() As GraphicsDirection
        Get
            Return GetProperty(DIRECTION_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsDirection)
            GetProperty(DIRECTION_PROPERTY).Value = value
        End Set
    End Property
End Class

<GraphicsAnimationBuilderXML("Expand", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class ExpandTransition
    Inherits DirectionBuilder
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim a As GraphicsAnimation = CreateAnimation()
        Dim pSize As GraphicsProperty = o.GetProperty("Dimensions")
        Dim size As GraphicsVector = CType(pSize.StaticValue, GraphicsVector)
        Dim location As GraphicsVector
        Dim value As GraphicsVector = GraphicsVector.Zero
        Dim pLoc As GraphicsProperty

        a.Property = pSize.Name
        ' Top or Bottom collapses only the height to zero, and Left or Right collapses only the
        ' width. Any other direction leaves value at Zero, so both axes grow. For example, size
        ' (100, 40) with Left gives From (0, 40).
        Select Case Me.Direction
            Case GraphicsDirection.Top, GraphicsDirection.Bottom
                value = size
                value.Y = 0
            Case GraphicsDirection.Left, GraphicsDirection.Right
                value = size
                value.X = 0
        End Select

        a.From = value
        a.To = size

        If Me.GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If

        t.Animations.Add(a)

        pLoc = o.GetProperty("Location")
        location = CType(pLoc.StaticValue, GraphicsVector)
        value = location

        a = CreateAnimation()
        a.Property = pLoc.Name
        ' The size grows from the top-left corner, so to grow from another edge the location
        ' starts at that far edge and moves back. For example, location (10, 20) and size (100,
        ' 40) with Bottom start at (10, 60), and with Center start at (60, 40). Top, Left and
        ' TopLeft keep the location fixed.
        Select Case Me.Direction
            Case GraphicsDirection.BottomLeft, GraphicsDirection.Bottom
                value.Y = location.Y + size.Y
            Case GraphicsDirection.TopRight, GraphicsDirection.Right
                value.X = location.X + size.X
            Case GraphicsDirection.BottomRight
                value.X = location.X + size.X
                value.Y = location.Y + size.Y
            Case GraphicsDirection.Center
                value.X = location.X + size.X / 2
                value.Y = location.Y + size.Y / 2
        End Select
        a.From = value
        a.To = location
        If Me.GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)

    End Sub
End Class

<GraphicsAnimationBuilderXML("Fade", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class FadeTransition
    Inherits GraphicsAnimationBuilder
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim a As GraphicsAnimation = CreateAnimation()
        Dim pOpacity As GraphicsProperty = o.GetProperty("Opacity")

        a.Property = pOpacity.Name
        ' Opacity runs from 0 to the stored opacity, so a reversed build ends fully transparent.
        a.From = 0
        a.To = pOpacity.StaticValue
        If Me.GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If

        t.Animations.Add(a)
    End Sub
End Class

<GraphicsAnimationBuilderXML("Fly", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class FlyTransition
    Inherits DirectionBuilder
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim a As GraphicsAnimation = CreateAnimation()
        Dim pLoc As GraphicsProperty = o.GetProperty("Location")
        Dim location As GraphicsVector = CType(pLoc.StaticValue, GraphicsVector)
        Dim value As GraphicsVector = location
        Dim compositionSize As GraphicsSize = o.OwnerComposition.Size
        Dim size As GraphicsRectangleF = o.DisplayBounds
        Dim offset As GraphicsRectangleF = o.DisplayOffset

        a.Property = pLoc.Name

        'Vertical Offset
        Select Case Me.Direction
            Case GraphicsDirection.Top, GraphicsDirection.TopLeft, GraphicsDirection.TopRight
                value.Y = -size.Height - offset.Y
            Case GraphicsDirection.Bottom, GraphicsDirection.BottomLeft, GraphicsDirection.BottomRight
                value.Y = compositionSize.Height - offset.Y
        End Select

        'Horizontal offset
        Select Case Me.Direction
            Case GraphicsDirection.BottomLeft, GraphicsDirection.TopLeft, GraphicsDirection.Left
                value.X = -size.Width - offset.X
            Case GraphicsDirection.BottomRight, GraphicsDirection.TopRight, GraphicsDirection.Right
                value.X = compositionSize.Width - offset.X
        End Select

        a.To = location
        a.From = value
        If Me.GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)

    End Sub

End Class

''' <summary>
''' Base for editor parts drawn over a composition: Compose places them, Render draws them.
''' </summary>
Public MustInherit Class GraphicsEditorBase
    Inherits GraphicsBase

    Protected m_Composition As GraphicsCompositionRenderBase

    Public Sub New(c As GraphicsCompositionRenderBase)
        m_Composition = c
    End Sub

    Public MustOverride Sub Compose(ctx As GraphicsContext)
    Public MustOverride Sub Render(ctx As GraphicsContext)
End Class

''' <summary>
''' A snap: Src is a point of the object, Dst the target, Adjustment the move that brings one onto
''' the other along the snapped axis.
''' </summary>
Public Structure GraphicsAlignSet
    Private m_Src As GraphicsVector2
    Private m_Dst As GraphicsVector2
    Private m_Adjustment As GraphicsVector2

    Public Sub New(src As GraphicsVector2, dst As GraphicsVector2, adjustment As GraphicsVector2)
        m_Src = src
        m_Dst = dst
        m_Adjustment = adjustment
    End Sub

    Public Shared ReadOnly Zero As New GraphicsAlignSet(GraphicsVector2.Zero, GraphicsVector2.Zero, GraphicsVector2.Zero)

    Public ReadOnly Property Src As GraphicsVector2
        Get
            Return m_Src
        End Get
    End Property

    Public ReadOnly Property Dst As GraphicsVector2
        Get
            Return m_Dst
        End Get
    End Property

    Public ReadOnly Property Adjustment As GraphicsVector2
        Get
            Return m_Adjustment
        End Get
    End Property

    Public Shared Operator =(a As GraphicsAlignSet, b As GraphicsAlignSet) As Boolean
        Return a.Src = b.Src AndAlso a.Dst = b.Dst AndAlso a.Adjustment = b.Adjustment
    End Operator

    Public Shared Operator <>(a As GraphicsAlignSet, b As GraphicsAlignSet) As Boolean
        Return Not a = b
    End Operator
End Structure

''' <summary>
''' Edits a composition: its undo stack, the chrome item around the edited object and the snapping
''' of edges to alignment guides.
''' </summary>
Public Class GraphicsEditor
    Inherits GraphicsBase

    ''' <summary>
    ''' Edges snap to guides while this is on.
    ''' </summary>
    Public Shared AlignLock As Boolean = True
    Private Const ALIGN_DISTANCE As Single = 5

    Private m_Composition As GraphicsCompositionRenderBase
    Private m_Undo As GraphicsEditorUndo
    Private m_Item As GraphicsEditorItem

    Public Sub New(c As GraphicsCompositionRenderBase, ui As GraphicsUserInterface)
        m_Composition = c
        m_Undo = New GraphicsEditorUndo(ui)
        m_Item = New GraphicsEditorItem(c, Me, m_Undo, ui)
        AddDisp(m_Item)
    End Sub

    Public ReadOnly Property Undo As GraphicsEditorUndo
        Get
            Return m_Undo
        End Get
    End Property

    Public ReadOnly Property Item As GraphicsEditorItem
        Get
            Return m_Item
        End Get
    End Property

    ''' <summary>
    ''' The composition's edges and centre, and the edges and centres of its objects other than
    ''' objs.
    ''' </summary>
    Public Function CreateAlignmentDstPoints(objs As GraphicsObject()) As GraphicsVector2()
        Dim l As New List(Of GraphicsVector2) From {GraphicsVector2.Zero, New GraphicsVector2(m_Composition.Width / 2, m_Composition.Height / 2), New GraphicsVector2(m_Composition.Width, m_Composition.Height)}
        For Each o As GraphicsObject In m_Composition.Objects()
            If objs.Contains(o) Then Continue For
            Dim b As GraphicsCubeF = o.GetEditBounds
            l.Add(New GraphicsVector2(b.X, b.Y))
            l.Add(New GraphicsVector2(b.X + b.Width / 2, b.Y + b.Height / 2))
            l.Add(New GraphicsVector2(b.Right, b.Bottom))
        Next
        Return l.ToArray()
    End Function

    ''' <summary>
    ''' The nearest target within 5 of one of the edges on one axis, or Zero.
    ''' </summary>
    Private Shared Function FindMatch(edges As List(Of Single), dst As GraphicsVector2(), xAxis As Boolean, b As GraphicsCubeF) As GraphicsAlignSet
        Dim r As GraphicsAlignSet = GraphicsAlignSet.Zero
        Dim best As Single = Single.MaxValue
        For Each e As Single In edges
            For Each d As GraphicsVector2 In dst
                Dim dist As Single = If(xAxis, d.X, d.Y) - e
                If Math.Abs(dist) <= ALIGN_DISTANCE AndAlso Math.Abs(dist) < best Then
                    best = Math.Abs(dist)
                    If xAxis Then
                        r = New GraphicsAlignSet(New GraphicsVector2(e, b.Y), d, New GraphicsVector2(dist, 0))
                    Else
                        r = New GraphicsAlignSet(New GraphicsVector2(b.X, e), d, New GraphicsVector2(0, dist))
                    End If
                End If
            Next
        Next
        Return r
    End Function

    ''' <summary>
    ''' Snaps the edges that mode m moves (all edges and the centre for Location) to the nearest
    ''' target within 5 on each axis, through the item; with no target the guides are turned off.
    ''' </summary>
    Public Sub ConfigureAlignment(objs As GraphicsObject(), dst As GraphicsVector2(), m As GraphicsAlignmentMode)
        Dim b As GraphicsCubeF = objs(0).GetEditBounds
        Dim n As String = m.ToString()
        Dim all As Boolean = m = GraphicsAlignmentMode.Location
        Dim xs As New List(Of Single)
        Dim ys As New List(Of Single)
        If all OrElse n.Contains("Left") Then xs.Add(b.X)
        If all OrElse n.Contains("Right") Then xs.Add(b.Right)
        If all OrElse n.StartsWith("Top") Then ys.Add(b.Y)
        If all OrElse n.StartsWith("Bottom") Then ys.Add(b.Bottom)
        If all Then
            xs.Add(b.X + b.Width / 2)
            ys.Add(b.Y + b.Height / 2)
        End If
        Dim mx As GraphicsAlignSet = FindMatch(xs, dst, True, b)
        Dim my As GraphicsAlignSet = FindMatch(ys, dst, False, b)
        m_Item.ConfigureAlignment(mx <> GraphicsAlignSet.Zero OrElse my <> GraphicsAlignSet.Zero, m, mx, my)
    End Sub
End Class

' An editing overlay for one selected object: a dashed outline, a name label, a rotate handle,
' eight resize notches and two green alignment guide lines, all registered with AddDisp. The host
' forwards pointer input to MouseDown, MouseMove and MouseUp. MouseDown picks a notch resize, a
' rotation or plain object input, in that order, and opens an undo change set. MouseMove applies
' the resize or rotation, may snap through the editor's alignment, and notifies the user
' interface. MouseUp commits the set. Compose places the notches, label and handle from the
' object's edit bounds; hit tests and Render use those positions, so Compose must run first.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Public Class GraphicsEditorItem
    Inherits GraphicsEditorBase

    ''' <summary>
    ''' One resize handle. Compose places Index 0 to 7 at top-left, top, top-right, left, right,
    ''' bottom-left, bottom and bottom-right, and MouseMove uses the same Index to choose which
    ''' edges a drag moves.
    ''' </summary>
    Private Class EditNotch
        Public Rectangle As GraphicsObject
        Public Cursor As GraphicsCursor
        Public Index As Integer

        Public Sub New(i As Integer)
            Index = i
        End Sub

    End Class

    Private m_Object As GraphicsObject
    Private m_Outline As RectangleObject

    ''' <summary>
    ''' The upper bound is 7, so the array holds eight notches.
    ''' </summary>
    Private m_Notches(7) As EditNotch
    Private Const NOTCH_WIDTH As Integer = 16

    ''' <summary>
    ''' Also used as the label's horizontal offset from the outline's left edge, not only as its
    ''' height.
    ''' </summary>
    Private Const LABEL_HEIGHT As Integer = 30
    Private Const LABEL_WIDTH As Integer = 200
    Private Const LABEL_FONT_SIZE As Integer = 28
    Private Const LABEL_FONT_SIZE_SMALL As Integer = 20

    'Dragging
    Private m_Drag As New GraphicsDrag
    Private m_DragNotch As EditNotch
    ''' <summary>
    ''' Width divided by height, taken once when a notch drag starts, so shift-resizes keep the
    ''' proportions from the start of the drag.
    ''' </summary>
    Private m_DragAspectRatio As Single

    'Edit undo manager
    Private m_Undo As GraphicsEditorUndo

    'Edit mode
    Private m_EditMode As Boolean

    'User interface for cursors
    Private m_UserInterface As GraphicsUserInterface

    'Name label
    Private m_Label As RectangleObject
    Private m_LabelText As TextObject

    'Alignment rectangles
    Private m_Alignment(1) As RectangleObject
    ''' <summary>
    ''' Sum of snap adjustments applied since the current snap began; ConfigureAlignment releases
    ''' the snap once either axis passes 5.
    ''' </summary>
    Private m_AlignmentTotalAdjustment As GraphicsVector2
    Private m_AlignmentEnabled As Boolean = False
    ''' <summary>
    ''' Destination points the editor builds once at drag start and gets back on every move for
    ''' realignment.
    ''' </summary>
    Private m_AlignmentDst() As GraphicsVector2

    'Rotation image
    Private m_Rotate As ImageObject
    ''' <summary>
    ''' Kept separate from m_Drag so MouseMove and MouseUp can tell a rotation from a resize.
    ''' </summary>
    Private m_RotateDrag As New GraphicsDrag

    'Scratch
    Private m_Editor As GraphicsEditor

    Public Sub New(c As GraphicsCompositionRenderBase, e As GraphicsEditor, u As GraphicsEditorUndo, ui As GraphicsUserInterface)
        MyBase.New(c)

        m_Editor = e
        m_UserInterface = ui
        m_Undo = u

        'Create outline
        m_Outline = New RectangleObject(c)
        m_Outline.Fill.Color = ColorF.Transparent
        m_Outline.StrokeBrush.Color = ColorF.White
        m_Outline.StrokeStyle.DashStyle = GraphicsDashStyle.Dash
        m_Outline.StrokeThickness = 2
        AddDisp(m_Outline)

        'Create alignment objects
        For i As Integer = 0 To 1
            m_Alignment(i) = New RectangleObject(c)
            m_Alignment(i).Fill.Color = ColorF.Green
            m_Alignment(i).Visible = False
            AddDisp(m_Alignment(i))
        Next i

        'Create notches
        For i As Integer = 0 To m_Notches.Length - 1
            m_Notches(i) = CreateNotch(i)
            AddDisp(m_Notches(i).Rectangle)
        Next i

        'Create label
        m_Label = New RectangleObject(c)
        m_Label.Fill.Color = ColorF.DarkGreen
        AddDisp(m_Label)

        'Create text
        m_LabelText = New TextObject(c)
        m_LabelText.Fill.Color = ColorF.White
        m_LabelText.VerticalAlign = GraphicsVerticalAlign.Center
        m_LabelText.TextAlign = GraphicsTextAlign.Center
        AddDisp(m_LabelText)

        'Create rotate handle
        m_Rotate = New ImageObject(c)
        m_Rotate.Dimensions = New GraphicsVector(32, 32, 0)
        m_Rotate.Bitmap.Source = "resource:rotate32"
        AddDisp(m_Rotate)

    End Sub

    Private Function CreateNotch(i As Integer) As EditNotch
        Dim n As New EditNotch(i)

        'Create notch rectangle
        Dim r As New RectangleObject(Me.m_Composition)
        r.Width = NOTCH_WIDTH
        r.Height = NOTCH_WIDTH
        r.Fill.Type = GraphicsBrushType.Color
        r.Fill.Color = ColorF.White
        r.StrokeBrush.Type = GraphicsBrushType.Color
        r.StrokeBrush.Color = ColorF.DarkGray
        r.StrokeThickness = 2
        n.Rectangle = r
        AddDisp(r)

        'Return notch
        Return n
    End Function

    ''' <summary>
    ''' Layers get a thicker dark green outline and no rotate handle; all other objects get a white
    ''' outline, a blue label and a visible handle.
    ''' </summary>
    Public Property EditingObject As GraphicsObject
        Get
            Return m_Object
        End Get
        Set(value As GraphicsObject)
            ' EndEdit is called only when the value is cleared to Nothing, and it is called on the
            ' object being left.
            If value Is Nothing AndAlso m_Object IsNot Nothing Then
                m_Object.EndEdit()
            End If
            ' Assigning the same object again returns here, so styles are not reapplied.
            If value Is m_Object Then Return
            m_Object = value
            If m_Object Is Nothing Then Return

            If TypeOf (m_Object) Is LayerObject Then
                m_Outline.StrokeBrush.Color = ColorF.DarkGreen
                m_Outline.StrokeThickness = 3
                m_Label.Fill.Color = ColorF.DarkGreen
                m_Rotate.Visible = False
            Else
                m_Outline.StrokeBrush.Color = ColorF.White
                m_Outline.StrokeThickness = 2
                m_Label.Fill.Color = ColorF.DarkBlue
                m_Rotate.Visible = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the label bounds set by the last Compose.
    ''' </summary>
    Public Function LabelHitTest(v As GraphicsVector2) As Boolean
        Return m_Label.HitTest(v)
    End Function

    Public Function NotchHitTest(v As GraphicsVector2) As Boolean
        Return (HitNotch(v) IsNot Nothing)
    End Function

    ''' <summary>
    ''' Only positions are set here; Render sets the outline size and the label size and text each
    ''' frame.
    ''' </summary>
    Public Overrides Sub Compose(ctx As GraphicsContext)
        Dim obj As GraphicsObject = m_Object
        If obj Is Nothing Then Return

        'Get bounds
        Dim b As GraphicsCubeF = obj.GetEditBounds
        ' pt takes the edit bounds' location with Z forced to 0, so overlay parts sit on the 2D
        ' plane.
        Dim pt As GraphicsVector = b.Location
        pt.Z = 0

        'Compose outline
        m_Outline.Location = pt
        m_Outline.Compose(ctx)

        'Get composition size
        Dim sz As GraphicsSize = m_Composition.Size

        'Compose label
        If obj.Y <= LABEL_HEIGHT Then
            'Inside
            m_Label.Location = New GraphicsVector(pt.X + LABEL_HEIGHT, pt.Y, 0)
        Else
            'Outside
            m_Label.Location = New GraphicsVector(pt.X + LABEL_HEIGHT, pt.Y - LABEL_HEIGHT, 0)
        End If

        'Configure text
        m_LabelText.Location = m_Label.Location

        'Compose 
        m_Label.Compose(ctx)
        m_LabelText.Compose(ctx)

        'Compose rotate
        m_Rotate.Location = New GraphicsVector(pt.X + LABEL_HEIGHT + LABEL_WIDTH + 8, pt.Y - 50, 0)
        m_Rotate.Compose(ctx)

        'Compose notches
        If b.X <= 0 Or b.Y <= 0 Or b.Right >= sz.Width Or b.Bottom >= sz.Height Then
            'Compose in
            m_Notches(0).Rectangle.Location = New GraphicsVector(pt.X, pt.Y, 0)
            ' \ binds tighter than -, so this is Width/2 - 8, which centres the notch on the edge.
            ' Example: X=50 and Width=100 give 50+50-8=92, a notch from 92 to 108 centred on 100.
            m_Notches(1).Rectangle.Location = New GraphicsVector(pt.X + (b.Width / 2) - NOTCH_WIDTH \ 2, pt.Y, 0)
            m_Notches(2).Rectangle.Location = New GraphicsVector(pt.X + b.Width - NOTCH_WIDTH, pt.Y, 0)
            m_Notches(3).Rectangle.Location = New GraphicsVector(pt.X, b.Location.Y + (b.Height / 2) - NOTCH_WIDTH \ 2, 0)
            m_Notches(4).Rectangle.Location = New GraphicsVector(pt.X + b.Width - NOTCH_WIDTH, b.Location.Y + (b.Height / 2) - NOTCH_WIDTH \ 2, 0)
            m_Notches(5).Rectangle.Location = New GraphicsVector(pt.X, pt.Y + b.Height - NOTCH_WIDTH, 0)
            m_Notches(6).Rectangle.Location = New GraphicsVector(pt.X + (b.Width / 2) - NOTCH_WIDTH \ 2, pt.Y + b.Height - NOTCH_WIDTH, 0)
            m_Notches(7).Rectangle.Location = New GraphicsVector(pt.X + b.Width - NOTCH_WIDTH, pt.Y + b.Height - NOTCH_WIDTH, 0)
        Else
            'Compose out
            m_Notches(0).Rectangle.Location = New GraphicsVector(pt.X - NOTCH_WIDTH, pt.Y - NOTCH_WIDTH, 0)
            m_Notches(1).Rectangle.Location = New GraphicsVector(pt.X + (b.Width / 2) - NOTCH_WIDTH \ 2, pt.Y - NOTCH_WIDTH, 0)
            m_Notches(2).Rectangle.Location = New GraphicsVector(pt.X + b.Width, pt.Y - NOTCH_WIDTH, 0)
            m_Notches(3).Rectangle.Location = New GraphicsVector(pt.X - NOTCH_WIDTH, b.Location.Y + (b.Height / 2) - NOTCH_WIDTH \ 2, 0)
            m_Notches(4).Rectangle.Location = New GraphicsVector(pt.X + b.Width, b.Location.Y + (b.Height / 2) - NOTCH_WIDTH \ 2, 0)
            m_Notches(5).Rectangle.Location = New GraphicsVector(pt.X - NOTCH_WIDTH, pt.Y + b.Height, 0)
            m_Notches(6).Rectangle.Location = New GraphicsVector(pt.X + (b.Width / 2) - NOTCH_WIDTH \ 2, pt.Y + b.Height, 0)
            m_Notches(7).Rectangle.Location = New GraphicsVector(pt.X + b.Width, pt.Y + b.Height, 0)
        End If

        'Configure cursors
        m_Notches(0).Cursor = GraphicsCursor.SizeNWSE
        m_Notches(1).Cursor = GraphicsCursor.SizeNS
        m_Notches(2).Cursor = GraphicsCursor.SizeNESW
        m_Notches(3).Cursor = GraphicsCursor.SizeWE
        m_Notches(4).Cursor = GraphicsCursor.SizeWE
        m_Notches(5).Cursor = GraphicsCursor.SizeNESW
        m_Notches(6).Cursor = GraphicsCursor.SizeNS
        m_Notches(7).Cursor = GraphicsCursor.SizeNWSE

        'Compose notches
        For Each n As EditNotch In m_Notches
            n.Rectangle.Compose(ctx)
        Next n

        'Compose alignment objects
        If m_Alignment(0).Visible Then m_Alignment(0).Compose(ctx)
        If m_Alignment(1).Visible Then m_Alignment(1).Compose(ctx)
    End Sub

    ''' <summary>
    ''' Tests the notches in index order, so when they overlap on a small object the lowest index
    ''' wins. Returns Nothing when no notch holds the point.
    ''' </summary>
    Private Function HitNotch(p As GraphicsVector2) As EditNotch
        For Each n As EditNotch In m_Notches
            If n.Rectangle.Bounds.Contains(p) Then Return n
        Next n
        Return Nothing
    End Function

    ''' <summary>
    ''' The handle is hidden for layers, so a layer's rotate handle is never hit.
    ''' </summary>
    Private Function HitRotate(p As GraphicsVector2) As Boolean
        If m_Rotate.Visible AndAlso m_Rotate.Bounds.Contains(p) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Expects EditingObject to be set, since each branch that matches reads m_Object. Returns True
    ''' when the overlay or the object took the press.
    ''' </summary>
    Public Function MouseDown(p As GraphicsVector2) As Boolean
        Dim n As EditNotch = HitNotch(p)
        If n IsNot Nothing Then
            'Start drag
            m_DragNotch = n
            ' Captured before any change, so shift-resizes during this drag keep the starting
            ' proportions.
            m_DragAspectRatio = m_Object.Width / m_Object.Height

            m_Drag.Begin(p, False)

            'Start undo
            m_Undo.Begin("Resize")
            ' Location and Dimensions are recorded before the first move, so undoing the resize
            ' restores both.
            m_Undo.Add(m_Object, "Location")
            m_Undo.Add(m_Object, "Dimensions")

            ' For a layer, every child's Location and Dimensions go into the same change set, so
            ' one undo restores them with the layer.
            If TypeOf (m_Object) Is LayerObject Then
                'Add sub-object changes
                Dim o() As GraphicsObject = DirectCast(m_Object, LayerObject).Composition.Objects
                For Each obj As GraphicsObject In o
                    m_Undo.Add(obj, "Location")
                    m_Undo.Add(obj, "Dimensions")
                Next obj
            End If

            'Build alignment list
            m_AlignmentDst = m_Editor.CreateAlignmentDstPoints(New GraphicsObject() {m_Object})

            Return True
        ElseIf HitRotate(p) Then
            'Start rotate
            m_RotateDrag.Begin(p, False)

            'Start undo
            m_Undo.Begin("Rotate")
            ' A rotation records only the rotation, so undo leaves size and location alone.
            m_Undo.Add(m_Object, "Transform.Rotate")

            Return True
        ElseIf m_Object.Editing AndAlso m_Object.InputSupport AndAlso m_Object.HitTest(p) Then
            m_Object.MouseDown(p)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A rotate drag is checked first. If it yields a zero offset, control falls through to the
    ''' resize or hover handling below.
    ''' </summary>
    Public Function MouseMove(p As GraphicsVector2, shiftKey As Boolean) As Boolean
        'Get pending drag
        If m_RotateDrag.Dragging Then
            Dim f As GraphicsVector2 = m_RotateDrag.Move(p)
            If f <> GraphicsVector2.Zero Then
                Dim v As GraphicsVector = m_Object.Transform.Rotate

                ' One pixel of movement on the axis that moved more gives one degree. Example:
                ' f=(3,-7) gives roll=-7, so the angle grows by 7 degrees.
                Dim roll As Single = f.X
                If Math.Abs(f.Y) > Math.Abs(f.X) Then roll = f.Y
                Dim d As Single = GraphicsHelper.RadiansToDegrees(v.Z)
                d -= roll
                ' Shift snaps to the nearest multiple of 45. Example: 100/45 rounds to 2, giving
                ' 90. The result is then rounded to whole degrees.
                If shiftKey Then d = CSng(Math.Round(d / 45, 0)) * 45
                d = CSng(Math.Round(d, 0))
                v.Z = GraphicsHelper.DegreesToRadians(d)

                m_Object.Transform.Rotate = v
                m_UserInterface.OnObjectsEdited()

                Return True
            End If
        End If

        If m_Drag.Dragging Then
            'Get bounds
            Dim f As GraphicsVector2 = m_Drag.Move(p)
            If f <> GraphicsVector2.Zero Then
                ' Bounds are read fresh on each move, and the drag offset is applied to them.
                Dim b As GraphicsCubeF = m_Object.GetEditBounds

                'See which notch we are talking about
                Dim sz As GraphicsVector = b.Dimensions
                Dim loc As GraphicsVector = b.Location
                Dim alignMode As GraphicsAlignmentMode = GraphicsAlignmentMode.None
                Select Case m_DragNotch.Index
                    ' Top-left moves the location by the offset and shrinks the size by the same
                    ' amount, so the bottom-right corner stays put.
                    Case 0 'tl
                        loc.X += f.X
                        loc.Y += f.Y
                        sz.X -= f.X
                        sz.Y -= f.Y
                        If shiftKey Then
                            'aspect
                            Dim d As Single = (sz.Y * m_DragAspectRatio) - sz.X
                            sz.X += d
                            loc.X -= d
                        End If
                        alignMode = GraphicsAlignmentMode.TopLeftSize
                    Case 1 't
                        loc.Y += f.Y
                        sz.Y -= f.Y
                        alignMode = GraphicsAlignmentMode.TopSize
                    ' Top-right: the top edge moves with f.Y and the right edge with f.X. With
                    ' shift, the width follows the new height and the left edge stays fixed.
                    Case 2
                        loc.Y += f.Y
                        sz.Y -= f.Y
                        sz.X += f.X
                        If shiftKey Then
                            'aspect
                            sz.X = sz.Y * m_DragAspectRatio
                        End If
                        alignMode = GraphicsAlignmentMode.TopRightSize
                    ' Left edge only: the location shifts and the width shrinks by the same X
                    ' offset.
                    Case 3
                        loc.X += f.X
                        sz.X -= f.X
                        alignMode = GraphicsAlignmentMode.LeftSize
                    Case 4
                        sz.X += f.X
                        alignMode = GraphicsAlignmentMode.RightSize
                    ' Bottom-left: the left edge moves as in case 3 and the bottom edge grows with
                    ' f.Y. With shift, the width is corrected by shifting the left edge, so the
                    ' right edge stays fixed.
                    Case 5
                        loc.X += f.X
                        sz.X -= f.X
                        sz.Y += f.Y
                        If shiftKey Then
                            'aspect
                            Dim d As Single = (sz.Y * m_DragAspectRatio) - sz.X
                            sz.X += d
                            loc.X -= d
                        End If
                        alignMode = GraphicsAlignmentMode.BottomLeftSize
                    ' The bottom and right cases change only size, so the top-left corner stays
                    ' fixed.
                    Case 6
                        sz.Y += f.Y
                        alignMode = GraphicsAlignmentMode.BottomSize
                    Case 7
                        sz.X += f.X
                        sz.Y += f.Y
                        If shiftKey Then
                            'aspect
                            sz.X = sz.Y * m_DragAspectRatio
                        End If
                        alignMode = GraphicsAlignmentMode.BottomRightSize
                End Select

                'Resize
                sz.Min(GraphicsVector.One2D)
                m_Object.EditResize(New GraphicsCubeF(loc, sz))

                'Re-align
                If GraphicsEditor.AlignLock Then
                    m_Editor.ConfigureAlignment(New GraphicsObject() {m_Object}, m_AlignmentDst, alignMode)
                End If

                m_UserInterface.OnObjectsEdited()

            End If

            'Configure cursor
            m_UserInterface.SetCursor(m_DragNotch.Cursor)

            'Hit
            Return True
        Else
            'Check for notch hit test
            Dim n As EditNotch = HitNotch(p)
            If n IsNot Nothing Then
                'Configure cursor and change
                m_UserInterface.SetCursor(n.Cursor)

                Return True
            ElseIf m_Object.Editing AndAlso m_Object.InputSupport AndAlso m_Object.HitTest(p) Then
                'Check for object hit test
                m_Object.MouseMove(p)
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' The resize drag takes precedence over the rotate drag. Commit(False) drops a change set that
    ''' recorded no change.
    ''' </summary>
    Public Function MouseUp() As Boolean
        If m_Drag.Dragging Then
            'End drag
            If m_Drag.[End]() Then
                'Commit
                m_Undo.Commit(False)
            End If
            Return True
        ElseIf m_RotateDrag.Dragging Then
            'End drag
            If m_RotateDrag.[End]() Then
                'Commit
                m_Undo.Commit(False)
            End If
            Return True
        Else
            'Forward
            If m_Object.Editing AndAlso m_Object.InputSupport Then
                m_Object.MouseUp()
            End If

            'Disable alignment
            ConfigureAlignment(False, GraphicsAlignmentMode.None, Nothing, Nothing)

            Return False
        End If
    End Function

    ''' <summary>
    ''' The outline takes both location and size from the current edit bounds here. Notches and
    ''' handle draw where the last Compose placed them.
    ''' </summary>
    Public Overrides Sub Render(ctx As GraphicsContext)
        Dim obj As GraphicsObject = m_Object
        If obj Is Nothing Then Return

        'Configure outline
        Dim b As GraphicsCubeF = obj.GetEditBounds
        m_Outline.Dimensions = b.Dimensions
        m_Outline.Location = b.Location

        'Render outline
        m_Outline.Render(ctx)

        'Render label
        m_Label.Dimensions = New GraphicsVector(LABEL_WIDTH, LABEL_HEIGHT, 0)
        m_LabelText.Dimensions = m_Label.Dimensions
        m_LabelText.Text = obj.Name
        m_LabelText.WordWrapping = GraphicsWordWrapping.NoWrap
        ' Names longer than 12 characters use the smaller font so they fit the 200-wide label
        ' without wrapping.
        If obj.Name IsNot Nothing AndAlso obj.Name.Length > 12 Then
            m_LabelText.FontSize = LABEL_FONT_SIZE_SMALL
        Else
            m_LabelText.FontSize = LABEL_FONT_SIZE
        End If
        m_Label.Render(ctx)
        m_LabelText.Render(ctx)

        'Render rotate icon
        m_Rotate.Render(ctx)

        'Render notches
        For Each n As EditNotch In m_Notches
            n.Rectangle.Render(ctx)
        Next

        'Render alignment
        If m_Alignment(0).Visible Then
            ' Both guides are marked for re-render before drawing, since ConfigureAlignment can
            ' move and resize them between frames.
            m_Alignment(0).Invalidate(InvalidatedType.Render)
            m_Alignment(0).Render(ctx)
        End If
        If m_Alignment(1).Visible Then
            m_Alignment(1).Invalidate(InvalidatedType.Render)
            m_Alignment(1).Render(ctx)
        End If

    End Sub

    Private Sub DisableAlignment()
        m_AlignmentEnabled = False
        m_Alignment(0).Visible = False
        m_Alignment(1).Visible = False
    End Sub

    ''' <summary>
    ''' An X match draws a 2-unit-wide vertical line at pDst.X spanning the composition's height. A
    ''' Y match draws a 2-unit-tall horizontal line at pDst.Y spanning its width.
    ''' </summary>
    Private Sub SetAlignmentRectangle(r As RectangleObject, y As Boolean, pSrc As GraphicsVector2, pDst As GraphicsVector2)
        Dim loc As GraphicsVector = GraphicsVector.Zero
        Dim sz As GraphicsVector = GraphicsVector.Zero

        If Not y Then
            loc.X = pDst.X
            loc.Y = 0
            sz.Y = m_Composition.Height
            sz.X = 2
        Else
            loc.Y = pDst.Y
            loc.X = 0
            sz.X = m_Composition.Width
            sz.Y = 2
        End If

        r.Location = loc
        r.Dimensions = sz
        r.Visible = True

    End Sub

    ''' <summary>
    ''' Makes snaps sticky. The first enabled call applies the adjustment and starts a total; later
    ''' calls add to it. Example: +3 then +4 gives 7 &gt; 5, so the guides hide and -7 is applied,
    ''' undoing the snap until the next enabled call starts over.
    ''' </summary>
    Public Sub ConfigureAlignment(enabled As Boolean, m As GraphicsAlignmentMode, matchX As GraphicsAlignSet, matchY As GraphicsAlignSet)

        'Enable or disable
        If enabled Then
            ' X comes from the X match and Y from the Y match, so each axis snaps on its own.
            Dim adjustment As New GraphicsVector2(matchX.Adjustment.X, matchY.Adjustment.Y)

            'Check stick
            If Not m_AlignmentEnabled Then
                'Begin stick
                m_AlignmentTotalAdjustment = adjustment
            Else
                'Check
                m_AlignmentTotalAdjustment += adjustment
                If Math.Abs(m_AlignmentTotalAdjustment.X) > 5 Or Math.Abs(m_AlignmentTotalAdjustment.Y) > 5 Then
                    'Release
                    DisableAlignment()
                    AlignmentAdjust(New GraphicsVector2(-m_AlignmentTotalAdjustment.X, -m_AlignmentTotalAdjustment.Y), m)
                    Return
                End If
            End If

            'Disable alignment
            DisableAlignment()

            'Set rectangles
            If matchX <> GraphicsAlignSet.Zero Then SetAlignmentRectangle(m_Alignment(0), False, matchX.Src, matchX.Dst)
            If matchY <> GraphicsAlignSet.Zero Then SetAlignmentRectangle(m_Alignment(1), True, matchY.Src, matchY.Dst)
            ' Set only after a snap is applied, so the next call adds to the total instead of
            ' restarting it.
            m_AlignmentEnabled = True

            'Align object
            AlignmentAdjust(adjustment, m)
        Else
            'Disable alignment
            DisableAlignment()
        End If

    End Sub

    ''' <summary>
    ''' Moves only the edges named by the mode and keeps the opposite edges fixed. Example: LeftSize
    ''' with X=-4 on X=50, Width=100 gives X=46, Width=104, and the right edge stays at 150.
    ''' Location moves the whole object; modes not listed change nothing.
    ''' </summary>
    Private Sub AlignmentAdjust(adjustment As GraphicsVector2, m As GraphicsAlignmentMode)
        Select Case m
            Case GraphicsAlignmentMode.Location
                'Align location
                Dim l As GraphicsVector = m_Object.Location
                l.X += adjustment.X
                l.Y += adjustment.Y
                m_Object.SetEditLocation(l)

            Case GraphicsAlignmentMode.RightSize
                'Align right side
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Width += adjustment.X
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.BottomSize
                'Align bottom
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Height += adjustment.Y
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.LeftSize
                'Align left
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.X += adjustment.X
                b.Width -= adjustment.X
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.TopSize
                'Align top
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Y += adjustment.Y
                b.Height -= adjustment.Y
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.TopLeftSize
                'Align top left
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Y += adjustment.Y
                b.Height -= adjustment.Y
                b.X += adjustment.X
                b.Width -= adjustment.X
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.BottomLeftSize
                'Align bottom left
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Height += adjustment.Y
                b.X += adjustment.X
                b.Width -= adjustment.X
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.TopRightSize
                'Align top right
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Y += adjustment.Y
                b.Height -= adjustment.Y
                b.Width += adjustment.X
                m_Object.SetEditBounds(b)

            Case GraphicsAlignmentMode.BottomRightSize
                'Align bottom right
                Dim b As GraphicsCubeF = m_Object.GetEditBounds
                b.Height += adjustment.Y
                b.Width += adjustment.X
                m_Object.SetEditBounds(b)

        End Select
    End Sub

End Class

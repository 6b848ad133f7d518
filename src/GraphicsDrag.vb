Imports System
Imports System.Diagnostics

''' <summary>
''' Turns pointer positions into whole-pixel steps measured from the last applied position.
''' </summary>
Public Class GraphicsDrag
    Dim m_Drag As Boolean = False
    Dim m_DragLast As GraphicsVector2
    Dim m_Moved As Boolean = False

    Dim m_SW As Stopwatch
    Dim m_Wait As Integer = 0
    Const THRESHOLD_MS As Integer = 100

    Public Sub Begin(v As GraphicsVector2, wait As Boolean)
        ' A Begin during a drag is ignored, keeping the original start point.
        If m_Drag Then
            Exit Sub
        End If

        If wait Then
            ' With wait set, moves in the first 100 ms report no movement, so a click is not taken
            ' for a drag.
            m_Wait = THRESHOLD_MS
        Else
            m_Wait = 0
        End If

        m_SW = Stopwatch.StartNew()
        m_Drag = True
        m_DragLast = v
        m_Moved = False
    End Sub

    Public Function Move(v As GraphicsVector2) As GraphicsVector2
        If Not m_Drag Then
            Return Nothing
        End If

        If m_SW.ElapsedMilliseconds < m_Wait Then
            Return GraphicsVector2.Zero
        End If

        ' The last position advances by each nonzero step reported, so slow motion builds up
        ' (offsets 0.3 then 0.6 give 0 then 1) and the steps add up to the motion. Math.Round
        ' rounds halves to even, so 0.5 gives 0.
        Dim x As Single = CSng(Math.Round((v.X - m_DragLast.X), 0))
        Dim y As Single = CSng(Math.Round((v.Y - m_DragLast.Y), 0))

        If x <> 0 Or y <> 0 Then
            m_Moved = True
            m_DragLast = New GraphicsVector2(m_DragLast.X + x, m_DragLast.Y + y)
        End If

        Return New GraphicsVector2(x, y)
    End Function

    ''' <summary>
    ''' Returns whether any nonzero step was reported, so a caller can tell a click from a drag.
    ''' </summary>
    Public Function [End]() As Boolean
        If Not m_Drag Then
            Return False
        End If
        m_Drag = False
        Return m_Moved
    End Function

    Public ReadOnly Property Dragging() As Boolean
        Get
            Return m_Drag
        End Get
    End Property

End Class

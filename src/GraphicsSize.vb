''' <summary>
''' A size in whole pixels.
''' </summary>
Public Structure GraphicsSize
    Public Width As Integer
    Public Height As Integer

    Public Sub New(w As Integer, h As Integer)
        Width = w
        Height = h
    End Sub

    Public Shared ReadOnly Empty As New GraphicsSize(0, 0)

    Public Shared Operator =(a As GraphicsSize, b As GraphicsSize) As Boolean
        Return a.Width = b.Width AndAlso a.Height = b.Height
    End Operator

    Public Shared Operator <>(a As GraphicsSize, b As GraphicsSize) As Boolean
        Return Not a = b
    End Operator
End Structure

Public Structure GraphicsRectangleF
    Public X As Single
    Public Y As Single
    Public Width As Single
    Public Height As Single

    Public Sub New(x As Single, y As Single, w As Single, h As Single)
        Me.X = x
        Me.Y = y
        Width = w
        Height = h
    End Sub

    ''' <summary>
    ''' The left and top edges are inside, the right and bottom edges outside.
    ''' </summary>
    Public Function Contains(p As GraphicsVector2) As Boolean
        Return p.X >= X AndAlso p.X < X + Width AndAlso p.Y >= Y AndAlso p.Y < Y + Height
    End Function
End Structure

''' <summary>
''' A frame rate as frames per second, numerator over denominator.
''' </summary>
Public Class GraphicsRational
    Private m_Numerator As Integer
    Private m_Denominator As Integer

    Public Sub New(numerator As Integer, denominator As Integer)
        m_Numerator = numerator
        m_Denominator = denominator
    End Sub

    ''' <summary>
    ''' Frames per second: 60/1 gives 60.
    ''' </summary>
    Public Function ToSingle() As Single
        Return CSng(m_Numerator / m_Denominator)
    End Function

    ''' <summary>
    ''' One frame's length in 100 ns ticks: 25/1 gives 400,000 and 60/1 gives 166,666.
    ''' </summary>
    Public Function ToInterval() As Integer
        Return CInt(Math.Floor(TimeSpan.TicksPerSecond * m_Denominator / m_Numerator))
    End Function
End Class

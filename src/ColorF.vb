''' <summary>
''' A colour with red, green, blue and alpha channels from 0 to 1.
''' </summary>
Public Structure ColorF
    Public R As Single
    Public G As Single
    Public B As Single
    Public A As Single

    ''' <summary>
    ''' Stores the channels as given, with no clamping, so values outside 0 to 1 are kept.
    ''' </summary>
    Public Sub New(r As Single, g As Single, b As Single, a As Single)
        Me.R = r
        Me.G = g
        Me.B = b
        Me.A = a
    End Sub

    ''' <summary>
    ''' Transparent has every channel at 0, so it differs from Black only in alpha.
    ''' </summary>
    Public Shared ReadOnly Transparent As New ColorF(0, 0, 0, 0)
    Public Shared ReadOnly White As New ColorF(1, 1, 1, 1)
    Public Shared ReadOnly Black As New ColorF(0, 0, 0, 1)
    Public Shared ReadOnly Green As New ColorF(0, 1, 0, 1)
    Public Shared ReadOnly DarkGreen As New ColorF(0, 0.39F, 0, 1)
    ''' <summary>
    ''' DarkGray at 0.66 is lighter than DarkerGray at 0.25.
    ''' </summary>
    Public Shared ReadOnly DarkGray As New ColorF(0.66F, 0.66F, 0.66F, 1)
    Public Shared ReadOnly DarkBlue As New ColorF(0, 0, 0.55F, 1)
    Public Shared ReadOnly DarkerGray As New ColorF(0.25F, 0.25F, 0.25F, 1)

    ''' <summary>
    ''' Compares all four channels exactly, with no tolerance.
    ''' </summary>
    Public Shared Operator =(a As ColorF, b As ColorF) As Boolean
        Return a.R = b.R AndAlso a.G = b.G AndAlso a.B = b.B AndAlso a.A = b.A
    End Operator

    ''' <summary>
    ''' Defined as the negation of =, so the two operators always disagree.
    ''' </summary>
    Public Shared Operator <>(a As ColorF, b As ColorF) As Boolean
        Return Not a = b
    End Operator
End Structure

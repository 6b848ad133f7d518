''' <summary>
''' A point or size in three dimensions. Rotations keep radians in Z.
''' </summary>
Public Structure GraphicsVector
    ''' <summary>
    ''' Public fields of a structure, so an assignment changes the original only when made through a
    ''' variable, not through a copy.
    ''' </summary>
    Public X As Single
    Public Y As Single
    Public Z As Single

    Public Sub New(x As Single, y As Single, z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    ''' <summary>
    ''' Shared ReadOnly instances. Copy one to a variable before calling Min on it, or the call
    ''' changes only a temporary copy.
    ''' </summary>
    Public Shared ReadOnly Zero As New GraphicsVector(0, 0, 0)
    Public Shared ReadOnly One2D As New GraphicsVector(1, 1, 0)

    ''' <summary>
    ''' Raises each component to at least v's, in place: (0.5, 3, 0).Min(One2D) gives (1, 3, 0).
    ''' </summary>
    Public Sub Min(v As GraphicsVector)
        ' Changes this instance in place. On a property's return value or a ReadOnly field, it
        ' updates a copy that is then discarded.
        X = GraphicsHelper.MinSingle(X, v.X)
        Y = GraphicsHelper.MinSingle(Y, v.Y)
        Z = GraphicsHelper.MinSingle(Z, v.Z)
    End Sub

    ''' <summary>
    ''' Exact float comparison with no tolerance, so values that differ only by rounding are
    ''' unequal.
    ''' </summary>
    Public Shared Operator =(a As GraphicsVector, b As GraphicsVector) As Boolean
        Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
    End Operator

    Public Shared Operator <>(a As GraphicsVector, b As GraphicsVector) As Boolean
        Return Not a = b
    End Operator
End Structure

Public Structure GraphicsVector2
    Public X As Single
    Public Y As Single

    Public Sub New(x As Single, y As Single)
        Me.X = x
        Me.Y = y
    End Sub

    Public Shared ReadOnly Zero As New GraphicsVector2(0, 0)

    Public Shared Operator =(a As GraphicsVector2, b As GraphicsVector2) As Boolean
        Return a.X = b.X AndAlso a.Y = b.Y
    End Operator

    Public Shared Operator <>(a As GraphicsVector2, b As GraphicsVector2) As Boolean
        Return Not a = b
    End Operator

    ''' <summary>
    ''' Component-wise sum: (1, 2) + (3, 4) gives (4, 6).
    ''' </summary>
    Public Shared Operator +(a As GraphicsVector2, b As GraphicsVector2) As GraphicsVector2
        Return New GraphicsVector2(a.X + b.X, a.Y + b.Y)
    End Operator
End Structure

''' <summary>
''' A box given by its location and dimensions. Setting X or Y moves the origin and keeps the size,
''' so b.X += a : b.Width -= a keeps the right edge.
''' </summary>
Public Structure GraphicsCubeF
    ''' <summary>
    ''' X, Y, Width and Height read and write the X and Y components of these two vectors. Z is
    ''' reachable only through the read-only Location and Dimensions.
    ''' </summary>
    Private m_Location As GraphicsVector
    Private m_Dimensions As GraphicsVector

    Public Sub New(location As GraphicsVector, dimensions As GraphicsVector)
        m_Location = location
        m_Dimensions = dimensions
    End Sub

    Public ReadOnly Property Location As GraphicsVector
        Get
            Return m_Location
        End Get
    End Property

    Public ReadOnly Property Dimensions As GraphicsVector
        Get
            Return m_Dimensions
        End Get
    End Property

    Public Property X As Single
        Get
            Return m_Location.X
        End Get
        Set(value As Single)
            m_Location.X = value
        End Set
    End Property

    Public Property Y As Single
        Get
            Return m_Location.Y
        End Get
        Set(value As Single)
            m_Location.Y = value
        End Set
    End Property

    Public Property Width As Single
        Get
            Return m_Dimensions.X
        End Get
        Set(value As Single)
            m_Dimensions.X = value
        End Set
    End Property

    Public Property Height As Single
        Get
            Return m_Dimensions.Y
        End Get
        Set(value As Single)
            m_Dimensions.Y = value
        End Set
    End Property

    ''' <summary>
    ''' With location (10, 20) and dimensions (30, 40), Right is 40 and Bottom is 60.
    ''' </summary>
    Public ReadOnly Property Right As Single
        Get
            Return X + Width
        End Get
    End Property

    Public ReadOnly Property Bottom As Single
        Get
            Return Y + Height
        End Get
    End Property
End Structure

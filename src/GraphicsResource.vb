''' <summary>
''' Base for what a device makes from a settings structure.
''' </summary>
Public MustInherit Class GraphicsResource
    Inherits GraphicsBase
End Class

''' <summary>
''' A loaded or generated bitmap: its size in pixels and the file it came from, if any.
''' </summary>
Public Class GraphicsBitmapResource
    Inherits GraphicsResource

    Private m_Size As GraphicsSize
    Private m_Filename As String

    Public Sub New(size As GraphicsSize, filename As String)
        m_Size = size
        m_Filename = filename
    End Sub

    Public ReadOnly Property Size As GraphicsSize
        Get
            Return m_Size
        End Get
    End Property

    Public ReadOnly Property Filename As String
        Get
            Return m_Filename
        End Get
    End Property
End Class

''' <summary>
''' A device's vertex buffer. The shared functions describe the built-in shapes as triangle lists.
''' </summary>
Public MustInherit Class GraphicsVertexBufferResource
    Inherits GraphicsResource

    ''' <summary>
    ''' The unit square from (0,0) to (1,1) as two triangles.
    ''' </summary>
    Public Shared Function CreatePlane() As GraphicsVertexDescription
        Return FromCorners({New GraphicsVector(0, 0, 0), New GraphicsVector(1, 0, 0), New GraphicsVector(1, 1, 0), New GraphicsVector(0, 1, 0)}, {0, 1, 2, 0, 2, 3})
    End Function

    Public Shared Function CreateTriangle() As GraphicsVertexDescription
        Return FromCorners({New GraphicsVector(0.5F, 0, 0), New GraphicsVector(1, 1, 0), New GraphicsVector(0, 1, 0)}, {0, 1, 2})
    End Function

    ''' <summary>
    ''' The unit cube as twelve triangles, two for each face.
    ''' </summary>
    Public Shared Function CreateCube() As GraphicsVertexDescription
        Dim c As New List(Of GraphicsVector)
        For i As Integer = 0 To 7
            c.Add(New GraphicsVector(i And 1, (i >> 1) And 1, (i >> 2) And 1))
        Next
        Return FromCorners(c.ToArray(), {0, 1, 3, 0, 3, 2, 4, 6, 7, 4, 7, 5, 0, 4, 5, 0, 5, 1, 2, 3, 7, 2, 7, 6, 0, 2, 6, 0, 6, 4, 1, 5, 7, 1, 7, 3})
    End Function

    Private Shared Function FromCorners(c As GraphicsVector(), index As Integer()) As GraphicsVertexDescription
        Return New GraphicsVertexDescription(index.Select(Function(i) c(i)).ToArray())
    End Function
End Class

''' <summary>
''' The vertices of a triangle list, three for each triangle.
''' </summary>
Public Class GraphicsVertexDescription
    Private m_Vertices As GraphicsVector()

    Public Sub New(vertices As GraphicsVector())
        m_Vertices = vertices
    End Sub

    Public ReadOnly Property Vertices As GraphicsVector()
        Get
            Return m_Vertices
        End Get
    End Property
End Class

Public MustInherit Class GraphicsTransformResource
    Inherits GraphicsResource
End Class

Public MustInherit Class GraphicsBrushResource
    Inherits GraphicsResource
End Class

Public MustInherit Class GraphicsStrokeStyleResource
    Inherits GraphicsResource
End Class

''' <summary>
''' Text laid out by a device. Size is the laid-out width and height.
''' </summary>
Public MustInherit Class GraphicsText
    Inherits GraphicsResource

    Public MustOverride ReadOnly Property Size As GraphicsVector2
End Class

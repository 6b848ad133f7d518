''' <summary>
''' Describes the shape of a mesh and builds a matching vertex buffer on the composition's device.
''' The shape comes from a Type property in the property store. A custom vertex description, when
''' set, takes precedence over the Type property. Setting the custom description invalidates the
''' object so that its resource is built again.
''' </summary>
<GraphicsXMLAttribute("Geometry", True)> _
Public Class GraphicsGeometry
    Inherits GraphicsResourceProperties

    Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)

        AddProperty(TYPE_PROPERTY, GraphicsGeometryType.Plane)
    End Sub

    Public Property Type() As GraphicsGeometryType
        Get
            Return GetProperty(TYPE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsGeometryType)
            GetProperty(TYPE_PROPERTY).Value = value
        End Set
    End Property

    Public Const TYPE_PROPERTY As String = "Type"

    Private m_CustomVertexDescription As GraphicsVertexDescription

    ''' <summary>
    ''' A custom vertex description wins over Type. Otherwise, Cube and Triangle get their built-in
    ''' buffers, and every other value, Plane included, gets a plane.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        If Not m_CustomVertexDescription Is Nothing Then
            Return m_Composition.Device.CreateVertexBuffer(m_CustomVertexDescription)
        End If

        Select Case Type
            Case GraphicsGeometryType.Cube
                Return m_Composition.Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreateCube())
            Case GraphicsGeometryType.Triangle
                Return m_Composition.Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreateTriangle())
            Case Else
                Return m_Composition.Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreatePlane())
        End Select
    End Function

    Public Property CustomVertexDescription() As GraphicsVertexDescription
        Get
            Return m_CustomVertexDescription
        End Get
        Set(value As GraphicsVertexDescription)
            m_CustomVertexDescription = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Copies only the Type property into a new geometry in the same composition.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim r As New GraphicsGeometry(Me.m_Composition)
        r.Type = Me.Type

        Return r
    End Function

    Public Overrides Function ToString() As String
        Return Me.Type.ToString()
    End Function
End Class

''' <summary>
''' Base for shape resources; it keeps the shape properties given at construction and exposes them
''' read-only.
''' </summary>
Public MustInherit Class GraphicsShapeResource
    Inherits GraphicsResource
    Protected m_Properties As GraphicsShapeProperties
    Public Sub New(ByVal props As GraphicsShapeProperties)
        m_Properties = props
    End Sub
    Public ReadOnly Property Properties() As GraphicsShapeProperties
        Get
            Return m_Properties
        End Get
    End Property
End Class

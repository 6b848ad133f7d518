''' <summary>
''' Exposes a vector-valued property as separate X, Y and Z properties, so paths such as
''' "Location.Y" can address one component. A change to a component is written back into the parent
''' property's vector.
''' </summary>
<GraphicsXMLAttribute("Vector", True)> _
    Public Class GraphicsVectorProperties
    Inherits GraphicsProperties
    Private m_Property As GraphicsProperty
    Public Const X_PROPERTY As String = "X"
    Public Const Y_PROPERTY As String = "Y"
    Public Const Z_PROPERTY As String = "Z"
    Public Sub New(ByVal parent As GraphicsProperty)
        m_Property = parent
        AddProperty(X_PROPERTY, 0.0F)
        AddProperty(Y_PROPERTY, 0.0F)
        AddProperty(Z_PROPERTY, 0.0F)
    End Sub
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        ' Changes without a Source are ignored, so only sourced edits reach the parent.
        If e.Source IsNot Nothing Then
            ' The parent's current vector is read each time, so the other components keep their
            ' latest values. Example: the parent holds (1,2,3) and Y is set to 5, so (1,5,3) is
            ' written back.
            Dim v As GraphicsVector = CType(m_Property.Value, GraphicsVector)
            Select Case (e.Property.Name)
                Case X_PROPERTY : v.X = e.Property.Value
                Case Y_PROPERTY : v.Y = e.Property.Value
                Case Z_PROPERTY : v.Z = e.Property.Value
            End Select
            m_Property.SetValue(v, e.Source, False)
        End If
    End Sub

End Class

''' <summary>
''' Describes a property change as a chain. Each wrapping level names the property it passed through
''' and points through SubProperty to the inner event, and the wrapping constructor copies the inner
''' source outward. GetProperty follows the chain to the innermost property. GetSourceName joins the
''' names with dots, so a property named Border wrapping Width gives "Border.Width", and it returns
''' the innermost property through its ByRef argument.
''' </summary>
Public Class GraphicsPropertyEventArgs : Inherits EventArgs
    Public [Property] As GraphicsProperty
    Public SubProperty As GraphicsPropertyEventArgs
    Public Source As IChangeSource

    Public Sub New(ByVal p As GraphicsProperty, ByVal src As IChangeSource)
        Me.Property = p
        Me.Source = src
        SubProperty = Nothing
    End Sub

    Public Sub New(ByVal p As GraphicsProperty)
        Me.Property = p
        Me.Source = Nothing
        SubProperty = Nothing
    End Sub

    Public Sub New(ByVal p As GraphicsProperty, ByVal sb As GraphicsPropertyEventArgs)
        Me.Property = p
        If sb Is Nothing = False Then
            Me.Source = sb.Source
            Me.SubProperty = sb
        End If
    End Sub

#Region "Member Functions"

    Public Function GetProperty() As GraphicsProperty
        If SubProperty Is Nothing = True Then
            Return [Property]
        Else
            Return SubProperty.GetProperty
        End If
    End Function

    Public Function GetSourceName(ByRef p As GraphicsProperty) As String
        If SubProperty Is Nothing = True Then
            p = Me.Property
            Return p.Name
        Else
            Return [Property].Name + "." + SubProperty.GetSourceName(p)
        End If
    End Function

#End Region

End Class

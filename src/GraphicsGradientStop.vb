''' <summary>
''' A gradient stop: a position paired with a colour, both held in the property store. New stops
''' start at position 0 with a transparent colour. Create and Clone both build a new stop and then
''' overwrite these defaults through the setters.
''' </summary>
<GraphicsXMLAttribute("GradientStop", True)> _
Public Class GraphicsGradientStop
    Inherits GraphicsProperties
    Implements ICloneable

    Sub New()
        AddProperty(POSITION_PROPERTY, 0.0F)
        AddProperty(COLOR_PROPERTY, ColorF.Transparent)
    End Sub

    ''' <summary>
    ''' The object initializer runs after the constructor, so the defaults are registered first and
    ''' then replaced by pos and col.
    ''' </summary>
    Public Shared Function Create(pos As Single, col As ColorF) As GraphicsGradientStop
        Return New GraphicsGradientStop With {.Position = pos, .Color = col}
    End Function

    Public Property Position() As Single
        Get
            Return GetProperty(POSITION_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(POSITION_PROPERTY).Value = value
        End Set
    End Property

    Public Property Color() As ColorF
        Get
            ' An empty entry returns Nothing, the default of ColorF, instead of reaching the
            ' DirectCast.
            Dim v As Object = GetProperty(COLOR_PROPERTY).Value
            If v Is Nothing Then
                Return Nothing
            End If

            Return DirectCast(v, ColorF)
        End Get
        Set(ByVal value As ColorF)
            GetProperty(COLOR_PROPERTY).Value = value
        End Set
    End Property

    Public Const POSITION_PROPERTY As String = "Position"
    Public Const COLOR_PROPERTY As String = "Color"

    ''' <summary>
    ''' Copies the values into a fresh stop rather than sharing the property store of this one.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New GraphicsGradientStop With {.Position = Me.Position, .Color = Me.Color}
    End Function
End Class

''' <summary>
''' Stores an image effect's settings as named entries in the inherited property store and exposes
''' typed accessors over them. The constructor must register every entry before any accessor can
''' look it up. ToProperties takes a snapshot of the entries as a GraphicsEffectProperties value.
''' CreateResource hands that snapshot to the composition's device to build the effect resource.
''' FromProperties writes a snapshot back through the setters, and Clone pairs the two to copy
''' settings into a new effect. GraphicsEffectResource is the abstract device-side effect, which
''' keeps the snapshot it was built from and exposes input and output surfaces.
''' </summary>
<GraphicsXMLAttribute("Effect", True)> _
Public Class GraphicsEffect
    Inherits GraphicsResourceProperties

    Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)

        ' Defaults supplies every starting value except Type, which is registered explicitly as
        ' None.
        Dim p As GraphicsEffectProperties = GraphicsEffectProperties.Defaults()
        AddProperty(TYPE_PROPERTY, GraphicsEffectType.None)
        AddProperty(BLUR_AMOUNT_PROPERTY, p.BlurAmount)
        AddProperty(COLOR_PROPERTY, p.Color)
        AddProperty(OFFSET_PROPERTY, p.Offset)
        AddProperty(MODE_PROPERTY, p.Mode)
        AddProperty(ANGLE_PROPERTY, p.Angle)
        AddProperty(CENTER_OFFSET_PROPERTY, p.CenterOffset)
        AddProperty(DEPTH_PROPERTY, p.Depth)
    End Sub

    ''' <summary>
    ''' The device receives a copy of a structure, so the resource holds the values present at
    ''' creation, and later edits do not reach it through this argument.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        Dim p As GraphicsEffectProperties = ToProperties()

        Return m_Composition.Device.CreateEffect(p)
    End Function

    ''' <summary>
    ''' Each field goes through its property setter, so the assignments take the same path into the
    ''' property store as individual edits.
    ''' </summary>
    Public Sub FromProperties(p As GraphicsEffectProperties)
        Me.Type = p.Type
        Me.BlurAmount = p.BlurAmount
        Me.Color = p.Color
        Me.Mode = p.Mode
        Me.Offset = p.Offset
        Me.Angle = p.Angle
        Me.CenterOffset = p.CenterOffset
        Me.Depth = p.Depth
    End Sub

    Public Function ToProperties() As GraphicsEffectProperties
        Dim r As New GraphicsEffectProperties With _
        {.Type = Me.Type, .BlurAmount = Me.BlurAmount, _
        .Color = Me.Color, .Mode = Me.Mode, .Offset = Me.Offset, _
        .Angle = Me.Angle, .CenterOffset = Me.CenterOffset, _
        .Depth = Me.Depth}

        Return r
    End Function

    Public Property Mode() As GraphicsEffectMode
        Get
            ' The stored Object is converted implicitly to the enum on return, so a value of an
            ' unrelated type fails here at run time rather than when it is stored.
            Return GetProperty(MODE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsEffectMode)
            GetProperty(MODE_PROPERTY).Value = value
        End Set
    End Property

    Public Property Offset() As GraphicsVector2
        Get
            Dim v As Object = GetProperty(OFFSET_PROPERTY).Value
            ' An empty entry returns Nothing, the default of the return type, instead of reaching
            ' the DirectCast.
            If v Is Nothing Then
                Return Nothing
            End If

            Return DirectCast(v, GraphicsVector2)
        End Get
        Set(value As GraphicsVector2)
            GetProperty(OFFSET_PROPERTY).Value = value
        End Set
    End Property

    Public Property Angle() As GraphicsVector2
        Get
            Dim v As Object = GetProperty(ANGLE_PROPERTY).Value
            If v Is Nothing Then
                Return Nothing
            End If

            Return DirectCast(v, GraphicsVector2)
        End Get
        Set(value As GraphicsVector2)
            GetProperty(ANGLE_PROPERTY).Value = value
        End Set
    End Property

    Public Property CenterOffset() As GraphicsVector2
        Get
            Dim v As Object = GetProperty(CENTER_OFFSET_PROPERTY).Value
            If v Is Nothing Then
                Return Nothing
            End If

            Return DirectCast(v, GraphicsVector2)
        End Get
        Set(value As GraphicsVector2)
            GetProperty(CENTER_OFFSET_PROPERTY).Value = value
        End Set
    End Property

    Public Property Type() As GraphicsEffectType
        Get
            Return GetProperty(TYPE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsEffectType)
            GetProperty(TYPE_PROPERTY).Value = value
        End Set
    End Property

    Public Property BlurAmount() As Single
        Get
            Return GetProperty(BLUR_AMOUNT_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(BLUR_AMOUNT_PROPERTY).Value = value
        End Set
    End Property

    Public Property [Color]() As ColorF
        Get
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

    ''' <summary>
    ''' Unlike BlurAmount, Depth is read and written through the base class's Single helpers rather
    ''' than through GetProperty directly.
    ''' </summary>
    Public Property Depth() As Single
        Get
            Return GetPropertySingle(DEPTH_PROPERTY)
        End Get
        Set(ByVal value As Single)
            SetPropertySingle(DEPTH_PROPERTY, value)
        End Set
    End Property

    ''' <summary>
    ''' These names are the keys passed to AddProperty and GetProperty, so each must stay identical
    ''' in both places for an accessor to find its entry.
    ''' </summary>
    Public Const TYPE_PROPERTY As String = "Type"
    Public Const BLUR_AMOUNT_PROPERTY As String = "BlurAmount"
    Public Const COLOR_PROPERTY As String = "Color"
    Public Const OFFSET_PROPERTY As String = "Offset"
    Public Const MODE_PROPERTY As String = "Mode"
    Public Const ANGLE_PROPERTY As String = "Angle"
    Public Const CENTER_OFFSET_PROPERTY As String = "CenterOffset"
    Public Const DEPTH_PROPERTY As String = "Depth"

    ''' <summary>
    ''' Shows the effect by its type name, for example "None" for a newly constructed effect.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Type.ToString()
    End Function

    ''' <summary>
    ''' The clone is bound to the same composition, and its settings are copied by value through a
    ''' properties snapshot.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim r As New GraphicsEffect(Me.m_Composition)
        Dim p As GraphicsEffectProperties = Me.ToProperties()
        r.FromProperties(p)

        Return r
    End Function
End Class

''' <summary>
''' Being a structure, assigning or passing it copies all eight fields, so the holder of a copy
''' cannot change the original.
''' </summary>
Public Structure GraphicsEffectProperties
    Public Type As GraphicsEffectType
    Public BlurAmount As Single
    Public Color As ColorF
    Public Offset As GraphicsVector2
    Public Mode As GraphicsEffectMode
    Public Angle As GraphicsVector2
    Public CenterOffset As GraphicsVector2
    Public Depth As Single

    ''' <summary>
    ''' Type is not set here, so it stays at the enum's zero value; the effect constructor replaces
    ''' it with None. Angle starts at (30, 0), Depth at 0.5, and BlurAmount, Offset and CenterOffset
    ''' at zero.
    ''' </summary>
    Public Shared Function Defaults() As GraphicsEffectProperties
        Dim res As GraphicsEffectProperties = New GraphicsEffectProperties() With {
            .BlurAmount = 0,
            .Color = ColorF.Black,
            .Offset = GraphicsVector2.Zero,
            .Mode = GraphicsEffectMode.Replace}

        res.Angle = New GraphicsVector2(30.0F, 0.0F)
        res.CenterOffset = GraphicsVector2.Zero
        res.Depth = 0.5F

        Return res
    End Function
End Structure

''' <summary>
''' Device-specific effects derive from this class; they are built from a properties snapshot and
''' connect to other effects through surfaces.
''' </summary>
Public MustInherit Class GraphicsEffectResource
    Inherits GraphicsResource

    ''' <summary>
    ''' The structure is copied on assignment, so later changes to the caller's value do not alter
    ''' this resource.
    ''' </summary>
    Sub New(props As GraphicsEffectProperties)
        m_Properties = props
    End Sub

    Public ReadOnly Property Properties As GraphicsEffectProperties
        Get
            Return Me.m_Properties
        End Get
    End Property

    Protected m_Properties As GraphicsEffectProperties

    ''' <summary>
    ''' Does nothing by default; derived effects override it to do their work.
    ''' </summary>
    Public Overridable Sub Render()
    End Sub

    ''' <summary>
    ''' Derived effects accept numbered input surfaces and produce one output surface, which lets
    ''' effects feed one another.
    ''' </summary>
    Public MustOverride Sub SetInput(index As Integer, src As GraphicsEffectSurface)
    Public MustOverride Function GetOutput() As GraphicsEffectSurface
End Class

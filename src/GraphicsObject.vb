''' <summary>
''' Base for everything drawn in a composition. Location and Dimensions place it (X, Y, Width and
''' Height are views of them); Render draws its content while Invalidated is Render, and Compose
''' places it on the render target. Creating an object does not add it to a composition.
''' </summary>
Public MustInherit Class GraphicsObject
    Inherits GraphicsCompositionProperties
    Implements IGraphicsTask, ICloneable

    Public Const NAME_PROPERTY As String = "Name"
    Public Const LOCATION_PROPERTY As String = "Location"
    Public Const DIMENSIONS_PROPERTY As String = "Dimensions"
    Public Const OPACITY_PROPERTY As String = "Opacity"
    Public Const VISIBLE_PROPERTY As String = "Visible"
    Public Const TRANSFORM_PROPERTY As String = "Transform"

    ''' <summary>
    ''' Held around render and disposal, so a frame in progress finishes before the object goes.
    ''' </summary>
    Protected m_Lock As New GraphicsLock
    Private m_Invalidated As InvalidatedType = InvalidatedType.Render

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(NAME_PROPERTY, "")
        AddProperty(LOCATION_PROPERTY, GraphicsVector.Zero)
        AddProperty(DIMENSIONS_PROPERTY, New GraphicsVector(100, 100, 0))
        AddProperty(OPACITY_PROPERTY, 1.0F)
        AddProperty(VISIBLE_PROPERTY, True)
        AddProperty(TRANSFORM_PROPERTY, New GraphicsTransform(c))
    End Sub

    Public Property Name As String
        Get
            Return GetProperty(NAME_PROPERTY).Value
        End Get
        Set(value As String)
            GetProperty(NAME_PROPERTY).Value = value
        End Set
    End Property

    Public Property Location As GraphicsVector
        Get
            Return CType(GetProperty(LOCATION_PROPERTY).Value, GraphicsVector)
        End Get
        Set(value As GraphicsVector)
            SetPropertyVector(LOCATION_PROPERTY, value)
        End Set
    End Property

    Public Property Dimensions As GraphicsVector
        Get
            Return CType(GetProperty(DIMENSIONS_PROPERTY).Value, GraphicsVector)
        End Get
        Set(value As GraphicsVector)
            SetPropertyVector(DIMENSIONS_PROPERTY, value)
        End Set
    End Property

    Public Property X As Single
        Get
            Return Location.X
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Location
            v.X = value
            Location = v
        End Set
    End Property

    Public Property Y As Single
        Get
            Return Location.Y
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Location
            v.Y = value
            Location = v
        End Set
    End Property

    Public Property Width As Single
        Get
            Return Dimensions.X
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Dimensions
            v.X = value
            Dimensions = v
        End Set
    End Property

    Public Property Height As Single
        Get
            Return Dimensions.Y
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Dimensions
            v.Y = value
            Dimensions = v
        End Set
    End Property

    Public Property Opacity As Single
        Get
            Return GetPropertySingle(OPACITY_PROPERTY)
        End Get
        Set(value As Single)
            SetPropertySingle(OPACITY_PROPERTY, value)
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return GetProperty(VISIBLE_PROPERTY).Value
        End Get
        Set(value As Boolean)
            GetProperty(VISIBLE_PROPERTY).Value = value
        End Set
    End Property

    Public ReadOnly Property Transform As GraphicsTransform
        Get
            Return GetProperty(TRANSFORM_PROPERTY).Value
        End Get
    End Property

    Public ReadOnly Property OwnerComposition As GraphicsCompositionBase
        Get
            Return m_Composition
        End Get
    End Property

    Public ReadOnly Property Bounds As GraphicsRectangleF
        Get
            Return New GraphicsRectangleF(X, Y, Width, Height)
        End Get
    End Property

    ''' <summary>
    ''' The displayed area, and its offset from Location; an object displays exactly its bounds.
    ''' </summary>
    Public ReadOnly Property DisplayBounds As GraphicsRectangleF
        Get
            Return Bounds
        End Get
    End Property

    Public ReadOnly Property DisplayOffset As GraphicsRectangleF
        Get
            Return New GraphicsRectangleF(0, 0, 0, 0)
        End Get
    End Property

    Public ReadOnly Property DataFlags As GraphicsDataFlags
        Get
            Return GraphicsDataFlags.None
        End Get
    End Property

    ''' <summary>
    ''' Editing and InputSupport are True only for objects that take mouse input of their own.
    ''' </summary>
    Public Overridable ReadOnly Property Editing As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property InputSupport As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Data"
    ''' <summary>
    ''' Nothing for objects without data.
    ''' </summary>
    Public Overridable Function GetData() As IGraphicsData
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs as a task on the root composition when this object's data has changed.
    ''' </summary>
    Public Overridable Sub Process() Implements IGraphicsTask.Process
    End Sub
#End Region

#Region "Render"
    Public Overridable ReadOnly Property Invalidated As InvalidatedType
        Get
            Return m_Invalidated
        End Get
    End Property

    Public Sub Invalidate(t As InvalidatedType)
        m_Invalidated = t
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        m_Invalidated = InvalidatedType.Render
        MyBase.OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Remakes the object's render surface if it needs one.
    ''' </summary>
    Protected Overridable Sub CreateSurface()
    End Sub

    ''' <summary>
    ''' Draws the object's content into its surface.
    ''' </summary>
    Protected Overridable Sub OnRender(ctx As GraphicsContext)
    End Sub

    ''' <summary>
    ''' The surface that Compose places; Nothing for objects drawn straight onto the target.
    ''' </summary>
    Protected Overridable Function GetSurface() As GraphicsSurface
        Return Nothing
    End Function

    Public Sub Render(ctx As GraphicsContext)
        SyncLock m_Lock
            m_Invalidated = InvalidatedType.None
            CreateSurface()
            OnRender(ctx)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Places the rendered surface at Location with the object's size, opacity and transform.
    ''' </summary>
    Public Overridable Sub Compose(ctx As GraphicsContext)
        Dim s As GraphicsSurface = GetSurface()
        If s Is Nothing Then Return
        ctx.DrawModel(New GraphicsModelProperties With {.Surface = s, .Location = Location, .Dimensions = Dimensions, .Opacity = Opacity, .Transform = Transform})
    End Sub

    Public Function HitTest(p As GraphicsVector2) As Boolean
        Return Bounds.Contains(p)
    End Function
#End Region

#Region "Editing"
    Public Function GetEditBounds() As GraphicsCubeF
        Return New GraphicsCubeF(Location, Dimensions)
    End Function

    Public Sub SetEditBounds(b As GraphicsCubeF)
        EditResize(b)
    End Sub

    Public Sub SetEditLocation(l As GraphicsVector)
        Location = l
    End Sub

    Public Overridable Sub EditResize(b As GraphicsCubeF)
        Location = b.Location
        Dimensions = b.Dimensions
    End Sub

    ''' <summary>
    ''' Ends the object's own editing mode; objects without one have nothing to end.
    ''' </summary>
    Public Overridable Sub EndEdit()
    End Sub

    ''' <summary>
    ''' The object's own mouse input while it is edited, for objects with InputSupport.
    ''' </summary>
    Public Overridable Sub MouseDown(p As GraphicsVector2)
    End Sub

    Public Overridable Sub MouseMove(p As GraphicsVector2)
    End Sub

    Public Overridable Sub MouseUp()
    End Sub
#End Region

    ''' <summary>
    ''' A deep copy through XML with every value, created in the same composition; a layer's
    ''' objects are copied with it.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim n As Xml.XmlNode = ToXML(New Xml.XmlDocument(), GraphicsXMLFlags.IncludeDefault)
        Dim o As GraphicsObject = GraphicsXML.CreateByName(n.Name, m_Composition)
        o.FromXML(n)
        Return o
    End Function

    Protected Overrides Sub DisposeInternal()
        SyncLock m_Lock
            MyBase.DisposeInternal()
        End SyncLock
    End Sub
End Class

''' <summary>
''' Shows a layer of sub-objects, placed relative to the layer object's location.
''' </summary>
<GraphicsXMLAttribute("Layer", True)>
Public Class LayerObject
    Inherits GraphicsObject

    Public Const COMPOSITION_PROPERTY As String = "Composition"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Registered by type, so the layer never counts as a default value and is always saved.
        AddProperty(COMPOSITION_PROPERTY, GetType(GraphicsCompositionLayer))
        Dim l As New GraphicsCompositionLayer(c)
        l.SetOwner(Me)
        GetProperty(COMPOSITION_PROPERTY).SetValue(l, Nothing, True)
        l.Resize(New GraphicsSize(CInt(Width), CInt(Height)))
    End Sub

    Public ReadOnly Property Composition As GraphicsCompositionLayer
        Get
            Return GetProperty(COMPOSITION_PROPERTY).Value
        End Get
    End Property

    ''' <summary>
    ''' Render while the layer object or any of its sub-objects needs it.
    ''' </summary>
    Public Overrides ReadOnly Property Invalidated As InvalidatedType
        Get
            If MyBase.Invalidated = InvalidatedType.Render OrElse Composition.Objects().Any(Function(o) o.Invalidated = InvalidatedType.Render) Then Return InvalidatedType.Render
            Return InvalidatedType.None
        End Get
    End Property

    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        If e.Property.Name = DIMENSIONS_PROPERTY Then Composition.Resize(New GraphicsSize(CInt(Width), CInt(Height)))
        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub OnRender(ctx As GraphicsContext)
        Composition.Render()
    End Sub

    Protected Overrides Function GetSurface() As GraphicsSurface
        If Composition.RenderTarget Is Nothing Then Return Nothing
        Return Composition.RenderTarget.Surface
    End Function

    ''' <summary>
    ''' The sub-objects scale with the layer: halving the width halves their X and Width.
    ''' </summary>
    Public Overrides Sub EditResize(b As GraphicsCubeF)
        Dim sx As Single = b.Width / Width
        Dim sy As Single = b.Height / Height
        For Each o As GraphicsObject In Composition.Objects()
            o.Location = New GraphicsVector(o.X * sx, o.Y * sy, o.Location.Z)
            o.Dimensions = New GraphicsVector(o.Width * sx, o.Height * sy, o.Dimensions.Z)
        Next
        MyBase.EditResize(b)
    End Sub
End Class

''' <summary>
''' A filled rectangle with an optional outline.
''' </summary>
<GraphicsXMLAttribute("Rectangle", True)>
Public Class RectangleObject
    Inherits GraphicsObject

    Public Const FILL_PROPERTY As String = "Fill"
    Public Const STROKE_BRUSH_PROPERTY As String = "StrokeBrush"
    Public Const STROKE_STYLE_PROPERTY As String = "StrokeStyle"
    Public Const STROKE_THICKNESS_PROPERTY As String = "StrokeThickness"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(FILL_PROPERTY, New GraphicsBrush(c))
        AddProperty(STROKE_BRUSH_PROPERTY, New GraphicsBrush(c))
        AddProperty(STROKE_STYLE_PROPERTY, New GraphicsStrokeStyle(c))
        AddProperty(STROKE_THICKNESS_PROPERTY, 0.0F)
    End Sub

    Public ReadOnly Property Fill As GraphicsBrush
        Get
            Return GetProperty(FILL_PROPERTY).Value
        End Get
    End Property

    Public ReadOnly Property StrokeBrush As GraphicsBrush
        Get
            Return GetProperty(STROKE_BRUSH_PROPERTY).Value
        End Get
    End Property

    Public ReadOnly Property StrokeStyle As GraphicsStrokeStyle
        Get
            Return GetProperty(STROKE_STYLE_PROPERTY).Value
        End Get
    End Property

    Public Property StrokeThickness As Single
        Get
            Return GetPropertySingle(STROKE_THICKNESS_PROPERTY)
        End Get
        Set(value As Single)
            SetPropertySingle(STROKE_THICKNESS_PROPERTY, value)
        End Set
    End Property

    Public Overrides Sub Compose(ctx As GraphicsContext)
        Dim p As New GraphicsRectangleProperties With {.Rectangle = Bounds, .Brush = Fill.Resource, .Opacity = Opacity}
        ctx.FillRectangle(p)
        If StrokeThickness > 0 Then
            p.Brush = StrokeBrush.Resource
            p.StrokeStyle = StrokeStyle.Resource
            p.StrokeThickness = StrokeThickness
            ctx.DrawRectangle(p)
        End If
    End Sub
End Class

''' <summary>
''' An image from its GraphicsBitmapSource, stretched over the object's bounds.
''' </summary>
<GraphicsXMLAttribute("Image", True)>
Public Class ImageObject
    Inherits GraphicsObject

    Public Const BITMAP_PROPERTY As String = "Bitmap"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(BITMAP_PROPERTY, New GraphicsBitmapSource(c))
    End Sub

    Public ReadOnly Property Bitmap As GraphicsBitmapSource
        Get
            Return GetProperty(BITMAP_PROPERTY).Value
        End Get
    End Property

    Public Overrides Sub Compose(ctx As GraphicsContext)
        ctx.DrawBitmap(New GraphicsBitmapProperties With {.Bitmap = Bitmap.Resource, .Opacity = Opacity, .Source = New GraphicsRectangleF(0, 0, 1, 1), .Destination = Bounds})
    End Sub
End Class

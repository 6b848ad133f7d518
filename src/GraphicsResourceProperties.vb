''' <summary>
''' Properties that belong to a composition. Nested objects and list items are created in it.
''' </summary>
Public MustInherit Class GraphicsCompositionProperties
    Inherits GraphicsProperties

    ''' <summary>
    ''' The composition this object was made for. GetCompositionForProperty hands it out for every
    ''' property, and derived classes use its Device to make their resources.
    ''' </summary>
    Protected m_Composition As GraphicsCompositionBase

    Public Sub New(c As GraphicsCompositionBase)
        m_Composition = c
    End Sub

    ''' <summary>
    ''' Every property resolves to the same composition, whatever p is, so nested objects and list
    ''' items end up in the composition that owns this object.
    ''' </summary>
    Protected Overrides Function GetCompositionForProperty(p As GraphicsProperty) As GraphicsCompositionBase
        Return m_Composition
    End Function
End Class

''' <summary>
''' Settings from which the composition's device makes a resource. The resource is made on demand
''' and dropped on any property change, so the next read makes it again from the new values. A
''' device that makes none (DummyDevice) leaves it Nothing.
''' </summary>
Public MustInherit Class GraphicsResourceProperties
    Inherits GraphicsCompositionProperties
    Implements ICloneable

    ''' <summary>
    ''' Cached device resource. It is Nothing until Resource is first read, and Nothing again after
    ''' each Invalidate.
    ''' </summary>
    Private m_Resource As GraphicsResource

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    ''' <summary>
    ''' Builds a resource by copying the current property values into the device's settings
    ''' structure. It may return Nothing; Resource then tries again on the next read.
    ''' </summary>
    Protected MustOverride Function CreateResource() As GraphicsResource

    ''' <summary>
    ''' Each override builds a new object on the same composition with the same values. The copy
    ''' holds no resource until its own Resource is read.
    ''' </summary>
    Public MustOverride Function Clone() As Object Implements ICloneable.Clone

    Public ReadOnly Property Resource As GraphicsResource
        Get
            ' The resource is made on the first read and kept until a property changes or the
            ' object is disposed. Without a composition there is no device to ask, so the result
            ' stays Nothing. A Nothing result is not cached, so a device that makes nothing is
            ' asked again on every read.
            If m_Resource Is Nothing AndAlso m_Composition IsNot Nothing Then m_Resource = CreateResource()
            Return m_Resource
        End Get
    End Property

    ''' <summary>
    ''' Disposes and drops the cached resource. When none is held it does nothing, so it can run on
    ''' every change.
    ''' </summary>
    Protected Sub Invalidate()
        If m_Resource IsNot Nothing Then
            m_Resource.Dispose()
            m_Resource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The resource is dropped before the base raises the change. Any handler that reads Resource
    ''' in response therefore gets one rebuilt from the new value, not the stale one.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        Invalidate()
        MyBase.OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Releases the device resource before the base class finishes its own disposal.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        Invalidate()
        MyBase.DisposeInternal()
    End Sub
End Class

''' <summary>
''' An object's rotation, in radians about each axis (Z turns it in the plane).
''' </summary>
<GraphicsXMLAttribute("Transform", True)>
Public Class GraphicsTransform
    Inherits GraphicsResourceProperties

    ''' <summary>
    ''' Key under which the rotation is registered and looked up.
    ''' </summary>
    Public Const ROTATE_PROPERTY As String = "Rotate"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Starts with no rotation.
        AddProperty(ROTATE_PROPERTY, GraphicsVector.Zero)
    End Sub

    Public Property Rotate As GraphicsVector
        Get
            Return CType(GetProperty(ROTATE_PROPERTY).Value, GraphicsVector)
        End Get
        Set(value As GraphicsVector)
            GetProperty(ROTATE_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Function CreateResource() As GraphicsResource
        ' The device gets a copy of the rotation in a settings structure. Later changes to Rotate
        ' reach it only through Invalidate and a rebuild on the next read.
        Return m_Composition.Device.CreateTransform(New GraphicsTransformProperties With {.Rotate = Rotate})
    End Function

    Public Overrides Function Clone() As Object
        ' The copy shares the composition but not the resource; it makes its own transform on
        ' first read.
        Return New GraphicsTransform(m_Composition) With {.Rotate = Rotate}
    End Function
End Class

''' <summary>
''' A fill or stroke brush: its type, colour and the offset of its pattern.
''' </summary>
<GraphicsXMLAttribute("Brush", True)>
Public Class GraphicsBrush
    Inherits GraphicsResourceProperties

    Public Const TYPE_PROPERTY As String = "Type"
    Public Const COLOR_PROPERTY As String = "Color"
    Public Const OFFSET_PROPERTY As String = "Offset"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Defaults: a plain colour brush, white, with no pattern offset.
        AddProperty(TYPE_PROPERTY, GraphicsBrushType.Color)
        AddProperty(COLOR_PROPERTY, ColorF.White)
        AddProperty(OFFSET_PROPERTY, GraphicsVector.Zero)
    End Sub

    Public Property Type As GraphicsBrushType
        Get
            Return GetProperty(TYPE_PROPERTY).Value
        End Get
        Set(value As GraphicsBrushType)
            GetProperty(TYPE_PROPERTY).Value = value
        End Set
    End Property

    Public Property Color As ColorF
        Get
            Return CType(GetProperty(COLOR_PROPERTY).Value, ColorF)
        End Get
        Set(value As ColorF)
            GetProperty(COLOR_PROPERTY).Value = value
        End Set
    End Property

    Public Property Offset As GraphicsVector
        Get
            Return CType(GetProperty(OFFSET_PROPERTY).Value, GraphicsVector)
        End Get
        Set(value As GraphicsVector)
            GetProperty(OFFSET_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Function CreateResource() As GraphicsResource
        ' All three values are copied at creation time. A later change to any of them passes
        ' through OnPropertyChanged, drops this brush, and makes the next read create a new one.
        Return m_Composition.Device.CreateBrush(New GraphicsBrushProperties With {.Type = Type, .Color = Color, .Offset = Offset})
    End Function

    Public Overrides Function Clone() As Object
        ' The copy gets the same type, colour and offset on the same composition, and builds its
        ' own brush when first read.
        Return New GraphicsBrush(m_Composition) With {.Type = Type, .Color = Color, .Offset = Offset}
    End Function
End Class

<GraphicsXMLAttribute("StrokeStyle", True)>
Public Class GraphicsStrokeStyle
    Inherits GraphicsResourceProperties

    Public Const DASH_STYLE_PROPERTY As String = "DashStyle"

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Defaults to solid lines.
        AddProperty(DASH_STYLE_PROPERTY, GraphicsDashStyle.Solid)
    End Sub

    Public Property DashStyle As GraphicsDashStyle
        Get
            Return GetProperty(DASH_STYLE_PROPERTY).Value
        End Get
        Set(value As GraphicsDashStyle)
            GetProperty(DASH_STYLE_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Function CreateResource() As GraphicsResource
        Return m_Composition.Device.CreateStrokeStyle(New GraphicsStrokeStyleProperties With {.DashStyle = DashStyle})
    End Function

    Public Overrides Function Clone() As Object
        Return New GraphicsStrokeStyle(m_Composition) With {.DashStyle = DashStyle}
    End Function
End Class

''' <summary>
''' Where an image comes from. Source is a file, a folder holding an image sequence (its files in
''' name order are the frames), or "resource:name" for an image embedded in this library. Position
''' runs from 0 (first frame) to 1 (last frame).
''' </summary>
<GraphicsXMLAttribute("BitmapSource", True)>
Public Class GraphicsBitmapSource
    Inherits GraphicsResourceProperties

    Public Const SOURCE_PROPERTY As String = "Source"
    Public Const POSITION_PROPERTY As String = "Position"
    Private Const RESOURCE_PREFIX As String = "resource:"

    ''' <summary>
    ''' Raised only when Source changes, not Position. Listeners can reload the frame list without
    ''' reacting to every frame step.
    ''' </summary>
    Public Event SourceChanged(sender As Object, e As EventArgs)

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        ' An empty Source gives FrameCount 0 and no bitmap until Source is set.
        AddProperty(SOURCE_PROPERTY, "")
        AddProperty(POSITION_PROPERTY, 0.0F)
    End Sub

    Public Property Source As String
        Get
            Return GetProperty(SOURCE_PROPERTY).Value
        End Get
        Set(value As String)
            GetProperty(SOURCE_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' The frame list is read from disk on every call and nothing is cached. A folder gives its
    ''' files sorted by ordinal comparison (character codes, so "B.png" comes before "a.png"). An
    ''' empty Source gives no frames. Anything else, including "resource:" names, is a single frame.
    ''' </summary>
    Private Function GetFrames() As String()
        If IO.Directory.Exists(Source) Then
            Dim f As String() = IO.Directory.GetFiles(Source)
            Array.Sort(f, StringComparer.Ordinal)
            Return f
        ElseIf String.IsNullOrEmpty(Source) Then
            Return New String() {}
        End If
        Return New String() {Source}
    End Function

    Public ReadOnly Property FrameCount As Integer
        Get
            ' Lists the folder again on each read, so it follows files added or removed since the
            ' last call.
            Return GetFrames().Length
        End Get
    End Property

    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        ' The base runs first, so the cached bitmap is already dropped when SourceChanged handlers
        ' run.
        MyBase.OnPropertyChanged(e)
        If e.Property.Name = SOURCE_PROPERTY Then RaiseEvent SourceChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The bitmap of the frame at Position; a looping Position past 1 starts the sequence again.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        Dim frames As String() = GetFrames()
        If frames.Length = 0 Then Return Nothing
        Dim pos As Single = GetPropertySingle(POSITION_PROPERTY)
        ' Values past 1 wrap to their fraction: 1.25 becomes 0.25 and 2 becomes 0. Exactly 1 is
        ' kept so it can pick the last frame.
        If pos > 1 Then pos -= CSng(Math.Floor(pos))
        ' The index is floor(pos × count), clamped to 0..count-1. With 4 frames, 0.5 gives index 2
        ' (the third frame), 1 gives 4 clamped to 3 (the last), and a negative pos clamps to 0.
        Dim f As String = frames(CInt(Math.Max(0, Math.Min(frames.Length - 1, Math.Floor(pos * frames.Length)))))
        If f.StartsWith(RESOURCE_PREFIX) Then
            ' The embedded image is looked up by the name after the prefix with ".png" appended.
            ' The Using block closes the stream once CreateBitmap returns, so the device must read
            ' the data within that call.
            Using s As IO.Stream = GetType(GraphicsBitmapSource).Assembly.GetManifestResourceStream(f.Substring(RESOURCE_PREFIX.Length) & ".png")
                Return m_Composition.Device.CreateBitmap(f, s)
            End Using
        End If
        ' A plain file path goes straight to the device.
        Return m_Composition.Device.CreateBitmap(f)
    End Function

    Public Overrides Function Clone() As Object
        Dim r As New GraphicsBitmapSource(m_Composition) With {.Source = Source}
        ' Position has no public property, so it is copied through the typed accessors.
        r.SetPropertySingle(POSITION_PROPERTY, GetPropertySingle(POSITION_PROPERTY))
        Return r
    End Function
End Class

''' <summary>
''' Owns the device, the size and the clock. A composition created inside a parent (a layer) uses
''' the parent's device and clock, and its root composition is the parent's.
''' </summary>
<GraphicsXMLAttribute("CompositionBase", False)>
Public Class GraphicsCompositionBase
    Inherits GraphicsProperties

    Public Const SIZE_PROPERTY As String = "Size"

    Private m_Device As GraphicsDevice
    Private m_Clock As GraphicsClock
    Private m_ParentComposition As GraphicsCompositionBase

    Public Sub New(dev As GraphicsDevice)
        m_Device = dev
        m_Clock = New GraphicsClock()
        AddProperty(SIZE_PROPERTY, New GraphicsSize(1920, 1080))
    End Sub

    Protected Sub New(parent As GraphicsCompositionBase)
        m_ParentComposition = parent
        m_Device = parent.Device
        m_Clock = parent.GetClock()
        AddProperty(SIZE_PROPERTY, parent.Size)
    End Sub

    Public ReadOnly Property Device As GraphicsDevice
        Get
            Return m_Device
        End Get
    End Property

    Public ReadOnly Property Size As GraphicsSize
        Get
            Return CType(GetProperty(SIZE_PROPERTY).Value, GraphicsSize)
        End Get
    End Property

    Public ReadOnly Property Width As Single
        Get
            Return Size.Width
        End Get
    End Property

    Public ReadOnly Property Height As Single
        Get
            Return Size.Height
        End Get
    End Property

    Public Sub Resize(sz As GraphicsSize)
        GetProperty(SIZE_PROPERTY).Value = sz
    End Sub

    Public Function GetClock() As GraphicsClock
        Return m_Clock
    End Function

    Public Function GetRootComposition() As GraphicsCompositionRenderBase
        If m_ParentComposition IsNot Nothing Then Return m_ParentComposition.GetRootComposition()
        Return TryCast(Me, GraphicsCompositionRenderBase)
    End Function
End Class

''' <summary>
''' A composition with objects, drawn in list order, and a queue of tasks run once a frame.
''' </summary>
Public MustInherit Class GraphicsCompositionRenderBase
    Inherits GraphicsCompositionBase

    Private m_Objects As New List(Of GraphicsObject)
    Private m_Tasks As New Queue(Of IGraphicsTask)
    ''' <summary>
    ''' The object that displays this composition, if any; it is invalidated by Add and Remove
    ''' when they are asked to.
    ''' </summary>
    Protected m_Owner As GraphicsObject

    Public Sub New(dev As GraphicsDevice)
        MyBase.New(dev)
    End Sub

    Protected Sub New(parent As GraphicsCompositionBase)
        MyBase.New(parent)
    End Sub

    Public Sub Add(o As GraphicsObject, invalidate As Boolean)
        SyncLock m_Objects
            m_Objects.Add(o)
        End SyncLock
        If invalidate AndAlso m_Owner IsNot Nothing Then m_Owner.Invalidate(InvalidatedType.Render)
    End Sub

    ''' <summary>
    ''' With keep True the object stays alive (it may be added again); otherwise it is disposed.
    ''' </summary>
    Public Sub Remove(o As GraphicsObject, keep As Boolean, invalidate As Boolean)
        SyncLock m_Objects
            m_Objects.Remove(o)
        End SyncLock
        If Not keep Then o.Dispose()
        If invalidate AndAlso m_Owner IsNot Nothing Then m_Owner.Invalidate(InvalidatedType.Render)
    End Sub

    ''' <summary>
    ''' A new array on every call, so callers may remove objects while looping over it.
    ''' </summary>
    Public Function Objects() As GraphicsObject()
        SyncLock m_Objects
            Return m_Objects.ToArray()
        End SyncLock
    End Function

    Public ReadOnly Property Count As Integer
        Get
            SyncLock m_Objects
                Return m_Objects.Count
            End SyncLock
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(index As Integer) As GraphicsObject
        Get
            SyncLock m_Objects
                Return m_Objects(index)
            End SyncLock
        End Get
    End Property

    Public Function FindObject(name As String) As GraphicsObject
        Return Objects().FirstOrDefault(Function(o) o.Name = name)
    End Function

    Public Sub AddTask(t As IGraphicsTask)
        SyncLock m_Tasks
            m_Tasks.Enqueue(t)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the tasks queued before this call; a task queued while they run waits for the next.
    ''' </summary>
    Friend Sub RunTasks()
        Dim tasks As IGraphicsTask()
        SyncLock m_Tasks
            tasks = m_Tasks.ToArray()
            m_Tasks.Clear()
        End SyncLock
        For Each t As IGraphicsTask In tasks
            t.Process()
        Next
    End Sub

    Friend Sub RenderObjects(ctx As GraphicsContext)
        For Each o As GraphicsObject In Objects()
            If o.Invalidated = InvalidatedType.Render Then o.Render(ctx)
        Next
    End Sub

    ''' <summary>
    ''' Composes every visible object onto rt.
    ''' </summary>
    Friend Sub ComposeObjects(ctx As GraphicsContext, rt As GraphicsRenderTarget)
        ctx.BeginCompose(rt)
        For Each o As GraphicsObject In Objects()
            If o.Visible Then o.Compose(ctx)
        Next
        ctx.EndCompose()
    End Sub

    ''' <summary>
    ''' The objects follow the composition's own properties as child elements.
    ''' </summary>
    Public Overrides Function ToXML(x As Xml.XmlDocument, Optional flags As GraphicsXMLFlags = GraphicsXMLFlags.None) As Xml.XmlNode
        Dim n As Xml.XmlNode = MyBase.ToXML(x, flags)
        For Each o As GraphicsObject In Objects()
            n.AppendChild(o.ToXML(x, flags))
        Next
        Return n
    End Function

    ''' <summary>
    ''' Loads the objects written by ToXML, skipping the "Type.Property" elements and unknown names.
    ''' </summary>
    Public Sub ImportObjects(n As Xml.XmlNode)
        For Each child As Xml.XmlNode In n.ChildNodes
            If child.Name.Contains(".") Then Continue For
            Dim o As GraphicsObject = TryCast(GraphicsXML.CreateByName(child.Name, Me), GraphicsObject)
            If o IsNot Nothing Then
                o.FromXML(child)
                Add(o, True)
            End If
        Next
    End Sub

    Protected Overrides Sub DisposeInternal()
        For Each o As GraphicsObject In Objects()
            o.Dispose()
        Next
        SyncLock m_Objects
            m_Objects.Clear()
        End SyncLock
        MyBase.DisposeInternal()
    End Sub
End Class

''' <summary>
''' A composition shown by an object of a parent composition (a LayerObject or a TickerObject). It
''' renders its objects into its own render target.
''' </summary>
<GraphicsXMLAttribute("CompositionLayer", True)>
Public Class GraphicsCompositionLayer
    Inherits GraphicsCompositionRenderBase

    Private m_RenderTarget As GraphicsRenderTarget

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    ''' <summary>
    ''' When False, an empty layer makes no render target.
    ''' </summary>
    Public Property AlwaysCreateRenderTarget As Boolean = False

    Public Sub SetOwner(o As GraphicsObject)
        m_Owner = o
    End Sub

    ''' <summary>
    ''' Makes the render target when it is missing or no longer the layer's size, and hands its
    ''' surface back through s.
    ''' </summary>
    Public Sub UpdateRenderTarget(ByRef s As GraphicsSurface)
        If m_RenderTarget Is Nothing OrElse m_RenderTarget.Surface.Size <> Size Then
            If m_RenderTarget IsNot Nothing Then m_RenderTarget.Surface.Dispose()
            m_RenderTarget = New GraphicsRenderTarget(Device.CreateSurface(New GraphicsSurfaceProperties With {.Size = Size}))
        End If
        s = m_RenderTarget.Surface
    End Sub

    Public ReadOnly Property RenderTarget As GraphicsRenderTarget
        Get
            Return m_RenderTarget
        End Get
    End Property

    Public Sub Render()
        Dim ctx As GraphicsContext = Device.GetContext()
        RenderObjects(ctx)
        If AlwaysCreateRenderTarget OrElse Count > 0 Then UpdateRenderTarget(Nothing)
        If m_RenderTarget IsNot Nothing Then ComposeObjects(ctx, m_RenderTarget)
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_RenderTarget IsNot Nothing Then m_RenderTarget.Surface.Dispose()
        MyBase.DisposeInternal()
    End Sub
End Class

''' <summary>
''' A top-level composition. Besides its objects it keeps, per object name, the event items whose
''' builders make its storyboards.
''' </summary>
<GraphicsXMLAttribute("Composition", True)>
Public Class GraphicsComposition
    Inherits GraphicsCompositionRenderBase

    Private m_Events As New Dictionary(Of String, List(Of GraphicsEventItem))
    Private m_Timeline As GraphicsTimeline
    Private m_Timelines As New List(Of GraphicsTimeline)
    Private m_TimelineType As GraphicsEventType

    Public Sub New(dev As GraphicsDevice)
        MyBase.New(dev)
    End Sub

    Public Function GetEvents(objectName As String) As List(Of GraphicsEventItem)
        SyncLock m_Events
            If Not m_Events.ContainsKey(objectName) Then m_Events(objectName) = New List(Of GraphicsEventItem)
            Return m_Events(objectName)
        End SyncLock
    End Function

    ''' <summary>
    ''' An item applies when no fields are given, or when a named data item belongs to its object
    ''' or, for a layer, to an object in the layer.
    ''' </summary>
    Private Function Applies(o As GraphicsObject, fields As String()) As Boolean
        If fields Is Nothing OrElse fields.Length = 0 Then Return True
        Dim objs As New List(Of GraphicsObject) From {o}
        If TypeOf o Is LayerObject Then objs.AddRange(CType(o, LayerObject).Composition.Objects())
        For Each x As GraphicsObject In objs
            Dim d As IGraphicsData = x.GetData()
            If d IsNot Nothing AndAlso d.GetNames().Intersect(fields).Any() Then Return True
        Next
        Return False
    End Function

    Private Function GetApplying(e As GraphicsEventType, fields As String()) As List(Of KeyValuePair(Of GraphicsObject, GraphicsEventItem))
        Dim r As New List(Of KeyValuePair(Of GraphicsObject, GraphicsEventItem))
        SyncLock m_Events
            For Each kv As KeyValuePair(Of String, List(Of GraphicsEventItem)) In m_Events
                Dim o As GraphicsObject = FindObject(kv.Key)
                If o Is Nothing OrElse Not Applies(o, fields) Then Continue For
                For Each i As GraphicsEventItem In kv.Value
                    If i.EventType = e Then r.Add(New KeyValuePair(Of GraphicsObject, GraphicsEventItem)(o, i))
                Next
            Next
        End SyncLock
        Return r
    End Function

    Public Function HasAnimations(e As GraphicsEventType, fields As String()) As Boolean
        Return GetApplying(e, fields).Count > 0
    End Function

    ''' <summary>
    ''' Builds one timeline from every applying item's builder, starts it on the clock and makes it
    ''' the composition's current timeline. Earlier timelines that only hold their end stop.
    ''' </summary>
    Public Function BeginStoryboard(e As GraphicsEventType, fields As String()) As GraphicsTimeline
        Dim t As New GraphicsTimeline(Me)
        For Each kv As KeyValuePair(Of GraphicsObject, GraphicsEventItem) In GetApplying(e, fields)
            t.Build(kv.Value.Builder, e, kv.Key)
        Next
        For Each old As GraphicsTimeline In m_Timelines.Where(Function(x) x.StoppedOrHolding).ToArray()
            old.Stop()
            m_Timelines.Remove(old)
        Next
        m_Timelines.Add(t)
        m_Timeline = t
        m_TimelineType = e
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' The timeline begun last, or Nothing.
    ''' </summary>
    Public ReadOnly Property Timeline As GraphicsTimeline
        Get
            Return m_Timeline
        End Get
    End Property

    ''' <summary>
    ''' Running while the current timeline plays; one that only holds its end reads as Stopped.
    ''' </summary>
    Public ReadOnly Property TimelineState As GraphicsTimelineState
        Get
            If m_Timeline IsNot Nothing AndAlso Not m_Timeline.StoppedOrHolding Then Return GraphicsTimelineState.Running
            Return GraphicsTimelineState.Stopped
        End Get
    End Property

    Public ReadOnly Property TimelineType As GraphicsEventType
        Get
            Return m_TimelineType
        End Get
    End Property
End Class

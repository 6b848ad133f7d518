''' <summary>
''' Names an object in a render composition and, in GraphicsPropertyReference, a dot-separated
''' property path on that object, and resolves both to live instances. Setting Object runs
''' RefreshObject, which looks the name up with FindObject. Setting Property or Object then runs
''' RefreshProperty, which walks the path one segment at a time. The results are cached and only
''' change on these notifications or on explicit Refresh calls. The Impl classes register the two
''' reference kinds under their XML names.
''' </summary>
Public Class GraphicsPropertyReference
    Inherits GraphicsObjectReference
    Public Const PROPERTY_PROPERTY As String = "Property"
    Protected m_Property As GraphicsProperty
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(PROPERTY_PROPERTY, "")
    End Sub
    Public Property [Property]() As String
        Get
            Return GetProperty(PROPERTY_PROPERTY).Value
        End Get
        Set(ByVal value As String)
            GetProperty(PROPERTY_PROPERTY).Value = value
        End Set
    End Property
    ''' <summary>
    ''' The base call runs first, so an Object change has already updated m_Object. The path is
    ''' re-resolved when the Property or the Object value changes.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        MyBase.OnPropertyChanged(e)
        If (e.Property.Name = PROPERTY_PROPERTY OrElse e.Property.Name = OBJECT_PROPERTY) Then RefreshProperty()
    End Sub
    Public Sub RefreshProperty()
        ' With no resolved object there is no property.
        m_Property = Nothing
        If (m_Object IsNot Nothing) Then
            Dim path As String = [Property]()
            ' Example: "Location.Y" resolves the Location property, wraps its vector and returns
            ' the wrapper's Y property.
            m_Property = GetSubProperty(m_Object, path)
        End If
    End Sub
    ''' <summary>
    ''' Reverse lookup: finds m_Object by identity in the composition and writes its current name
    ''' back into Object, which re-resolves both references through OnPropertyChanged. Nothing
    ''' changes if the object is not found.
    ''' </summary>
    Public Sub RefreshObjectName()
        If (m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase) Then
            Dim rc As GraphicsCompositionRenderBase = CType(m_Composition, GraphicsCompositionRenderBase)
            For i As Integer = 0 To rc.Count - 1
                Dim obj As GraphicsObject = rc(i)
                If Object.ReferenceEquals(obj, m_Object) Then
                    Me.Object = obj.Name
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for an empty path, an unknown segment, or a segment that passes through a
    ''' value that is neither properties nor a vector.
    ''' </summary>
    Private Function GetSubProperty(ByVal o As GraphicsProperties, ByVal path As String) As GraphicsProperty
        If Not String.IsNullOrEmpty(path) Then
            Dim parts() As String = path.Split("."c)
            Dim p As GraphicsProperty = o.GetProperty(parts(0))
            ' A single segment returns whatever GetProperty gave, which may be Nothing.
            If parts.Length = 1 Then
                Return p
            End If
            If p IsNot Nothing AndAlso p.Value IsNot Nothing Then
                If TypeOf p.Value Is GraphicsProperties Then
                    path = path.Substring(parts(0).Length + 1)
                    Return GetSubProperty(CType(p.Value, GraphicsProperties), path)
                ElseIf TypeOf p.Value Is GraphicsVector Then
                    path = path.Substring(parts(0).Length + 1)
                    If Not String.IsNullOrEmpty(path) Then Return GetSubProperty(New GraphicsVectorProperties(p), path)
                    ' exact path required
                End If
            End If
        End If
        Return Nothing
    End Function
    Public ReadOnly Property CurrentProperty() As GraphicsProperty
        Get
            Return m_Property
        End Get
    End Property
End Class
Public Class GraphicsObjectReference
    Inherits GraphicsCompositionProperties
    Public Const OBJECT_PROPERTY As String = "Object"
    Protected m_Object As GraphicsObject

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(OBJECT_PROPERTY, "")
    End Sub
    Public Property [Object]() As String
        Get
            Return GetProperty(OBJECT_PROPERTY).Value
        End Get
        Set(ByVal value As String)
            GetProperty(OBJECT_PROPERTY).Value = value
        End Set
    End Property
    Public ReadOnly Property CurrentObject() As GraphicsObject
        Get
            Return m_Object
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when the composition is missing or is not a render composition.
    ''' </summary>
    Protected Function [GetObject]() As GraphicsProperties
        If (m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase) Then
            Dim o As String = [Object]()
            Dim rc As GraphicsCompositionRenderBase = CType(m_Composition, GraphicsCompositionRenderBase)
            Return rc.FindObject(o)
        Else
            Return Nothing
        End If
    End Function
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        ' The object is resolved before the base notification, so the RefreshProperty call that a
        ' subclass makes in its override sees the new m_Object.
        If (e.Property.Name = OBJECT_PROPERTY) Then RefreshObject()
        MyBase.OnPropertyChanged(e)
    End Sub
    Public Sub RefreshObject()
        m_Object = CType([GetObject](), GraphicsObject)
    End Sub
End Class
<GraphicsXMLAttribute("PropertyReference", False)> _
Public Class GraphicsPropertyReferenceImpl
        Inherits GraphicsPropertyReference
        Public Sub New(ByVal c As GraphicsCompositionBase)
            MyBase.New(c)
        End Sub
End Class
<GraphicsXMLAttribute("ObjectReference", False)> _
    Public Class GraphicsObjectReferenceImpl
        Inherits GraphicsObjectReference
        Public Sub New(ByVal c As GraphicsCompositionBase)
            MyBase.New(c)
        End Sub
    End Class

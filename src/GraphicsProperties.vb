' Gives graphics objects a named property store with change notification and XML round-tripping.
' Subclasses register properties with AddProperty, and each GraphicsProperty holds this store as
' its parent, so changes flow into OnPropertyChanged. That method forwards to the parent set by
' SetParent before raising PropertyChanged here. FromXML and ToXML walk the same property set:
' plain values become attributes named after the property, and nested GraphicsProperties or
' GraphicsPropertiesList values become child elements named TypeName.PropertyName. Equality
' compares properties pairwise by position, and disposal disposes every property and empties the
' store.
Imports System.ComponentModel

Public MustInherit Class GraphicsProperties : Inherits GraphicsBase : Implements IChangeEvent

    Private m_Properties As New Dictionary(Of String, GraphicsProperty)
    ''' <summary>
    ''' m_TypeName comes from the XML attribute found for the runtime type. It is the element name
    ''' written by ToXML and the prefix of nested property elements when reading and writing.
    ''' </summary>
    Protected m_XMLAttribute As GraphicsXMLAttribute = GraphicsXMLAttribute.GetAttribute(Me)
    Protected m_TypeName As String = m_XMLAttribute.TypeName

    Public ReadOnly Property XMLAttribute() As GraphicsXMLAttribute
        Get
            Return m_XMLAttribute
        End Get
    End Property

#Region "Property Management"

    ''' <summary>
    ''' Dictionary.Add throws for a name that is already registered, so each name can be added only
    ''' once per object. The value also fixes the property's type, so it cannot be Nothing here; the
    ''' Type overload below allows a property that starts empty.
    ''' </summary>
    Protected Sub AddProperty(ByVal name As String, ByVal value As Object)
        SyncLock m_Properties
            Dim p As New GraphicsProperty(Me, name, value)
            m_Properties.Add(name, p)
        End SyncLock
    End Sub

    Protected Sub AddProperty(ByVal name As String, ByVal t As Type)
        SyncLock m_Properties
            Dim p As New GraphicsProperty(Me, name, t)
            m_Properties.Add(name, p)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unknown names give Nothing instead of throwing, so the typed helpers below fail with a null
    ''' reference for a name that was never registered.
    ''' </summary>
    Public Function GetProperty(ByVal name As String) As GraphicsProperty
        SyncLock m_Properties
            If m_Properties.ContainsKey(name) = True Then
                Return m_Properties(name)
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    Public Function GetPropertySingle(ByVal name As String) As Single
        Return CType(GetProperty(name).Value, Single)
    End Function

    Public Sub SetPropertySingle(ByVal name As String, ByVal value As Single)
        GetProperty(name).Value = value
    End Sub

    ''' <summary>
    ''' A property holding no value returns Nothing rather than failing the cast.
    ''' </summary>
    Public Function GetPropertyVector(ByVal name As String) As GraphicsVector
        Dim v As Object = GetProperty(name).Value
        If v Is Nothing = True Then
            Return Nothing
        End If
        Return CType(v, GraphicsVector)
    End Function

    Public Sub SetPropertyVector(ByVal name As String, ByVal value As GraphicsVector)
        GetProperty(name).Value = value
    End Sub

#End Region

#Region "Property Change Notification"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As GraphicsPropertyEventArgs)

    ''' <summary>
    ''' The parent is told before this object's own PropertyChanged handlers run, so outer listeners
    ''' see a change before local ones do.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If m_Parent Is Nothing = False Then
            m_Parent.OnPropertyChanged(e)
        End If
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Private Sub IChangeEvent_OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs) Implements IChangeEvent.OnPropertyChanged
        OnPropertyChanged(e)
    End Sub

    Private m_Parent As IChangeEvent

    Public Sub SetParent(ByVal e As IChangeEvent) Implements IChangeEvent.SetParent
        m_Parent = e
    End Sub

    ''' <summary>
    ''' Signal that a sub-Property has changed.
    ''' </summary>
    ''' <param name="p"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnSubPropertyChanged(ByVal p As GraphicsProperty, ByVal e As GraphicsPropertyEventArgs)
        ' The child's event is wrapped so a receiver can follow SubProperty links down to the
        ' property that actually changed.
        OnPropertyChanged(New GraphicsPropertyEventArgs(p, e))
    End Sub

#End Region

#Region " XML Serialization"

    Public Function GetProperties() As GraphicsProperty()
        Return m_Properties.Values.ToArray
    End Function

    ''' <summary>
    ''' The base returns Nothing, so nested objects and lists read by FromXML are created without a
    ''' composition unless a subclass supplies one for the property.
    ''' </summary>
    Protected Overridable Function GetCompositionForProperty(ByVal p As GraphicsProperty) As GraphicsCompositionBase
        Return Nothing
    End Function

    ''' <summary>
    ''' Load the state of this object from the XML Configuration
    ''' </summary>
    ''' <param name="n"></param>
    ''' <param name="excludedProperties">This is the list of properties to exclude from deserialization. If are they are being deserialize elsewhere.</param>
    ''' <param name="typeName"></param>
    ''' <remarks></remarks>
    Public Overridable Sub FromXML(ByVal n As Xml.XmlNode, Optional ByVal excludedProperties As GraphicsProperty() = Nothing, Optional ByVal typeName As String = Nothing)
        ' A caller can pass another typeName to read elements written under a different prefix; by
        ' default this object's own name is used.
        If typeName Is Nothing = True Then
            typeName = m_TypeName
        End If

        Dim properties As GraphicsProperty() = GetProperties()
        For Each p As GraphicsProperty In properties

            'Check if property is one of the excluded properties.
            Dim exclude As Boolean = False
            ' Exclusions are matched by reference, so the caller must pass this object's own
            ' GraphicsProperty instances, not equal copies.
            If excludedProperties Is Nothing = False Then
                For Each p2 As GraphicsProperty In excludedProperties
                    If Object.ReferenceEquals(p, p2) = True Then
                        exclude = True
                        Exit For
                    End If
                Next
            End If

            If exclude = False Then

                ' Three shapes are read. A nested object comes from the single child of a
                ' TypeName.PropertyName element, a list comes from that element's children, and a
                ' plain value comes from the attribute of the same name, parsed with the
                ' property's declared type. A missing element, child or attribute leaves the
                ' current value as it was.
                If p.Type.IsSubclassOf(GetType(GraphicsProperties)) = True Then

                    Dim nProperty As Xml.XmlNode = n.SelectSingleNode(typeName + "." + p.Name)

                    If nProperty Is Nothing = False Then
                        Dim nInstance As Xml.XmlNode = nProperty.ChildNodes(0)
                        If nInstance Is Nothing = False Then
                            Dim comp As GraphicsCompositionBase = GetCompositionForProperty(p)
                            Dim x As GraphicsProperties = GraphicsXML.CreateByName(nInstance.Name, comp)
                            If x Is Nothing = False Then
                                x.FromXML(nInstance, Nothing, Nothing)
                                ' A layer replaces the current value, which is disposed first. The
                                ' layer then takes this object as its owner and imports its
                                ' objects from the same XML node after its own properties are
                                ' read.
                                If TypeOf x Is GraphicsCompositionLayer = True Then
                                    Dim curr As GraphicsProperties = p.Value
                                    If curr Is Nothing = False Then
                                        curr.Dispose()
                                    End If

                                    Dim layer As GraphicsCompositionLayer = x
                                    layer.SetOwner(Me)
                                    layer.ImportObjects(nInstance)
                                End If
                                p.Value = x
                            End If
                        End If
                    End If
                ElseIf p.Type.Name = GetType(GraphicsPropertiesList).Name = True Then
                    Dim ns As Xml.XmlNode = n.SelectSingleNode(typeName + "." + p.Name)
                    If ns Is Nothing = False Then
                        Dim comp As GraphicsCompositionBase = GetCompositionForProperty(p)
                        Dim l As New GraphicsPropertiesList
                        l.FromXML(ns, comp)
                        p.Value = l
                    End If
                Else
                    Dim a As Xml.XmlAttribute = n.Attributes.GetNamedItem(p.Name)
                    If a Is Nothing = False Then
                        Dim t As Type = p.Type
                        Dim v As Object = GraphicsXML.CreateFromString(t, a.InnerText)
                        p.Value = v
                    End If
                End If
            End If
        Next
    End Sub

    Public Overridable Function ToXML(ByVal x As Xml.XmlDocument, Optional ByVal flags As GraphicsXMLFlags = GraphicsXMLFlags.None) As Xml.XmlNode
        Dim n As Xml.XmlNode = x.CreateElement(m_TypeName)
        Dim includeDefault As Boolean = False

        ' Without IncludeDefault, properties equal to their default are skipped. Nested objects
        ' and lists that produce an element with no attributes and no children are dropped as
        ' well, so an untouched object writes a bare element.
        If (flags And GraphicsXMLFlags.IncludeDefault) = GraphicsXMLFlags.IncludeDefault Then
            includeDefault = True
        End If

        For Each p As GraphicsProperty In GetProperties()
            If includeDefault = True OrElse p.IsDefault = False Then
                ' The static value is written, so a property in the middle of an animation is
                ' saved at its resting value. A property holding Nothing is never written.
                Dim v As Object = p.StaticValue
                If v Is Nothing = False Then

                    If TypeOf v Is GraphicsProperties Then
                        Dim nProperty As Xml.XmlNode = x.CreateElement(m_TypeName + "." + p.Name)
                        Dim nInstance As Xml.XmlNode = CType(v, GraphicsProperties).ToXML(x, flags)
                        nProperty.AppendChild(nInstance)
                        If nInstance.Attributes.Count > 0 Or nInstance.ChildNodes.Count > 0 Or includeDefault = True Then
                            n.AppendChild(nProperty)
                        End If
                    ElseIf TypeOf v Is GraphicsPropertiesList Then
                        Dim nProperty As Xml.XmlNode = CType(v, GraphicsPropertiesList).ToXML(x, m_TypeName + "." + p.Name)
                        If nProperty.Attributes.Count > 0 Or nProperty.ChildNodes.Count > 0 Or includeDefault = True Then
                            n.AppendChild(nProperty)
                        End If
                    Else
                        Dim a As Xml.XmlAttribute = x.CreateAttribute(p.Name)
                        a.InnerText = GraphicsXML.ObjectToString(v)
                        n.Attributes.Append(a)
                    End If
                End If
            End If
        Next
        Return n
    End Function

#End Region

#Region "IList Implementation"
    '
    'These members are exposed so that the Configuration can access them in a read only fashion.
    '
    <Browsable(False)> _
    Public ReadOnly Property PropertyCount() As Integer
        Get
            Return m_Properties.Count
        End Get
    End Property

    <Browsable(False)> _
    Default Public ReadOnly Property PropertyItem(ByVal index As Integer) As GraphicsProperty
        Get
            Return m_Properties.Values(index)
        End Get
    End Property
#End Region

#Region "Object Property Equality"

    Public Shared Operator <>(ByVal x As GraphicsProperties, ByVal y As GraphicsProperties) As Boolean
        If x = y = True Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Two Nothing references are equal, and one Nothing against an object is unequal. Otherwise
    ''' both stores need the same property count, and each pair at the same position must match in
    ''' name and current value, so the result depends on both having registered their properties in
    ''' the same order.
    ''' </summary>
    Public Shared Operator =(ByVal x As GraphicsProperties, ByVal y As GraphicsProperties) As Boolean
        If x Is Nothing = True And y Is Nothing = True Then
            Return True
        End If

        If x Is Nothing = True And y Is Nothing = False Then
            Return False
        End If

        If y Is Nothing = True And x Is Nothing = False Then
            Return False
        End If

        If x.PropertyCount = y.PropertyCount Then

            For i As Integer = 0 To x.PropertyCount - 1
                Dim old As GraphicsProperty = x.PropertyItem(i)
                Dim [new] As GraphicsProperty = y.PropertyItem(i)

                If old <> [new] Then
                    Return False
                End If
            Next

            Return True
        Else
            Return False
        End If
    End Operator
#End Region

#Region "Disposal"
    ''' <summary>
    ''' Holding the lock while disposing keeps AddProperty and GetProperty from running against a
    ''' half-cleared store. Each property then disposes the values it holds.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        SyncLock m_Properties
            For Each p As GraphicsProperty In m_Properties.Values
                p.Dispose()
            Next
            m_Properties.Clear()
        End SyncLock
        MyBase.DisposeInternal()
    End Sub
#End Region

End Class

''' <summary>
''' Holds an ordered list of GraphicsProperties objects that serializes as one element and relays
''' child change notices to its own parent. Add and Insert make the list the item's parent and then
''' signal a change with Nothing as the event. Remove detaches and disposes the item, and Clear
''' disposes every item without signalling. FromXML creates one object per child element by name,
''' and ToXML writes each item with defaults left out. Clone makes a shallow copy that shares both
''' the items and the parent.
''' </summary>
Public Class GraphicsPropertiesList : Inherits GraphicsBase : Implements ICloneable, IChangeEvent

    Private m_Parent As IChangeEvent
    ''' <summary>
    ''' SyncRoot only exposes this lock; no member of this class takes it, so code sharing the list
    ''' must lock around its calls itself.
    ''' </summary>
    Private m_Sync As New GraphicsLock
    Private m_Properties As New List(Of GraphicsProperties)

    Public ReadOnly Property SyncRoot() As GraphicsLock
        Get
            Return m_Sync
        End Get
    End Property

#Region "IChangeEvent Implementation"
    Private Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs) Implements IChangeEvent.OnPropertyChanged
        If m_Parent Is Nothing = False Then
            m_Parent.OnPropertyChanged(e)
        End If
    End Sub

    Private Sub SetParent(ByVal e As IChangeEvent) Implements IChangeEvent.SetParent
        m_Parent = e
    End Sub
#End Region

#Region "List Management"

    Public Sub Add(ByVal p As GraphicsProperties)
        m_Properties.Add(p)
        p.SetParent(Me)
        OnPropertyChanged(Nothing)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal p As GraphicsProperties)
        m_Properties.Insert(index, p)
        p.SetParent(Me)
        OnPropertyChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Removing first shortens the list by one, so toIndex counts positions without the item. For
    ''' example, moving the first of [A, B, C] to index 2 gives [B, C, A]. The item's parent is left
    ''' unchanged.
    ''' </summary>
    Public Sub Move(ByVal p As GraphicsProperties, ByVal toIndex As Integer)
        m_Properties.Remove(p)
        m_Properties.Insert(toIndex, p)
        OnPropertyChanged(Nothing)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Properties.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As GraphicsProperties
        Get
            Return m_Properties(index)
        End Get
    End Property

    ''' <summary>
    ''' Removal ends the list's ownership: the item is detached, listeners are told, and then the
    ''' item is disposed, so callers must not keep using it.
    ''' </summary>
    Public Sub Remove(ByVal p As GraphicsProperties)
        m_Properties.Remove(p)
        p.SetParent(Nothing)
        OnPropertyChanged(Nothing)
        p.Dispose()
    End Sub

    Public Sub Clear()
        If m_Properties Is Nothing = False Then
            For Each p As GraphicsProperties In m_Properties
                p.Dispose()
            Next
            m_Properties.Clear()
        End If
    End Sub

    Public Function Contains(ByVal p As GraphicsProperties) As Boolean
        Return m_Properties.Contains(p)
    End Function

#End Region

#Region " XML Serialization"

    ''' <summary>
    ''' Child elements that CreateByName does not turn into an object are skipped. Each object that
    ''' is created reads its own XML and raises a change notice as it is added.
    ''' </summary>
    Public Sub FromXML(ByVal n As Xml.XmlNode, ByVal c As GraphicsCompositionBase)
        For Each child As Xml.XmlNode In n.ChildNodes
            Dim p As GraphicsProperties = GraphicsXML.CreateByName(child.Name, c)
            If p Is Nothing = False Then
                p.FromXML(child, Nothing, Nothing)
                Add(p)
            End If
        Next
    End Sub

    Public Overridable Function ToXML(ByVal x As Xml.XmlDocument, ByVal name As String) As Xml.XmlNode
        Dim n As Xml.XmlNode = x.CreateElement(name)
        For Each p As GraphicsProperties In m_Properties
            Dim nItem As Xml.XmlNode = p.ToXML(x, GraphicsXMLFlags.None)
            n.AppendChild(nItem)
        Next
        Return n
    End Function

#End Region

    ''' <summary>
    ''' Each item is cast to T in list order, so a single item of another type makes the whole call
    ''' fail. The T array is returned typed as Object.
    ''' </summary>
    Public Function ToArray(Of T)() As Object
        Dim l As New List(Of T)
        For i As Integer = 0 To m_Properties.Count - 1
            Dim o As Object = m_Properties(i)
            l.Add(CType(o, T))
        Next
        Return l.ToArray
    End Function

#Region "List Equality"

    Public Shared Operator <>(ByVal x As GraphicsPropertiesList, ByVal y As GraphicsPropertiesList) As Boolean
        If x = y Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Items are compared pairwise by position using GraphicsProperties equality, so the same items
    ''' in another order are unequal.
    ''' </summary>
    Public Shared Operator =(ByVal x As GraphicsPropertiesList, ByVal y As GraphicsPropertiesList) As Boolean
        If x.Count = y.Count Then
            For i As Integer = 0 To x.Count - 1
                Dim old As GraphicsProperties = x(i)
                Dim [new] As GraphicsProperties = y(i)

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

    ''' <summary>
    ''' Only references are copied, so the clone and this list share items, and removing or clearing
    ''' in either one disposes objects the other still holds.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim l As New GraphicsPropertiesList
        l.SetParent(m_Parent)
        l.m_Properties.AddRange(m_Properties.ToArray)
        Return l
    End Function

    Public Overrides Function ToString() As String
        Return CStr(Count) & " Items"
    End Function

#Region "Disposal"
    Protected Overrides Sub DisposeInternal()
        Clear()
        m_Parent = Nothing
        MyBase.DisposeInternal()
    End Sub
#End Region

End Class

''' <summary>
''' One recorded change. Apply first records the present state into r, then restores the recorded
''' one; HasChanged tells whether the recorded state differs from the present.
''' </summary>
Public MustInherit Class GraphicsEditorChange
    Public MustOverride Sub Apply(r As GraphicsEditorUndo)
    Public MustOverride Function HasChanged() As Boolean
End Class

''' <summary>
''' The changes of one edit, undone together in reverse order.
''' </summary>
Public Class GraphicsEditorChangeSet
    Private m_Description As String
    Private m_Changes As New List(Of GraphicsEditorChange)

    Public Sub New(description As String)
        m_Description = description
    End Sub

    Public ReadOnly Property Description As String
        Get
            Return m_Description
        End Get
    End Property

    Public Sub Add(c As GraphicsEditorChange)
        m_Changes.Add(c)
    End Sub

    Public Function HasChanged() As Boolean
        Return m_Changes.Any(Function(c) c.HasChanged())
    End Function

    Public Sub Apply(r As GraphicsEditorUndo)
        For i As Integer = m_Changes.Count - 1 To 0 Step -1
            m_Changes(i).Apply(r)
        Next
    End Sub
End Class

''' <summary>
''' A property of an object at a dotted path ("Location", "Fill.Color") with its value, or, for
''' ChangeObject, the whole object as XML.
''' </summary>
Public Class GraphicsEditorChangeObject
    Inherits GraphicsEditorChange

    Private m_Object As GraphicsObject
    Private m_Path As String
    Private m_Value As Object
    Private m_Xml As Xml.XmlNode

    ''' <summary>
    ''' Keeps the value the property has now.
    ''' </summary>
    Public Sub New(o As GraphicsObject, p As String)
        Me.New(o, p, Resolve(o, p).StaticValue)
    End Sub

    Public Sub New(o As GraphicsObject, p As String, value As Object)
        m_Object = o
        m_Path = p
        m_Value = CopyValue(value)
    End Sub

    Public Sub New(o As GraphicsObject, t As GraphicsEditorChangeType, value As Object)
        m_Object = o
        m_Xml = o.ToXML(New Xml.XmlDocument(), GraphicsXMLFlags.IncludeDefault)
    End Sub

    Private Shared Function Resolve(o As GraphicsProperties, path As String) As GraphicsProperty
        Dim parts As String() = path.Split("."c)
        For i As Integer = 0 To parts.Length - 2
            o = o.GetProperty(parts(i)).Value
        Next
        Return o.GetProperty(parts(parts.Length - 1))
    End Function

    ''' <summary>
    ''' Values are copied, because a property owns (and may dispose) what it is given.
    ''' </summary>
    Private Shared Function CopyValue(v As Object) As Object
        If TypeOf v Is ICloneable Then Return CType(v, ICloneable).Clone()
        Return v
    End Function

    Public Overrides Sub Apply(r As GraphicsEditorUndo)
        If m_Xml IsNot Nothing Then
            r.Add(m_Object, GraphicsEditorChangeType.ChangeObject)
            m_Object.FromXML(m_Xml)
        Else
            r.Add(m_Object, m_Path)
            Resolve(m_Object, m_Path).Value = CopyValue(m_Value)
        End If
    End Sub

    Public Overrides Function HasChanged() As Boolean
        If m_Xml IsNot Nothing Then Return m_Object.ToXML(New Xml.XmlDocument(), GraphicsXMLFlags.IncludeDefault).OuterXml <> m_Xml.OuterXml
        Return Not GraphicsProperty.ValueEquals(Resolve(m_Object, m_Path).StaticValue, m_Value)
    End Function
End Class

''' <summary>
''' An event item added to (Add) or taken from (Remove) an object's storyboard at an index.
''' </summary>
Public Class GraphicsEditorChangeStoryboard
    Inherits GraphicsEditorChange

    Private m_Composition As GraphicsComposition
    Private m_ObjectName As String
    Private m_Item As GraphicsEventItem
    Private m_Index As Integer
    Private m_Type As GraphicsEditorChangeStoryboardType

    Public Sub New(c As GraphicsComposition, objectName As String, et As GraphicsEventItem, index As Integer, st As GraphicsEditorChangeStoryboardType)
        m_Composition = c
        m_ObjectName = objectName
        m_Item = et
        m_Index = index
        m_Type = st
    End Sub

    Public Overrides Sub Apply(r As GraphicsEditorUndo)
        Dim l As List(Of GraphicsEventItem) = m_Composition.GetEvents(m_ObjectName)
        If m_Type = GraphicsEditorChangeStoryboardType.Add Then
            r.Add(m_Composition, m_ObjectName, m_Item, m_Index, GraphicsEditorChangeStoryboardType.Remove)
            l.Remove(m_Item)
        Else
            r.Add(m_Composition, m_ObjectName, m_Item, m_Index, GraphicsEditorChangeStoryboardType.Add)
            l.Insert(Math.Min(m_Index, l.Count), m_Item)
        End If
    End Sub

    Public Overrides Function HasChanged() As Boolean
        Return m_Composition.GetEvents(m_ObjectName).Contains(m_Item) = (m_Type = GraphicsEditorChangeStoryboardType.Add)
    End Function
End Class

' Holds one named, typed string value owned by a GraphicsDataImpl, together with its flags and the
' interfaces attached to it. Setting Value to a different string notifies the owner, which may
' queue the item, while SetInitialValue changes the value without notice.
Imports System
Imports System.Collections.Generic

Public Class GraphicsDataItemImpl
    Implements IGraphicsDataItem
    Dim m_Name As String
    Dim m_Type As GraphicsDataType
    Dim m_Value As String
    Dim m_Owner As GraphicsDataImpl

    Public Sub New(owner As GraphicsDataImpl, szName As String, t As GraphicsDataType, initialValue As String)
        m_Owner = owner
        m_Name = szName
        m_Type = t
        m_Value = initialValue
    End Sub

    Public ReadOnly Property Type As GraphicsDataType Implements IGraphicsDataItem.Type
        Get
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' With owner "Caption" and item "Title" this gives "Caption.Title"; an empty owner name leaves
    ''' just "Title".
    ''' </summary>
    Public ReadOnly Property Name As String Implements IGraphicsDataItem.Name
        Get
            Dim szObject As String = m_Owner.Name
            Dim n As String
            If Not String.IsNullOrEmpty(szObject) Then
                n = szObject & "." & m_Name
            Else
                n = m_Name
            End If

            Return n
        End Get
    End Property

    Public Sub SetInitialValue(value As String) Implements IGraphicsDataItem.SetInitialValue
        m_Value = value
    End Sub

    Protected Sub OnItemChanged()
        m_Owner.OnItemChanged(Me)
    End Sub

    Public Property Value() As String Implements IGraphicsDataItem.Value
        Get
            Return m_Value
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no change.
            If value <> m_Value Then
                m_Value = value
                OnItemChanged()
            End If
        End Set
    End Property

    Dim m_Flags As GraphicsDataFlags
    ''' <summary>
    ''' Replaces the flags rather than merging them.
    ''' </summary>
    Public Sub SetFlags(f As GraphicsDataFlags)
        m_Flags = f
    End Sub

    Dim m_Interfaces As New List(Of IGraphicsInterface)()
    Public Sub AddInterface(i As IGraphicsInterface)
        m_Interfaces.Add(i)
    End Sub


    ''' <summary>
    ''' Returns the first attached interface, in the order added, whose type is t or derives from or
    ''' implements it; returns Nothing if none does.
    ''' </summary>
    Public Function GetInterface(t As Type) As IGraphicsInterface Implements IGraphicsDataItem.GetInterface
        For Each i In m_Interfaces
            If t.IsAssignableFrom(i.GetType()) Then
                Return i
            End If
        Next
        Return Nothing
    End Function


    Public ReadOnly Property Flags As GraphicsDataFlags Implements IGraphicsDataItem.Flags
        Get
            Return m_Flags
        End Get
    End Property
End Class

' Holds the named data items of one graphics object and collects their changes into batches. An
' item reports a changed value through OnItemChanged, and unless an ItemChanged handler marks it
' handled, the item joins a pending list with no duplicates. BeginUpdate and EndUpdate nest
' through a counter. When the outermost EndUpdate runs, the pending list moves into a queue as one
' batch, and the owning object is added as a task on its root composition. Consumers then take
' batches with GetNextPendingItems. Separate locks guard the item list, the pending list and the
' queue.
Imports System
Imports System.Collections.Generic

''' <summary>
''' A handler that sets Handled keeps the item out of the pending list.
''' </summary>
Public Class GraphicsDataEventArgs
    Inherits EventArgs

    Public Item As IGraphicsDataItem
    Public Handled As Boolean
End Class

Public Class GraphicsDataImpl
    Implements IGraphicsData
    Dim m_Name As String
    Protected m_Object As GraphicsObject

    ''' <summary>
    ''' With no object, Name returns szName and RaiseTasks does nothing.
    ''' </summary>
    Public Sub New(szName As String)
        m_Name = szName
    End Sub

    Public Sub New(o As GraphicsObject)
        m_Object = o
    End Sub

    Dim m_DataItems As New List(Of IGraphicsDataItem)()

    ''' <summary>
    ''' Copies the object's current DataFlags onto every item, replacing each item's earlier flags.
    ''' </summary>
    Public Sub SetFlags()
        SyncLock m_DataItems
            For Each itm As GraphicsDataItemImpl In m_DataItems
                itm.SetFlags(m_Object.DataFlags)
            Next

        End SyncLock
    End Sub

    Public Sub SetWaiting(w As Boolean)
        m_Waiting = w
    End Sub

    Public ReadOnly Property Waiting As Boolean Implements IGraphicsData.Waiting
        Get
            Return m_Waiting
        End Get
    End Property

    Public Event ItemChanged(sender As Object, e As GraphicsDataEventArgs)

    Dim m_PendingItems As New List(Of IGraphicsDataItem)()
    Dim m_PendingQueue As New Queue(Of IGraphicsDataItem())
    Dim m_Updating As Integer = 0
    Protected m_Waiting As Boolean = False

    ''' <summary>
    ''' With m_Updating at 1 and a batch queued, this still returns False until the update closes.
    ''' </summary>
    Public Overridable Function IsPending() As Boolean
        If m_Updating = 0 AndAlso m_PendingQueue.Count > 0 Then
            Return True
        End If

        Return False
    End Function


    Public ReadOnly Property [Object] As GraphicsObject
        Get
            Return m_Object
        End Get
    End Property

    ''' <summary>
    ''' Called by an item's Value setter; the event runs before the item is queued, so a handler can
    ''' stop the queuing.
    ''' </summary>
    Friend Overridable Sub OnItemChanged(itm As IGraphicsDataItem)
        Dim e As New GraphicsDataEventArgs()
        e.Item = itm
        RaiseEvent ItemChanged(Me, e)

        If Not e.Handled Then
            AddPendingItem(itm)
        End If
    End Sub

    ''' <summary>
    ''' An item changed three times within one update appears only once in its batch.
    ''' </summary>
    Public Sub AddPendingItem(itm As IGraphicsDataItem)
        SyncLock m_PendingItems
            If Not m_PendingItems.Contains(itm) Then
                m_PendingItems.Add(itm)
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property Name As String Implements IGraphicsData.Name
        Get
            If m_Object IsNot Nothing Then
                Return m_Object.Name
            End If
            Return m_Name
        End Get
    End Property

    Public Sub Clear()
        SyncLock m_DataItems
            m_DataItems.Clear()
        End SyncLock
    End Sub

    Public Function GetItems() As IGraphicsDataItem()
        SyncLock m_DataItems
            Return m_DataItems.ToArray()
        End SyncLock
    End Function

    Public Function GetNextPendingItems() As IGraphicsDataItem()
        SyncLock m_PendingQueue
            If m_PendingQueue.Count > 0 Then
                Return m_PendingQueue.Dequeue()
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Function GetItem(name As String) As IGraphicsDataItem Implements IGraphicsData.GetItem
        SyncLock m_DataItems
            For Each itm As IGraphicsDataItem In m_DataItems
                If itm.Name = name Then
                    Return itm
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Sub UpdateValue(szName As String, value As String)
        ' The short name is prefixed with the owner name, so "Title" on an object named "Caption"
        ' matches the item "Caption.Title".
        szName = Name & "." & szName
        SyncLock m_DataItems
            For Each itm In m_DataItems
                If itm.Name = szName Then
                    ' The value is stored without OnItemChanged, so nothing is queued for this
                    ' change.
                    itm.SetInitialValue(value)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Creates the item, attaches the font and object interfaces when they are given, and stamps
    ''' the object's current flags on it before storing it.
    ''' </summary>
    Public Function Add(name As String, t As GraphicsDataType, f As IGraphicsFont, obj As IGraphicsObject, v As String) As IGraphicsDataItem
        Dim item As New GraphicsDataItemImpl(Me, name, t, v)
        If f IsNot Nothing Then
            item.AddInterface(f)
        End If

        If obj IsNot Nothing Then
            item.AddInterface(obj)
        End If

        item.SetFlags(m_Object.DataFlags)
        Add(item)
        Return item
    End Function

    Private Sub Add(itm As IGraphicsDataItem)
        SyncLock m_DataItems
            m_DataItems.Add(itm)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reachable only through IGraphicsData; each call needs a matching EndUpdate before pending
    ''' items are flushed.
    ''' </summary>
    Private Sub BeginUpdate() Implements IGraphicsData.BeginUpdate
        m_Updating += 1
    End Sub

    ''' <summary>
    ''' After two BeginUpdate calls, the first EndUpdate leaves 1 and exits, and the second flushes.
    ''' A call at 0 goes to -1, is reset to 0, and flushes anyway.
    ''' </summary>
    Protected Overridable Sub EndUpdate()
        m_Updating -= 1
        If m_Updating > 0 Then
            Exit Sub
        End If
        m_Updating = 0

        SyncLock m_PendingItems
            If m_PendingItems.Count > 0 Then
                Dim lst As IGraphicsDataItem() = m_PendingItems.ToArray()
                m_PendingItems.Clear()
                SyncLock m_PendingQueue
                    m_PendingQueue.Enqueue(lst)
                End SyncLock
            End If
        End SyncLock

        ' This checks the whole queue, so a batch left over from earlier raises tasks even when
        ' this update added nothing.
        If m_PendingQueue.Count > 0 Then
            RaiseTasks()
        End If
    End Sub

    ''' <summary>
    ''' Interface calls go through the overridable EndUpdate, so a subclass override also runs for
    ''' them.
    ''' </summary>
    Private Sub IGraphicsData_EndUpdate() Implements IGraphicsData.EndUpdate
        EndUpdate()
    End Sub

    Public ReadOnly Property HasChanges() As Boolean Implements IGraphicsData.HasChanges
        Get
            SyncLock m_PendingItems
                For Each itm As IGraphicsDataItem In m_PendingItems
                    ' True when the Seen bit is clear: with Seen missing from Flags, OR-ing it in
                    ' changes the value.
                    If (itm.Flags Or GraphicsDataFlags.Seen) <> itm.Flags Then
                        Return True
                    End If
                Next
            End SyncLock

            Return False
        End Get
    End Property

    Public Function IsUpdating() As Boolean
        If m_Updating > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Queues the owning object on the root composition, not on the layer composition that directly
    ''' holds it.
    ''' </summary>
    Protected Sub RaiseTasks()
        If m_Object IsNot Nothing Then
            'BUG: If the composition is in a layer... We do not take that into the account.
            'Really this would break anyway, because the object would be in a layer in another composition entierely.. Basically violating
            'the fact that a given composition can be displayed only once at a time.
            Dim r As GraphicsCompositionRenderBase = m_Object.OwnerComposition.GetRootComposition()
            If r IsNot Nothing Then
                r.AddTask(m_Object)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns full names, each prefixed with the owner name as the item builds it.
    ''' </summary>
    Private Function GetNames() As String() Implements IGraphicsData.GetNames
        Dim lst As New List(Of String)()
        SyncLock m_DataItems
            For Each itm In m_DataItems
                lst.Add(itm.Name)
            Next
        End SyncLock
        Return lst.ToArray()
    End Function
End Class

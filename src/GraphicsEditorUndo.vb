' Records edits as change sets and replays them. Begin opens a pending set, Add calls record into
' it and are ignored when none is open, and Commit appends the set if it changed. Undo applies
' sets from the newest into a second instance that acts as the redo stack. Redo runs the same
' routine on that instance back into this one, so each replay is recorded in the other list.
' Beginning a new change drops the redo instance.
Option Strict On

Public Class GraphicsEditorUndo

    Private m_Change As GraphicsEditorChangeSet
    Private m_UndoList As New List(Of GraphicsEditorChangeSet)
    Private m_Redo As GraphicsEditorUndo
    Private m_UI As GraphicsUserInterface
    ''' <summary>
    ''' Counts sets committed since the last Checkpoint; undoing does not lower it.
    ''' </summary>
    Private m_CheckpointCount As Integer = 0

    Public Sub New(u As GraphicsUserInterface)
        m_UI = u
    End Sub

    Public ReadOnly Property Pending As GraphicsEditorChangeSet
        Get
            Return m_Change
        End Get
    End Property

    Public Sub Begin(szDescription As String)
        BeginInternal(szDescription, True)
    End Sub

    ''' <summary>
    ''' Replays pass False so the receiving instance keeps its own redo link. Otherwise redoing into
    ''' this list would discard the redo stack being read.
    ''' </summary>
    Protected Sub BeginInternal(szDescription As String, clearRedo As Boolean)
        'Starting a new change invalidates the redo list
        If clearRedo Then m_Redo = Nothing
        m_Change = New GraphicsEditorChangeSet(szDescription)
    End Sub

    Public Sub Add(o As GraphicsObject, p As String)
        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeObject(o, p))
        End If
    End Sub

    Public Sub Add(o As GraphicsObject, p As String, value As Object)
        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeObject(o, p, value))
        End If
    End Sub

    Public Sub Add(o As GraphicsObject, t As GraphicsEditorChangeType)
        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeObject(o, t, Nothing))
        End If
    End Sub

    Public Sub Add(c As GraphicsComposition, objectName As String, et As GraphicsEventItem, index As Integer, st As GraphicsEditorChangeStoryboardType)
        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeStoryboard(c, objectName, et, index, st))
        End If
    End Sub

    ''' <summary>
    ''' Unchanged sets are dropped unless forced. The pending set is cleared and the UI notified
    ''' either way, and nothing happens when no set is open.
    ''' </summary>
    Public Sub Commit(Optional forceChange As Boolean = False)
        If m_Change IsNot Nothing Then
            If m_Change.HasChanged() Or forceChange Then
                m_UndoList.Add(m_Change)
                m_CheckpointCount += 1
            End If
            m_Change = Nothing
            m_UI.OnUndoUpdated()
        End If
    End Sub

    Public Sub Checkpoint()
        m_CheckpointCount = 0
    End Sub

    Public ReadOnly Property CheckpointCount As Integer
        Get
            Return m_CheckpointCount
        End Get
    End Property

    Public Function GetItems() As GraphicsEditorChangeSet()
        Return m_UndoList.ToArray()
    End Function

    Public Sub Undo()
        ' The redo instance is created on first undo and shares this UI.
        If m_Redo Is Nothing Then
            m_Redo = New GraphicsEditorUndo(m_UI)
        End If
        UndoInternal(m_Redo)
    End Sub

    Protected Sub UndoInternal(r As GraphicsEditorUndo)
        If m_UndoList.Count > 0 Then
            Dim last As GraphicsEditorChangeSet = m_UndoList(m_UndoList.Count - 1)
            UndoInternal(last, r)
        End If
    End Sub

    ''' <summary>
    ''' Walks from the newest set back to s, applying each into r and removing it. Example: [A,B,C]
    ''' with s=B undoes C then B and leaves [A]. If s is not in the list nothing is undone, but
    ''' OnUndoApplied still fires.
    ''' </summary>
    Protected Sub UndoInternal(s As GraphicsEditorChangeSet, r As GraphicsEditorUndo)
        If m_UndoList.Contains(s) Then
            ' Try/Finally makes sure EndObjectsUpdating runs even if Apply throws.
            m_UI.BeginObjectsUpdating()
            Try
                'Undo back to and including the given change set
                For i As Integer = m_UndoList.Count - 1 To 0 Step -1
                    Dim cs As GraphicsEditorChangeSet = m_UndoList(i)
                    r.BeginInternal(cs.Description, False)
                    cs.Apply(r)
                    r.Commit(False)
                    m_UndoList.RemoveAt(i)
                    If cs Is s Then Exit For
                Next i
            Finally
                m_UI.EndObjectsUpdating()
            End Try
        End If
        m_UI.OnUndoApplied()
    End Sub

    Public Sub Undo(s As GraphicsEditorChangeSet)
        If m_Redo Is Nothing Then
            m_Redo = New GraphicsEditorUndo(m_UI)
        End If
        UndoInternal(s, m_Redo)
    End Sub

    Public Sub Redo()
        If m_Redo IsNot Nothing Then
            ' Runs undo on the redo instance with this one as target, so redone sets return to
            ' this list without clearing redo.
            m_Redo.UndoInternal(Me)
        End If
    End Sub

    Public Sub Redo(s As GraphicsEditorChangeSet)
        If m_Redo IsNot Nothing Then
            m_Redo.UndoInternal(s, Me)
        End If
    End Sub

    Public Function CanRedo() As Boolean
        Return m_Redo IsNot Nothing AndAlso m_Redo.CanUndo()
    End Function

    Public Function CanUndo() As Boolean
        Return m_UndoList.Count > 0
    End Function

    Public Function GetRedo() As GraphicsEditorUndo
        Return m_Redo
    End Function

End Class

' Exposes the data of every object inside the composition's layers as a single data source, and
' runs a data update as a staged task. BeginUpdate takes a snapshot of those sources and begins an
' update on each. EndUpdate only queues this object as a task on the composition, and Process, the
' task entry point, then moves through a state machine held in m_PendingUpdate. It waits while any
' source is waiting, plays the DataChangeIn and DataChangeOut storyboards for the changed field
' names, and ends the update on each source. Each wait queues the task again and returns, so later
' Process calls pick up where the last one stopped.
Imports System
Imports System.Collections.Generic

Public Class GraphicsDataComposition
    Implements IGraphicsData
    Implements IGraphicsTask

    ''' <summary>
    ''' Only objects one level inside a LayerObject are searched; objects placed directly in this
    ''' composition are never read for data.
    ''' </summary>
    Private m_Composition As GraphicsComposition

    Public Sub New(c As GraphicsComposition)
        m_Composition = c
    End Sub

    Public ReadOnly Property Name As String Implements IGraphicsData.Name
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on every call. For example, layer A holding a1 and a2 followed by layer B
    ''' holding b1 yields b1, a2, a1, because the reverse applies to the whole list.
    ''' </summary>
    Private Function GetAllData() As IGraphicsData()
        'Find all items under all tags
        Dim lst As New List(Of IGraphicsData)()

        For Each o As GraphicsObject In m_Composition.Objects
            If TypeOf o Is LayerObject Then
                For Each o2 As GraphicsObject In DirectCast(o, LayerObject).Composition.Objects
                    Dim data As IGraphicsData = o2.GetData()
                    If data IsNot Nothing Then
                        lst.Add(data)
                    End If
                Next
            End If
        Next

        'The first tag is the one the is on the top. So put them in reverse order and we give precendence to the top tag
        lst.Reverse()
        Return lst.ToArray()
    End Function

    ''' <summary>
    ''' Carries one update's progress between Process calls, since each wait returns before the
    ''' update finishes.
    ''' </summary>
    Private Class PendingUpdate
        Public State As PendingUpdateState
        Public Data As IGraphicsData()
        Public Fields As String() = {}
        Public InTimeline As GraphicsTimeline
        Public OutTimeline As GraphicsTimeline
    End Class

    ''' <summary>
    ''' Begin is 0, so a new PendingUpdate starts in Begin without setting it.
    ''' </summary>
    Private Enum PendingUpdateState
        Begin
        InTransition
        InTransitionWait = 5
        OutTransition = 10
        OutTransitionWait = 15
        Completed = 20
    End Enum

    ''' <summary>
    ''' Nothing means no update is in progress; it is set by BeginUpdate and cleared only in the
    ''' Completed state.
    ''' </summary>
    Dim m_PendingUpdate As PendingUpdate

    Public Sub BeginUpdate() Implements IGraphicsData.BeginUpdate
        If m_PendingUpdate IsNot Nothing Then
            'Only one pending update at a time.
            Exit Sub
        End If

        Dim p As New PendingUpdate()
        ' The snapshot fixes which sources get EndUpdate later, even if the layers change in the
        ' meantime.
        p.Data = GetAllData()

        For Each d As IGraphicsData In p.Data
            d.BeginUpdate()
        Next

        ' Assigned only after every source has begun, so Process never sees a half-started update.
        m_PendingUpdate = p
    End Sub

    Public Sub EndUpdate() Implements IGraphicsData.EndUpdate
        ' The sources are not ended here; Process ends them after the in-transition. With no
        ' pending update, the queued task exits Process at once.
        m_Composition.AddTask(Me)
    End Sub

    Public ReadOnly Property Waiting() As Boolean Implements IGraphicsData.Waiting
        Get
            ' Always False, whatever the layer sources report.
            Return False
        End Get
    End Property

    Public ReadOnly Property HasChanges() As Boolean Implements IGraphicsData.HasChanges
        Get
            ' Always False; changes are found through the individual sources in Process instead.
            Return False
        End Get
    End Property

    Public Sub Process() Implements IGraphicsTask.Process
        If m_PendingUpdate Is Nothing Then
            Exit Sub
        End If

        Dim p As PendingUpdate = m_PendingUpdate


        ' The states run one after another in a single call until a wait queues the task again or
        ' Completed leaves the loop.
        Do
            Select Case p.State
                Case PendingUpdateState.Begin
                    'Check weather we are waiting or if we have changes...

                    Dim waiting As Boolean = False
                    Dim hasChanges As Boolean = False
                    Dim lstFields As New List(Of String)()
                    For Each d As IGraphicsData In p.Data
                        ' Stops at the first waiting source, so the field list can be partial; it
                        ' is rebuilt on the next call because the state stays Begin.
                        If d.Waiting Then
                            waiting = True
                            Exit For
                        End If
                        If d.HasChanges Then
                            hasChanges = True
                            'Retrieve the set of fields that has changed.
                            lstFields.AddRange(d.GetNames())
                        End If
                    Next

                    ' Several sources may report the same name, and duplicates are kept.
                    p.Fields = lstFields.ToArray()

                    If waiting Then
                        m_Composition.AddTask(Me)
                        Exit Sub
                    End If

                    ' With no changed source the storyboards are skipped; Completed then ends
                    ' every source, because Data has not been emptied.
                    If Not hasChanges Then
                        p.State = PendingUpdateState.Completed
                    Else
                        p.State = PendingUpdateState.InTransition
                    End If

                Case PendingUpdateState.InTransition
                    'Invoke in transition on the composition
                    If m_Composition.GetClock().Running Then
                        If m_Composition.TimelineState = GraphicsTimelineState.Running Then
                            'If the composition is running, then run the DataChangeIn event if they have continous loops all the other event must be stopped... 
                            If m_Composition.TimelineType = GraphicsEventType.DataChangeIn Then
                                p.InTimeline = m_Composition.Timeline
                                p.State = PendingUpdateState.InTransitionWait
                            Else
                                p.State = PendingUpdateState.OutTransition
                            End If
                        Else
                            'If the composition is NOT running, then run the DataChangeIn event.
                            If m_Composition.HasAnimations(GraphicsEventType.DataChangeIn, p.Fields) Then
                                p.InTimeline = m_Composition.BeginStoryboard(GraphicsEventType.DataChangeIn, p.Fields)
                                p.State = PendingUpdateState.InTransitionWait
                            Else
                                p.State = PendingUpdateState.OutTransition
                            End If

                            ' The out storyboard starts together with the in storyboard, but it is
                            ' only waited on after the sources have ended.
                            If m_Composition.HasAnimations(GraphicsEventType.DataChangeOut, p.Fields) Then
                                p.OutTimeline = m_Composition.BeginStoryboard(GraphicsEventType.DataChangeOut, p.Fields)
                            End If
                        End If
                    Else
                        p.State = PendingUpdateState.OutTransition
                    End If

                Case PendingUpdateState.InTransitionWait
                    ' Both paths into this state set InTimeline first.
                    If Not p.InTimeline.StoppedOrHolding Then
                        m_Composition.AddTask(Me)
                        Exit Sub
                    Else
                        p.State = PendingUpdateState.OutTransition
                    End If
                Case PendingUpdateState.OutTransition
                    'Call this only once...
                    For Each d As IGraphicsData In p.Data
                        d.EndUpdate()
                    Next
                    ' Every source has had its EndUpdate, so Completed ends none again.
                    p.Data = {}

                    ' OutTimeline is only set when the composition was not running, so the running
                    ' path goes straight to Completed.
                    If p.OutTimeline IsNot Nothing Then
                        p.State = PendingUpdateState.OutTransitionWait
                    Else
                        p.State = PendingUpdateState.Completed
                    End If

                Case PendingUpdateState.OutTransitionWait
                    If Not p.OutTimeline.StoppedOrHolding Then
                        m_Composition.AddTask(Me)
                        Exit Sub
                    Else
                        p.State = PendingUpdateState.Completed
                    End If

                Case PendingUpdateState.Completed
                    ' Data holds sources only on the path from Begin with no changes; after
                    ' OutTransition it is empty.
                    For Each d As IGraphicsData In p.Data
                        d.EndUpdate()
                    Next
                    ' Clearing this lets the next BeginUpdate start a new update.
                    m_PendingUpdate = Nothing
                    Exit Do
                ' Any state not listed above goes straight to Completed.
                Case Else
                    p.State = PendingUpdateState.Completed
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Gathers the sources again and returns the item from the first source whose names include the
    ''' name exactly, or Nothing when no source has it.
    ''' </summary>
    Public Function GetItem(name As String) As IGraphicsDataItem Implements IGraphicsData.GetItem
        For Each data As IGraphicsData In Me.GetAllData()
            Dim lst As String() = data.GetNames()
            For Each nm In lst
                If nm = name Then
                    Return data.GetItem(nm)
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Joins the names of every source in GetAllData order, keeping duplicates.
    ''' </summary>
    Public Function GetNames() As String() Implements IGraphicsData.GetNames
        Dim lst As New List(Of String)()
        For Each data As IGraphicsData In Me.GetAllData()
            lst.AddRange(data.GetNames())
        Next
        Return lst.ToArray()
    End Function

End Class

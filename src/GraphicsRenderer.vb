''' <summary>
''' Drives the registered instances from one background thread at the device frame rate. On each
''' pass, while holding the list lock, it renders them all, composes them all and presents them all.
''' A pass counts toward FPS when any Present returns True. The thread then sleeps in 1 ms steps
''' until the schedule catches up.
''' </summary>
Public Class GraphicsRenderer
    Inherits GraphicsBase
    Private m_Instances As New List(Of GraphicsInstance)
    Private m_Thread As Threading.Thread
    Private m_ThreadExit As Boolean = False
    Private m_FPS As Integer = 0
    ''' <summary>
    ''' The loop treats this value as TimeSpan ticks.
    ''' </summary>
    Private m_Interval As Integer
    Public Sub New(ByVal d As GraphicsDevice)
        m_Interval = d.FrameRate.ToInterval
        m_Thread = New System.Threading.Thread(AddressOf RenderThread)
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub
    Public Sub AddInstance(ByVal i As GraphicsInstance)
        SyncLock m_Instances
            m_Instances.Add(i)
        End SyncLock
    End Sub
    Public Sub RemoveInstance(ByVal i As GraphicsInstance)
        SyncLock m_Instances
            m_Instances.Remove(i)
        End SyncLock
    End Sub
    Public ReadOnly Property FPS() As Integer
        Get
            ' Exchange returns the count and resets it in one step, so each read gives the
            ' presented passes since the previous read.
            Return Threading.Interlocked.Exchange(m_FPS, 0)
        End Get
    End Property
    Private Sub RenderThread()
        Try
            Dim avgInterval As Long = 0
            Dim sw As Stopwatch = Stopwatch.StartNew
            Dim drawn As Boolean = False
            While Not m_ThreadExit
                drawn = False
                ' Three separate loops ensure every instance renders before any composes and all
                ' compose before any presents. AddInstance and RemoveInstance wait until the pass
                ' finishes.
                SyncLock (m_Instances)
                    For Each i As GraphicsInstance In m_Instances
                        i.Render()
                    Next
                    For Each i As GraphicsInstance In m_Instances
                        i.Compose()
                    Next
                    For Each i As GraphicsInstance In m_Instances
                        If i.Present Then drawn = True
                    Next
                End SyncLock
                If (drawn) Then Threading.Interlocked.Increment(m_FPS)
                ' avgInterval is the absolute deadline of the next pass, measured from the start.
                ' If a pass overruns, the following passes skip sleeping until the schedule
                ' catches up. Example: with 40 ms frames, the deadline after three passes is 120
                ' ms, so no sleep happens if 130 ms have elapsed.
                avgInterval += m_Interval
                Do While avgInterval > (sw.ElapsedMilliseconds * TimeSpan.TicksPerMillisecond)
                    Threading.Thread.Sleep(1)
                Loop
            End While
        Catch ex As Exception
            ' Any exception ends the thread after it is logged, and no further passes run.
            GraphicsLogging.WriteError(ex, "GraphicsRenderer.Thread")
        End Try
    End Sub
    Protected Overrides Sub DisposeInternal()
        If m_Thread IsNot Nothing Then
            ' The flag is checked once per pass, and Join waits for the current pass to finish.
            m_ThreadExit = True
            m_Thread.Join()
            m_Thread = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class

''' <summary>
''' Hands rendered frames to a consumer through a pool of five readable surfaces. FrameRendered
''' takes a free surface from the write queue, copies the frame into it, moves it to the read queue
''' and signals m_ReadyEvent. The consumer takes the oldest ready surface with GetSurface or Lock
''' and hands it back as free with ReturnSurface or Unlock. Only one surface can be held at a time.
''' When no free surface is left, incoming frames are dropped.
''' </summary>
Public Class GraphicsMemoryDestination
    Inherits GraphicsDestination
    Private m_LocalSurfaces() As GraphicsSurface
    Private m_WriteQueue As New Queue(Of GraphicsSurface)
    Private m_ReadQueue As New Queue(Of GraphicsSurface)
    Private m_Context As GraphicsContext
    Private m_Size As GraphicsSize
    Private m_ReadyEvent As New Threading.AutoResetEvent(False)
    Private m_CurrentSurface As GraphicsSurface
    ''' <summary>
    ''' Disposes the pooled surfaces and clears both queues, so any surface still held by the
    ''' consumer is disposed as well.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_LocalSurfaces IsNot Nothing Then
            For Each s As GraphicsSurface In m_LocalSurfaces
                If s IsNot Nothing Then s.Dispose()
            Next
            m_LocalSurfaces = Nothing
        End If
        If m_WriteQueue IsNot Nothing Then m_WriteQueue.Clear()
        If m_ReadQueue IsNot Nothing Then m_ReadQueue.Clear()
        If m_ReadyEvent IsNot Nothing Then
            m_ReadyEvent.Close()
            m_ReadyEvent = Nothing
        End If
        m_CurrentSurface = Nothing
        m_Context = Nothing
        MyBase.DisposeInternal()
    End Sub
    Public Overrides Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
        CreateSurface(rt)
        Dim s As GraphicsSurface = Nothing
        SyncLock m_WriteQueue
            If m_WriteQueue.Count > 0 Then s = m_WriteQueue.Dequeue
        End SyncLock
        ' With no free surface the frame is skipped without blocking the render thread.
        If s IsNot Nothing Then
            m_Context.CopySurface(rt.Surface, s)
            SyncLock m_ReadQueue
                m_ReadQueue.Enqueue(s)
            End SyncLock
            m_ReadyEvent.Set()
        End If
    End Sub
    Public Sub New(ByVal dev As GraphicsDevice)
        MyBase.New(dev)
        m_Context = dev.GetContext
    End Sub
    Private Sub CreateSurface(ByVal rt As GraphicsRenderTarget)
        ' An empty m_Size marks the first frame; the pool is sized from that target and is never
        ' resized afterwards.
        If (m_Size = GraphicsSize.Empty) Then
            m_Size = rt.Surface.Size
            ' ReDim with upper bound 4 gives indices 0 to 4, which is five surfaces.
            ReDim m_LocalSurfaces(4)
            For i As Integer = 0 To m_LocalSurfaces.Length - 1
                Dim sp As New GraphicsSurfaceProperties
                sp.Size = m_Size
                sp.Type = GraphicsSurfaceType.Read
                m_LocalSurfaces(i) = m_Device.CreateSurface(sp)
                SyncLock m_WriteQueue
                    m_WriteQueue.Enqueue(m_LocalSurfaces(i))
                End SyncLock
            Next
        End If
    End Sub
    ''' <summary>
    ''' Read without taking the lock, so the count is only a snapshot.
    ''' </summary>
    Public ReadOnly Property ReadyCount() As Integer
        Get
            Return m_ReadQueue.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when no ready surface was obtained; otherwise the surface stays held until
    ''' Unlock.
    ''' </summary>
    Public Function Lock() As GraphicsData
        GetSurface()
        If m_CurrentSurface IsNot Nothing Then
            Dim p As IntPtr = m_CurrentSurface.Lock()
            Dim gd As New GraphicsData()
            gd.Size = m_CurrentSurface.Size
            gd.Stride = m_CurrentSurface.Stride
            gd.Data = p
            Return gd
        Else
            Return Nothing
        End If
    End Function
    Public Sub Unlock()
        If m_CurrentSurface IsNot Nothing Then
            m_CurrentSurface.Unlock()
            ' The surface is unlocked before it goes back into the free pool.
            ReturnSurface()
        End If
    End Sub
    Public Function GetSurface() As GraphicsSurface
        ' A surface already held must be returned through ReturnSurface or Unlock before another
        ' is taken.
        If m_CurrentSurface IsNot Nothing Then Throw New GraphicsException("Already locked")
        ' Waits without a timeout. If the queue is still empty after the wait, m_CurrentSurface
        ' stays Nothing and Nothing is returned.
        If m_ReadQueue.Count = 0 Then m_ReadyEvent.WaitOne()
        SyncLock m_ReadQueue
            If m_ReadQueue.Count > 0 Then m_CurrentSurface = m_ReadQueue.Dequeue
        End SyncLock
        Return m_CurrentSurface
    End Function
    Public Sub ReturnSurface()
        If m_CurrentSurface IsNot Nothing Then
            SyncLock m_WriteQueue
                m_WriteQueue.Enqueue(m_CurrentSurface)
            End SyncLock
            m_CurrentSurface = Nothing
        End If
    End Sub
End Class

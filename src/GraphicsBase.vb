''' <summary>
''' Base for disposable engine classes. Dispose runs DisposeInternal once, and the base
''' DisposeInternal disposes everything registered with AddDisp. A second Dispose does nothing.
''' </summary>
Public MustInherit Class GraphicsBase
    Implements IDisposable

    Private m_Disposables As New List(Of IDisposable)
    Private m_Disposed As Boolean = False

    Protected Sub AddDisp(d As IDisposable)
        If d IsNot Nothing Then m_Disposables.Add(d)
    End Sub

    Protected Overridable Sub DisposeInternal()
        For Each d As IDisposable In m_Disposables
            d.Dispose()
        Next
        m_Disposables.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        DisposeInternal()
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' A plain object to SyncLock on.
''' </summary>
Public Class GraphicsLock
End Class

Public Class GraphicsLogging
    ''' <summary>
    ''' Writes the error and where it happened to the trace listeners.
    ''' </summary>
    Public Shared Sub WriteError(ex As Exception, source As String)
        Trace.WriteLine(source & ": " & ex.ToString())
    End Sub
End Class

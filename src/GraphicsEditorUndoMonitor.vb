Option Strict On

''' <summary>
''' Wrap in Using. Begin runs on creation and Commit on Dispose. With xml True, the whole object is
''' recorded once; otherwise each property change is recorded with its previous value until Dispose.
''' </summary>
Public Class GraphicsEditorUndoMonitor
    Implements IDisposable

    Private m_Undo As GraphicsEditorUndo
    Private WithEvents m_Object As GraphicsObject

    Public Sub New(u As GraphicsEditorUndo, szDescription As String, o As GraphicsObject, xml As Boolean)
        m_Undo = u
        u.Begin(szDescription)
        If xml Then
            u.Add(o, GraphicsEditorChangeType.ChangeObject)
        Else
            'Attach
            m_Object = o
        End If
    End Sub

    Private Sub m_Object_PropertyChanged(sender As Object, e As GraphicsPropertyEventArgs) Handles m_Object.PropertyChanged
        Dim pth As GraphicsProperty = Nothing
        Dim name As String = e.GetSourceName(pth)
        Dim prop As GraphicsProperty = e.GetProperty()
        If String.IsNullOrEmpty(name) Then Return
        If prop Is Nothing Then Return

        'Add to undo
        m_Undo.Add(m_Object, name, prop.PreviousValue)

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Detaching stops further change handling before the set is committed. A second
            ' Dispose commits nothing.
            m_Object = Nothing
            m_Undo.Commit(False)
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class

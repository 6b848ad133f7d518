''' <summary>
''' The frame clock of a composition and its layers. Tick raises FrameTick while the clock runs;
''' Start raises ClockRestart.
''' </summary>
Public Class GraphicsClock
    Private m_Running As Boolean = False

    Public Event FrameTick(sender As Object, e As EventArgs)
    Public Event ClockRestart(sender As Object, e As EventArgs)

    Public ReadOnly Property Running As Boolean
        Get
            Return m_Running
        End Get
    End Property

    Public Sub Start()
        m_Running = True
        RaiseEvent ClockRestart(Me, EventArgs.Empty)
    End Sub

    Public Sub [Stop]()
        m_Running = False
    End Sub

    Public Sub Tick()
        If m_Running Then RaiseEvent FrameTick(Me, EventArgs.Empty)
    End Sub
End Class

''' <summary>
''' Passes a rate of 60 over 1 to the base and m_FPS to every DummyDevice.
''' </summary>
Public Class DummyFactory
    Inherits GraphicsFactory

    Public Sub New()
        MyBase.New(New GraphicsRational(60, 1))
    End Sub
    Public Overrides Function CreateDevice() As GraphicsDevice
        Return New DummyDevice(m_FPS)
    End Function
End Class

' Event data pairing a graphics object with a property event argument, both set when constructed.
Option Strict On

Public Class GraphicsObjectEventArgs
    Inherits EventArgs

    Public [Object] As GraphicsObject
    Public PropertyEvent As GraphicsPropertyEventArgs

    Public Sub New(ob As GraphicsObject, e As GraphicsPropertyEventArgs)
        [Object] = ob
        PropertyEvent = e
    End Sub

End Class

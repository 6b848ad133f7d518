''' <summary>
''' Adds nothing; its properties go straight to GraphicsSurface.
''' </summary>
Public Class DummySurface
    Inherits GraphicsSurface

    Public Sub New(props As GraphicsSurfaceProperties)
        MyBase.New(props)
    End Sub

End Class

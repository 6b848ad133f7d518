''' <summary>
''' Exception type for graphics errors, carrying only a message.
''' </summary>
Public Class GraphicsException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

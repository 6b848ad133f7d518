' Ignores cursor and clipboard changes and always reports an empty clipboard.
Imports System

Public Class DummyUserInterface
    Inherits GraphicsUserInterface
    Public Overrides Sub SetCursor(c As GraphicsCursor)
    End Sub

    Public Overrides Sub SetClipboard(value As String)
    End Sub

    Public Overrides Function GetClipboard() As String
        Return ""
    End Function


End Class

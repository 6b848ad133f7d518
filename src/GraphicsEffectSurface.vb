''' <summary>
''' Abstract base whose subclasses supply their surface rectangle through GetRectangle.
''' </summary>
Public MustInherit Class GraphicsEffectSurface
    Inherits GraphicsBase

    Public MustOverride Function GetRectangle() As GraphicsRectangleF

End Class

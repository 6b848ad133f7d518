''' <summary>
''' The engine's enumerations. Where a zero value is listed first it is the neutral default.
''' </summary>
Public Enum GraphicsDirection
    Left
    Top
    Right
    Bottom
    TopLeft
    TopRight
    BottomLeft
    BottomRight
    Center
End Enum

Public Enum GraphicsAnimationBuilderType
    Fixed
    Continuous
End Enum

Public Enum GraphicsEventType
    DataChangeIn
    DataChangeOut
End Enum

Public Enum GraphicsAnimationAction
    None
    Hold
End Enum

Public Enum GraphicsInterpolation
    Linear
    BounceIn
    BounceOut
End Enum

Public Enum GraphicsTimelineState
    Stopped
    Running
End Enum

<Flags()> Public Enum GraphicsDataFlags
    None = 0
    Seen = 1
End Enum

Public Enum GraphicsDataType
    Text
    Image
End Enum

Public Enum GraphicsPerspective
    None
    Offset
End Enum

Public Enum GraphicsQuality
    High
    Low
End Enum

Public Enum GraphicsSurfaceType
    Render
    Read
End Enum

Public Enum GraphicsCursor
    Arrow
    SizeNWSE
    SizeNS
    SizeNESW
    SizeWE
End Enum

Public Enum GraphicsDashStyle
    Solid
    Dash
End Enum

Public Enum GraphicsBrushType
    Color
End Enum

Public Enum GraphicsVerticalAlign
    Top
    Center
    Bottom
End Enum

Public Enum GraphicsTextAlign
    Left
    Center
    Right
End Enum

Public Enum GraphicsWordWrapping
    Wrap
    NoWrap
End Enum

''' <summary>
''' Render is compared with =, so it is never combined with other values.
''' </summary>
Public Enum InvalidatedType
    None
    Render
End Enum

Public Enum GraphicsAlignmentMode
    None
    Location
    TopLeftSize
    TopSize
    TopRightSize
    LeftSize
    RightSize
    BottomLeftSize
    BottomSize
    BottomRightSize
End Enum

Public Enum GraphicsEditorChangeType
    ChangeObject
End Enum

''' <summary>
''' Add records an event item that was added at an index, Remove one that was taken from it.
''' </summary>
Public Enum GraphicsEditorChangeStoryboardType
    Add
    Remove
End Enum

Public Enum GraphicsEffectType
    None
    Blur
    Shadow
End Enum

Public Enum GraphicsEffectMode
    Replace
    Add
End Enum

Public Enum GraphicsFontWeight
    Normal = 400
    Bold = 700
End Enum

Public Enum GraphicsFontStyle
    Normal
    Italic
End Enum

Public Enum GraphicsFormat
    HD720
    HD1080
    UHD2160
End Enum

Public Enum GraphicsGeometryType
    Plane
    Cube
    Triangle
End Enum

<Flags()> Public Enum GraphicsXMLFlags
    None = 0
    IncludeDefault = 1
End Enum

Public Enum GraphicsTickerDirection
    Left
    Right
    Top
    Bottom
End Enum

Public Enum GraphicsTickerType
    Replace
    Add
End Enum

Public Enum GraphicsAutoSize
    None
    Width
    Height
End Enum

<Flags()> Public Enum GraphicsTextEffect
    None = 0
    SingleLine = 1
End Enum

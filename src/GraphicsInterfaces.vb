''' <summary>
''' The parent chain for change notices. SetParent may receive Nothing.
''' </summary>
Public Interface IChangeEvent
    Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
    Sub SetParent(e As IChangeEvent)
End Interface

''' <summary>
''' Whatever animates a property. When it goes inactive the property shows its static value again.
''' </summary>
Public Interface IChangeSource
    Event ActiveChanged(sender As Object, e As EventArgs)
    ReadOnly Property IsActive As Boolean
End Interface

Public Interface IGraphicsData
    ReadOnly Property Name As String
    Sub BeginUpdate()
    Sub EndUpdate()
    ReadOnly Property Waiting As Boolean
    ReadOnly Property HasChanges As Boolean
    Function GetItem(name As String) As IGraphicsDataItem
    Function GetNames() As String()
End Interface

Public Interface IGraphicsDataItem
    ReadOnly Property Type As GraphicsDataType
    ReadOnly Property Name As String
    Sub SetInitialValue(value As String)
    Property Value As String
    Function GetInterface(t As Type) As IGraphicsInterface
    ReadOnly Property Flags As GraphicsDataFlags
End Interface

''' <summary>
''' Work queued on a composition and run on a later frame.
''' </summary>
Public Interface IGraphicsTask
    Sub Process()
End Interface

Public Interface IGraphicsInterface
End Interface

Public Interface IGraphicsFont
    Inherits IGraphicsInterface
End Interface

Public Interface IGraphicsObject
    Inherits IGraphicsInterface
End Interface

Public Interface IGraphicsTicker
    Inherits IGraphicsInterface
    Property Speed As Single
    Property Direction As GraphicsTickerDirection
    Property Type As GraphicsTickerType
End Interface

''' <summary>
''' Base for text objects: the text, its formatting and fill, and a data source whose "Text" item
''' feeds the text. The text is laid out by the device (SetText) into a surface of the object's size.
''' </summary>
Public MustInherit Class TextObjectBase
    Inherits GraphicsObject
    Implements IGraphicsFont

    Public Const TEXT_PROPERTY As String = "Text"
    Public Const FILL_PROPERTY As String = "Fill"
    Public Const FONT_SIZE_PROPERTY As String = "FontSize"
    Public Const TEXT_ALIGN_PROPERTY As String = "TextAlign"
    Public Const VERTICAL_ALIGN_PROPERTY As String = "VerticalAlign"
    Public Const WORD_WRAPPING_PROPERTY As String = "WordWrapping"
    Public Const AUTO_SIZE_PROPERTY As String = "AutoSize"
    Public Const TEXT_EFFECT_PROPERTY As String = "TextEffect"
    Public Const LOCKED_PROPERTY As String = "Locked"

    ''' <summary>
    ''' Changing any of these lays out the current text again, through OnPropertyChanged. Text, Fill
    ''' and Locked are not in the list.
    ''' </summary>
    Private Shared ReadOnly FormatProperties As String() = {FONT_SIZE_PROPERTY, TEXT_ALIGN_PROPERTY, VERTICAL_ALIGN_PROPERTY, WORD_WRAPPING_PROPERTY, AUTO_SIZE_PROPERTY, TEXT_EFFECT_PROPERTY}

    ''' <summary>
    ''' Data source holding a single "Text" item. Process drains its pending changes.
    ''' </summary>
    Protected m_Data As GraphicsDataImpl
    Protected m_Surface As GraphicsSurface
    ''' <summary>
    ''' Current layout from the device, replaced by each SetText and drawn by OnRender. It is
    ''' Nothing when the device lays out nothing.
    ''' </summary>
    Private m_Text As GraphicsText

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(TEXT_PROPERTY, "")
        ' Each text object gets its own brush in the same composition, white by default.
        AddProperty(FILL_PROPERTY, New GraphicsBrush(c))
        AddProperty(FONT_SIZE_PROPERTY, 24.0F)
        AddProperty(TEXT_ALIGN_PROPERTY, GraphicsTextAlign.Left)
        AddProperty(VERTICAL_ALIGN_PROPERTY, GraphicsVerticalAlign.Top)
        AddProperty(WORD_WRAPPING_PROPERTY, GraphicsWordWrapping.Wrap)
        AddProperty(AUTO_SIZE_PROPERTY, GraphicsAutoSize.None)
        AddProperty(TEXT_EFFECT_PROPERTY, GraphicsTextEffect.None)
        ' This runs while the base constructor chain is still working. An override runs before the
        ' derived class's own constructor body, so it must not depend on fields that body sets.
        AddProperty(LOCKED_PROPERTY, GetDefaultLockedValue())
        m_Data = New GraphicsDataImpl(Me)
        ' Added after all properties are registered. The item starts empty to match the Text
        ' property.
        m_Data.Add(TEXT_PROPERTY, GraphicsDataType.Text, Me, Nothing, "")
    End Sub

    ''' <summary>
    ''' The starting value of Locked.
    ''' </summary>
    Protected Overridable Function GetDefaultLockedValue() As Boolean
        Return True
    End Function

    Public Property Text As String
        Get
            Return GetProperty(TEXT_PROPERTY).Value
        End Get
        Set(value As String)
            ' Goes through SetTextData so the data item and the layout follow every assignment,
            ' not just the stored value.
            SetTextData(value)
        End Set
    End Property

    Public ReadOnly Property Fill As GraphicsBrush
        Get
            Return GetProperty(FILL_PROPERTY).Value
        End Get
    End Property

    Public Property FontSize As Single
        Get
            Return GetPropertySingle(FONT_SIZE_PROPERTY)
        End Get
        Set(value As Single)
            SetPropertySingle(FONT_SIZE_PROPERTY, value)
        End Set
    End Property

    Public Property TextAlign As GraphicsTextAlign
        Get
            Return GetProperty(TEXT_ALIGN_PROPERTY).Value
        End Get
        Set(value As GraphicsTextAlign)
            GetProperty(TEXT_ALIGN_PROPERTY).Value = value
        End Set
    End Property

    Public Property VerticalAlign As GraphicsVerticalAlign
        Get
            Return GetProperty(VERTICAL_ALIGN_PROPERTY).Value
        End Get
        Set(value As GraphicsVerticalAlign)
            GetProperty(VERTICAL_ALIGN_PROPERTY).Value = value
        End Set
    End Property

    Public Property WordWrapping As GraphicsWordWrapping
        Get
            Return GetProperty(WORD_WRAPPING_PROPERTY).Value
        End Get
        Set(value As GraphicsWordWrapping)
            GetProperty(WORD_WRAPPING_PROPERTY).Value = value
        End Set
    End Property

    Public Property AutoSize As GraphicsAutoSize
        Get
            Return GetProperty(AUTO_SIZE_PROPERTY).Value
        End Get
        Set(value As GraphicsAutoSize)
            GetProperty(AUTO_SIZE_PROPERTY).Value = value
        End Set
    End Property

    Public Property TextEffect As GraphicsTextEffect
        Get
            Return GetProperty(TEXT_EFFECT_PROPERTY).Value
        End Get
        Set(value As GraphicsTextEffect)
            GetProperty(TEXT_EFFECT_PROPERTY).Value = value
        End Set
    End Property

    Public Function ToProperties() As GraphicsTextProperties
        ' Size comes from the object's current Width and Height, and Color from the fill brush, so
        ' the layout box matches the object.
        Return New GraphicsTextProperties With {.FontSize = FontSize, .TextAlign = TextAlign, .VerticalAlign = VerticalAlign,
            .WordWrapping = WordWrapping, .AutoSize = AutoSize, .TextEffect = TextEffect, .Color = Fill.Color,
            .Text = Text, .Size = New GraphicsVector2(Width, Height)}
    End Function

    ''' <summary>
    ''' Copies the formatting; the text and the size stay.
    ''' </summary>
    Public Sub FromProperties(p As GraphicsTextProperties)
        ' Each of these assignments can fire OnPropertyChanged and lay out the text again, so one
        ' call can lay out up to six times.
        FontSize = p.FontSize
        TextAlign = p.TextAlign
        VerticalAlign = p.VerticalAlign
        WordWrapping = p.WordWrapping
        AutoSize = p.AutoSize
        TextEffect = p.TextEffect
        ' This changes the brush object, not a property of this object, so it does not trigger a
        ' relayout here.
        Fill.Color = p.Color
    End Sub

#Region "Data"
    Public Overrides Function GetData() As IGraphicsData
        Return m_Data
    End Function

    ''' <summary>
    ''' Hands each pending batch of changed data items to OnProcessTextData, oldest first.
    ''' </summary>
    Public Overrides Sub Process()
        ' Loops until GetNextPendingItems returns Nothing, so batches queued while one is being
        ' handled are also handled in this call.
        Dim items As IGraphicsDataItem() = m_Data.GetNextPendingItems()
        Do While items IsNot Nothing
            OnProcessTextData(items)
            items = m_Data.GetNextPendingItems()
        Loop
    End Sub

    Protected Overridable Sub OnProcessTextData(i() As IGraphicsDataItem)
        For Each itm As IGraphicsDataItem In i
            ' Items of other types are skipped; derived classes can override this method to handle
            ' them.
            If itm.Type = GraphicsDataType.Text Then SetTextData(itm.Value)
        Next
    End Sub
#End Region

#Region "Text layout"
    ''' <summary>
    ''' Stores the text, keeps the data item's value in step with it and lays it out.
    ''' </summary>
    Protected Overridable Sub SetTextData(value As String)
        ' The property is stored first, then the data item is kept in step, then the text is laid
        ' out with the new value.
        GetProperty(TEXT_PROPERTY).Value = value
        m_Data.UpdateValue(TEXT_PROPERTY, value)
        SetText(value)
    End Sub

    ''' <summary>
    ''' Lays the text out on the device. With AutoSize the laid-out width or height becomes the
    ''' object's; a device that lays out nothing leaves the size as it is.
    ''' </summary>
    Protected Overridable Sub SetText(value As String)
        ' The old layout is released before the new one is made, so only one is held at a time.
        If m_Text IsNot Nothing Then m_Text.Dispose()
        Dim p As GraphicsTextProperties = ToProperties()
        ' The given value replaces the Text that ToProperties read, so ResetText and SetTextData
        ' can share this path.
        p.Text = value
        m_Text = m_Composition.Device.CreateText(p)
        If m_Text IsNot Nothing Then
            ' Example: text laid out 120 wide in a 300-wide box sets Width to 120. Width and
            ' Height are not in FormatProperties, so this does not start another layout here.
            If AutoSize = GraphicsAutoSize.Width Then Width = m_Text.Size.X
            If AutoSize = GraphicsAutoSize.Height Then Height = m_Text.Size.Y
        End If
    End Sub

    Protected Overridable Sub ResetText()
        ' Lays out the stored text again with the current formatting.
        SetText(Text)
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Only events with no Source and a formatting property name cause a relayout.
        If e.Source Is Nothing AndAlso FormatProperties.Contains(e.Property.Name) Then ResetText()
    End Sub
#End Region

#Region "Render"
    Protected Overrides Sub CreateSurface()
        ' CInt rounds, so 120.4 × 30.6 gives a 120 × 31 surface. The surface is remade only when
        ' that rounded size changes, and the old one is disposed first.
        Dim sz As New GraphicsSize(CInt(Width), CInt(Height))
        If m_Surface Is Nothing OrElse m_Surface.Size <> sz Then
            If m_Surface IsNot Nothing Then m_Surface.Dispose()
            m_Surface = m_Composition.Device.CreateSurface(New GraphicsSurfaceProperties With {.Size = sz})
        End If
    End Sub

    Protected Overrides Sub OnRender(ctx As GraphicsContext)
        ctx.BeginRender(m_Surface)
        ' Cleared to transparent every render so earlier text does not show through.
        ctx.Clear(m_Surface, ColorF.Transparent)
        ' Drawn at the surface's top-left. Alignment inside the box is already part of the layout.
        If m_Text IsNot Nothing Then ctx.DrawText(m_Text, 0, 0)
        ctx.EndRender()
    End Sub

    Protected Overrides Function GetSurface() As GraphicsSurface
        Return m_Surface
    End Function
#End Region

    Protected Overrides Sub DisposeInternal()
        ' Held under the object's lock so disposal does not overlap other work that takes m_Lock.
        ' The layout and surface are released first, then the base.
        SyncLock m_Lock
            If m_Text IsNot Nothing Then m_Text.Dispose()
            If m_Surface IsNot Nothing Then m_Surface.Dispose()
            MyBase.DisposeInternal()
        End SyncLock
    End Sub
End Class

<GraphicsXMLAttribute("Text", True)>
Public Class TextObject
    Inherits TextObjectBase

    Public Sub New(c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class

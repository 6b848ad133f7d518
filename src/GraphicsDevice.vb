Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Makes devices that run at the factory's frame rate.
''' </summary>
Public MustInherit Class GraphicsFactory
    Protected m_FPS As GraphicsRational

    Public Sub New(fps As GraphicsRational)
        m_FPS = fps
    End Sub

    Public MustOverride Function CreateDevice() As GraphicsDevice
End Class

''' <summary>
''' A rendering device: it makes surfaces and resources and hands out its context.
''' </summary>
Public MustInherit Class GraphicsDevice
    Private m_FrameRate As GraphicsRational

    Public Sub New(fps As GraphicsRational)
        m_FrameRate = fps
    End Sub

    Public ReadOnly Property FrameRate As GraphicsRational
        Get
            Return m_FrameRate
        End Get
    End Property

    Public MustOverride Function CreateSurface(props As GraphicsSurfaceProperties) As GraphicsSurface
    Public MustOverride Function CreateVertexBuffer(v As GraphicsVertexDescription) As GraphicsVertexBufferResource
    Public MustOverride Function CreateTransform(props As GraphicsTransformProperties) As GraphicsTransformResource
    Public MustOverride Function GetContext() As GraphicsContext
    Public MustOverride Function CreateBitmap(filename As String) As GraphicsBitmapResource
    Public MustOverride Function CreateBitmap(filename As String, s As Stream) As GraphicsBitmapResource
    Public MustOverride Function CreateBitmap(s As GraphicsSurface) As GraphicsBitmapResource
    Public MustOverride Function CreateBitmap(props As GraphicsBitmapGeneratorProperties) As GraphicsBitmapResource
    Public MustOverride Function CreateText(props As GraphicsTextProperties) As GraphicsText
    Public MustOverride Function CreateBrush(props As GraphicsBrushProperties) As GraphicsBrushResource
    Public MustOverride Function CreateSwapChain(w As GraphicsWindow) As GraphicsSwapChain
    Public MustOverride Function CreateStrokeStyle(props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
    Public MustOverride Function CreateEffect(props As GraphicsEffectProperties) As GraphicsEffectResource
    Public MustOverride Function CreateEffectsSurface(s As GraphicsSurface) As GraphicsEffectSurface
    Public MustOverride Function GetFontFamilyNames() As String()
    Public MustOverride Function CreateTextVertex(props As GraphicsTextPropertiesBase, text As String) As GraphicsVertexDescription
    Public MustOverride Function GetUserInterface() As GraphicsUserInterface
    Public MustOverride Function CreateShape(props As GraphicsShapeProperties) As GraphicsShapeResource
    Public MustOverride Function GetFonts() As GraphicsFont()
End Class

''' <summary>
''' Draws into surfaces (BeginRender..EndRender) and composes onto a render target
''' (BeginCompose..EndCompose).
''' </summary>
Public MustInherit Class GraphicsContext
    Protected m_Device As GraphicsDevice

    Public Sub New(dev As GraphicsDevice)
        m_Device = dev
    End Sub

    Public MustOverride Sub BeginRender(s As GraphicsSurface)
    Public MustOverride Sub EndRender()
    Public MustOverride Sub BeginCompose(rt As GraphicsRenderTarget)
    Public MustOverride Sub EndCompose()
    Public MustOverride Sub Clear(s As GraphicsSurface, c As ColorF)
    Public MustOverride Sub CopySurface(src As GraphicsSurface, dst As GraphicsSurface)
    Public MustOverride Sub DrawBitmap(props As GraphicsBitmapProperties)
    Public MustOverride Sub DrawText(t As GraphicsText, x As Single, y As Single)
    Public MustOverride Sub DrawRectangle(props As GraphicsRectangleProperties)
    Public MustOverride Sub FillRectangle(props As GraphicsRectangleProperties)
    Public MustOverride Sub DrawModel(props As GraphicsModelProperties)
    Public MustOverride Sub DrawEllipse(props As GraphicsEllipseProperties)
    Public MustOverride Sub FillEllipse(props As GraphicsEllipseProperties)
    Public MustOverride Sub DrawLine(props As GraphicsLineProperties)
    Public MustOverride Sub DrawEffect(props As GraphicsDrawEffectProperties)
    Public MustOverride Sub DrawFillShape(props As GraphicsDrawShapeProperties)
End Class

''' <summary>
''' A surface of Width x Height pixels of 4 bytes each, kept in memory. Lock pins the buffer and
''' returns its address until Unlock; ToStream writes the buffer's bytes.
''' </summary>
Public Class GraphicsSurface
    Inherits GraphicsBase

    Private m_Properties As GraphicsSurfaceProperties
    Private m_Buffer As Byte()
    Private m_Handle As GCHandle

    Public Sub New(props As GraphicsSurfaceProperties)
        m_Properties = props
        ReDim m_Buffer(Math.Max(0, props.Size.Width * props.Size.Height * 4) - 1)
    End Sub

    Public ReadOnly Property Properties As GraphicsSurfaceProperties
        Get
            Return m_Properties
        End Get
    End Property

    Public ReadOnly Property Size As GraphicsSize
        Get
            Return m_Properties.Size
        End Get
    End Property

    Public ReadOnly Property Stride As Integer
        Get
            Return m_Properties.Size.Width * 4
        End Get
    End Property

    Public Function Lock() As IntPtr
        If Not m_Handle.IsAllocated Then m_Handle = GCHandle.Alloc(m_Buffer, GCHandleType.Pinned)
        Return m_Handle.AddrOfPinnedObject()
    End Function

    Public Sub Unlock()
        If m_Handle.IsAllocated Then m_Handle.Free()
    End Sub

    Public Sub ToStream(s As Stream)
        s.Write(m_Buffer, 0, m_Buffer.Length)
    End Sub

    Protected Overrides Sub DisposeInternal()
        Unlock()
        MyBase.DisposeInternal()
    End Sub
End Class

Public Class GraphicsRenderTarget
    Private m_Surface As GraphicsSurface

    Public Sub New(s As GraphicsSurface)
        m_Surface = s
    End Sub

    Public ReadOnly Property Surface As GraphicsSurface
        Get
            Return m_Surface
        End Get
    End Property

    Public Property BackgroundColor As ColorF
End Class

''' <summary>
''' The host's window, as far as a swap chain needs it. The host sets ClientSize when the window
''' is resized.
''' </summary>
Public Class GraphicsWindow
    Public Sub New(clientSize As GraphicsSize)
        Me.ClientSize = clientSize
    End Sub

    Public Property ClientSize As GraphicsSize
End Class

''' <summary>
''' A device's chain of window buffers. A device raises SizeChanged through OnSizeChanged when its
''' window is resized.
''' </summary>
Public MustInherit Class GraphicsSwapChain
    Inherits GraphicsBase

    Public Event SizeChanged(sender As Object, e As EventArgs)

    Protected Sub OnSizeChanged()
        RaiseEvent SizeChanged(Me, EventArgs.Empty)
    End Sub

    Public MustOverride Function GetRenderTarget() As GraphicsRenderTarget
    Public MustOverride Sub Present()
End Class

''' <summary>
''' The host's user interface. The notification hooks do nothing unless the host overrides them.
''' </summary>
Public MustInherit Class GraphicsUserInterface
    Public MustOverride Sub SetCursor(c As GraphicsCursor)
    Public MustOverride Sub SetClipboard(value As String)
    Public MustOverride Function GetClipboard() As String

    Public Overridable Sub OnObjectsEdited()
    End Sub

    Public Overridable Sub OnUndoUpdated()
    End Sub

    Public Overridable Sub OnUndoApplied()
    End Sub

    Public Overridable Sub BeginObjectsUpdating()
    End Sub

    Public Overridable Sub EndObjectsUpdating()
    End Sub
End Class

''' <summary>
''' A locked frame's pixels: Size, bytes per row and the address of the first byte.
''' </summary>
Public Class GraphicsData
    Public Property Size As GraphicsSize
    Public Property Stride As Integer
    Public Property Data As IntPtr
End Class

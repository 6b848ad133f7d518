''' <summary>
''' Holds one named value of a graphics object. It keeps a static value, a live value used while an
''' animation drives it, a default, and one previous value. SetValue with a change source updates
''' only the live value and records the source. Without a source it replaces the static value and
''' keeps the old one as previous. When the source turns inactive, the live value reverts to the
''' static value and the source is dropped. Values that raise change events become children of this
''' property, and values that are not stored are disposed.
''' </summary>
Public Class GraphicsProperty : Inherits GraphicsBase : Implements IChangeEvent
    Private m_Name As String

    ''' <summary>
    ''' The Static Value. StaticValue for short. In the case where the value is being animated, this value will be
    ''' the static value to assign after the animation completes.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Value As Object
    Private m_DefaultValue As Object
    Private m_Parent As IChangeEvent
    Private m_Type As Type
    Private m_PreviousValue As Object

    ''' <summary>
    ''' The current value. May be the same as the static value if there is no span in progress.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_DynamicValue As Object

    ''' <summary>
    ''' The current source of animation parameter value changes. May be nothing.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents m_ChangeSource As IChangeSource

    Private m_StaticOnly As Boolean = False
    Public Property StaticOnly() As Boolean
        Get
            Return m_StaticOnly
        End Get
        Set(ByVal value As Boolean)
            m_StaticOnly = value
        End Set
    End Property

    Public Sub New(ByVal p As GraphicsProperties, ByVal name As String, ByVal value As Object)
        m_Parent = p
        m_Name = name

        m_Value = value
        ' The default is a clone when possible, so in-place changes to the value do not also
        ' change the default that IsDefault compares with. The type comes from the runtime value,
        ' so value must not be Nothing here.
        If TypeOf value Is ICloneable Then
            Dim c As ICloneable = value
            m_DefaultValue = c.Clone
        Else
            m_DefaultValue = value
        End If

        m_Type = m_Value.GetType

        ConfigureParent(m_Value)
    End Sub

    ''' <summary>
    ''' No default is set here, so IsDefault is true only while the value stays Nothing.
    ''' </summary>
    Public Sub New(ByVal p As GraphicsProperties, ByVal name As String, ByVal t As Type)
        m_Parent = p
        m_Name = name

        m_Value = Nothing
        m_DynamicValue = Nothing
        m_Type = t
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' The current value. May be the same as the static value if there is no span in progress.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Value() As Object
        Get
            ' While a change source is recorded, readers see the animated value; StaticValue
            ' always gives the resting one.
            If m_ChangeSource Is Nothing = False Then
                Return m_DynamicValue
            Else
                Return m_Value
            End If
        End Get
        Set(ByVal value As Object)
            SetValue(value, Nothing) 'sets the value.
        End Set
    End Property

    Public ReadOnly Property StaticValue() As Object
        Get
            Return m_Value
        End Get
    End Property

    Public ReadOnly Property DefaultValue() As Object
        Get
            Return m_DefaultValue
        End Get
    End Property

    Public ReadOnly Property Type() As Type
        Get
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' With a default of Nothing, only a Nothing value counts as default. Otherwise VB's Object =
    ''' decides, so the result depends on the equality the value's type provides.
    ''' </summary>
    Public Function IsDefault() As Boolean
        If m_DefaultValue Is Nothing = True Then
            If m_Value Is Nothing = True Then
                Return True
            Else
                Return False
            End If
        End If

        If m_Value = m_DefaultValue Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub SetAsDefault()
        m_DefaultValue = m_Value
    End Sub

    Public ReadOnly Property PreviousValue() As Object
        Get
            Return m_PreviousValue
        End Get
    End Property

    ''' <summary>
    ''' Updates the static value
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="src"></param>
    ''' <param name="skipEvent"></param>
    ''' <remarks></remarks>
    Public Sub SetValue(ByVal value As Object, ByVal src As IChangeSource, Optional ByVal skipEvent As Boolean = False)
        'Animate the current value
        If src Is Nothing = False Then

            ' An equal animated value is neither stored nor does it record the source. The
            ' incoming object is disposed unless it is the very instance already held, so a caller
            ' must not reuse a value after passing it in.
            If ValueEquals(m_DynamicValue, value) = False Then
                m_DynamicValue = value

                'Static only properies.
                'When an animation completes the NEST static value,
                'is not retained, but the last dynmaic value is.
                If m_StaticOnly = True Then
                    m_Value = m_DynamicValue
                End If

                m_ChangeSource = src

                ConfigureParent(m_DynamicValue)

                If skipEvent = False Then
                    DoPropertyChanged(src)
                End If
                Return
            End If

            If Object.ReferenceEquals(m_DynamicValue, value) = False Then
                DisposeValue(value)
            End If
            Return
        End If

        If ValueEquals(m_Value, value) = False Then
            ' Only one previous value is kept; the older one is disposed unless it is the default.
            If Not Object.ReferenceEquals(m_PreviousValue, m_DefaultValue) Then DisposeValue(m_PreviousValue)
            m_PreviousValue = m_Value
            m_Value = value
            ' While an animation runs, the live value is left alone, so a new static value shows
            ' only once the source turns inactive.
            If m_ChangeSource Is Nothing Then
                m_DynamicValue = value
            End If

            ConfigureParent(m_Value)

            If skipEvent = False Then
                DoPropertyChanged(Nothing)
            End If

            Return
        End If

        ' An equal static value changes nothing and raises no event; a distinct but equal object
        ' is disposed.
        If Object.ReferenceEquals(m_Value, value) = False Then
            DisposeValue(value)
        End If
    End Sub

    Public ReadOnly Property CurrentChangeSource() As IChangeSource
        Get
            Return m_ChangeSource
        End Get
    End Property

    ''' <summary>
    ''' Nothing equals only Nothing. Two non-null values are compared with VB's Object =, so numbers
    ''' compare by value.
    ''' </summary>
    Public Shared Function ValueEquals(ByVal a As Object, ByVal b As Object) As Boolean
        If a Is Nothing Then
            If b Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If b Is Nothing Then
            If a Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If a = b Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only values that raise change events get this property as their parent, which routes their
    ''' changes into IChangeEvent_OnPropertyChanged below.
    ''' </summary>
    Private Sub ConfigureParent(ByVal value As Object)
        If value Is Nothing = False Then
            'Configure for change propagation
            If TypeOf value Is IChangeEvent Then
                Dim p As IChangeEvent = CType(value, IChangeEvent)
                p.SetParent(Me)
            End If
        End If
    End Sub

    Private Sub DoPropertyChanged(ByVal c As IChangeSource)
        If m_Parent Is Nothing = False Then
            m_Parent.OnPropertyChanged(New GraphicsPropertyEventArgs(Me, c))
        End If
    End Sub

#Region "IChangeEvent Implementation"
    ''' <summary>
    ''' A nested value's change is wrapped with this property so that GetSourceName can rebuild the
    ''' dotted path from the outer name to the inner one.
    ''' </summary>
    Private Sub IChangeEvent_OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs) Implements IChangeEvent.OnPropertyChanged
        If m_Parent Is Nothing = False Then
            m_Parent.OnPropertyChanged(New GraphicsPropertyEventArgs(Me, e))
        End If
    End Sub

    Private Sub IChangeEvent_SetParent(ByVal e As IChangeEvent) Implements IChangeEvent.SetParent
        m_Parent = e
    End Sub
#End Region

#Region "Properties Equality"

    Public Shared Operator <>(ByVal x As GraphicsProperty, ByVal y As GraphicsProperty) As Boolean
        If x = y = True Then
            Return False
        End If

        Return True
    End Operator


    Public Shared Operator =(ByVal x As GraphicsProperty, ByVal y As GraphicsProperty) As Boolean
        ' Properties are equal when their names match and their current values compare equal,
        ' including values in the middle of an animation. Neither side may be Nothing, because
        ' Name is read from both.
        If x.Name = y.Name = True AndAlso x.Value = y.Value Then
            Return True
        End If

        Return False
    End Operator

#End Region

    ''' <summary>
    ''' Only a change to inactive is acted on. The live value reverts to the static one, the source
    ''' is dropped, and the owner is notified with no source.
    ''' </summary>
    Private Sub m_ChangeSource_ActiveChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ChangeSource.ActiveChanged
        If m_ChangeSource.IsActive = False Then
            m_DynamicValue = m_Value
            m_ChangeSource = Nothing
            m_Parent.OnPropertyChanged(New GraphicsPropertyEventArgs(Me))
        End If
    End Sub

#Region "Disposal"

    ''' <summary>
    ''' Fields are passed ByRef so that DisposeValue sets each one to Nothing after disposing it.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        DisposeValue(m_Value)
        DisposeValue(m_PreviousValue)
        DisposeValue(m_DefaultValue)
        m_ChangeSource = Nothing
        MyBase.DisposeInternal()
    End Sub

    Private Sub DisposeValue(ByRef v As Object)
        If v Is Nothing = False Then
            If TypeOf v Is IDisposable Then
                Dim d As IDisposable = CType(v, IDisposable)
                d.Dispose()
            End If
            v = Nothing
        End If
    End Sub

#End Region

End Class

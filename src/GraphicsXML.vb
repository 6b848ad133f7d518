Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Names a class's XML element. GetAttribute finds it on the class or its nearest base.
''' </summary>
<AttributeUsage(AttributeTargets.Class, Inherited:=True, AllowMultiple:=False)>
Public Class GraphicsXMLAttribute
    Inherits Attribute

    ''' <summary>
    ''' Element name that GraphicsXML uses as the key for creating instances.
    ''' </summary>
    Private m_TypeName As String
    Private m_Flag As Boolean

    Public Sub New(typeName As String, flag As Boolean)
        m_TypeName = typeName
        m_Flag = flag
    End Sub

    Public ReadOnly Property TypeName As String
        Get
            Return m_TypeName
        End Get
    End Property

    ''' <summary>
    ''' Checks the object's own type first, then each base in turn, without inheritance at each
    ''' step. The attribute on the most derived class wins, and the result is Nothing when no class
    ''' in the chain has one.
    ''' </summary>
    Public Shared Function GetAttribute(o As Object) As GraphicsXMLAttribute
        Dim t As Type = o.GetType()
        Do While t IsNot Nothing
            Dim a As GraphicsXMLAttribute = CType(Attribute.GetCustomAttribute(t, GetType(GraphicsXMLAttribute), False), GraphicsXMLAttribute)
            If a IsNot Nothing Then Return a
            t = t.BaseType
        Loop
        Return Nothing
    End Function
End Class

''' <summary>
''' Names an animation builder's XML element and says whether it plays once or continuously.
''' </summary>
Public Class GraphicsAnimationBuilderXML
    Inherits GraphicsXMLAttribute

    Public Sub New(name As String, type As GraphicsAnimationBuilderType, flag As Boolean)
        MyBase.New(name, flag)
    End Sub
End Class

''' <summary>
''' Creates engine classes by their XML element name, and converts property values to and from
''' attribute text in the invariant culture.
''' </summary>
Public Class GraphicsXML
    ''' <summary>
    ''' Name-to-type map, built on first use and reused afterwards.
    ''' </summary>
    Private Shared m_Types As Dictionary(Of String, Type)

    Private Shared Function GetTypes() As Dictionary(Of String, Type)
        If m_Types Is Nothing Then
            Dim d As New Dictionary(Of String, Type)
            ' Scans only this assembly. GetCustomAttribute also matches
            ' GraphicsAnimationBuilderXML, since it derives from this attribute, so builders are
            ' registered alongside other classes.
            For Each t As Type In GetType(GraphicsXML).Assembly.GetTypes()
                Dim a As GraphicsXMLAttribute = CType(Attribute.GetCustomAttribute(t, GetType(GraphicsXMLAttribute), False), GraphicsXMLAttribute)
                ' Abstract classes are skipped because they cannot be instantiated. Only an
                ' attribute declared on the class itself counts, so a subclass without its own
                ' attribute is not registered. When two classes use the same name, the one met
                ' later in the scan replaces the earlier.
                If a IsNot Nothing AndAlso Not t.IsAbstract Then d(a.TypeName) = t
            Next
            m_Types = d
        End If
        Return m_Types
    End Function

    ''' <summary>
    ''' Uses New(GraphicsCompositionBase) where the class has it, else New(). Nothing for an
    ''' unknown name or a class that neither constructor makes.
    ''' </summary>
    Public Shared Function CreateByName(name As String, c As GraphicsCompositionBase) As GraphicsProperties
        Dim t As Type = Nothing
        If Not GetTypes().TryGetValue(name, t) Then Return Nothing
        ' Only public constructors are found. The composition constructor is preferred, so the new
        ' object is created inside c.
        If t.GetConstructor(New Type() {GetType(GraphicsCompositionBase)}) IsNot Nothing Then
            Return CType(Activator.CreateInstance(t, c), GraphicsProperties)
        ElseIf t.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
            Return CType(Activator.CreateInstance(t), GraphicsProperties)
        End If
        Return Nothing
    End Function

    Private Shared Function ParseSingles(s As String) As Single()
        ' Splits on commas and parses each part in the invariant culture, so "1.5,2,0" gives {1.5,
        ' 2, 0}. The decimal separator must be a dot.
        Return s.Split(","c).Select(Function(p) Single.Parse(p, CultureInfo.InvariantCulture)).ToArray()
    End Function

    ''' <summary>
    ''' The inverse of ObjectToString. Nothing for a type it does not know.
    ''' </summary>
    Public Shared Function CreateFromString(t As Type, s As String) As Object
        ' Enums are handled first because Select Case on the exact type would never match them.
        ' Enum.Parse reads the member name that ObjectToString writes.
        If t.IsEnum Then Return [Enum].Parse(t, s)
        Select Case t
            Case GetType(String)
                Return s
            Case GetType(Boolean)
                Return Boolean.Parse(s)
            Case GetType(Single), GetType(Integer)
                ' The invariant culture makes "0.5" parse the same on every machine.
                Return Convert.ChangeType(s, t, CultureInfo.InvariantCulture)
            Case GetType(GraphicsVector)
                Dim v As Single() = ParseSingles(s)
                ' Only the first three values are used. Fewer raises an index error; extras are
                ' ignored.
                Return New GraphicsVector(v(0), v(1), v(2))
            Case GetType(GraphicsVector2)
                Dim v As Single() = ParseSingles(s)
                Return New GraphicsVector2(v(0), v(1))
            Case GetType(ColorF)
                Dim v As Single() = ParseSingles(s)
                Return New ColorF(v(0), v(1), v(2), v(3))
            Case GetType(GraphicsSize)
                Dim v As Single() = ParseSingles(s)
                ' Values are parsed as singles and rounded by CInt, so "640,480" gives 640 × 480
                ' and "2.5,3" gives a width of 2 (banker's rounding).
                Return New GraphicsSize(CInt(v(0)), CInt(v(1)))
        End Select
        Return Nothing
    End Function

    Private Shared Function Join(ParamArray v As Single()) As String
        Return String.Join(",", v.Select(Function(f) f.ToString(CultureInfo.InvariantCulture)))
    End Function

    Public Shared Function ObjectToString(v As Object) As String
        If TypeOf v Is GraphicsVector Then
            Dim g As GraphicsVector = CType(v, GraphicsVector)
            Return Join(g.X, g.Y, g.Z)
        ElseIf TypeOf v Is GraphicsVector2 Then
            Dim g As GraphicsVector2 = CType(v, GraphicsVector2)
            Return Join(g.X, g.Y)
        ElseIf TypeOf v Is ColorF Then
            Dim c As ColorF = CType(v, ColorF)
            Return Join(c.R, c.G, c.B, c.A)
        ElseIf TypeOf v Is GraphicsSize Then
            Dim z As GraphicsSize = CType(v, GraphicsSize)
            ' Integer width and height widen to Single, so 640 × 480 is written "640,480".
            Return Join(z.Width, z.Height)
        ElseIf TypeOf v Is IFormattable AndAlso Not v.GetType().IsEnum Then
            Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        End If
        ' Strings return themselves, and Booleans give "True" or "False", which Boolean.Parse
        ' accepts. v must not be Nothing.
        Return v.ToString()
    End Function
End Class

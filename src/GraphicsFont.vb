' Read-only font description: family, face name, weight and style are set once in the constructor
' and then only read back through properties.
Option Strict On

Public Class GraphicsFont

    Private m_Name As String
    Private m_Weight As GraphicsFontWeight
    Private m_Style As GraphicsFontStyle
    Private m_FamilyName As String

    Public Sub New(szFamilyName As String, szName As String, iWeight As GraphicsFontWeight, iStyle As GraphicsFontStyle)
        m_FamilyName = szFamilyName
        m_Name = szName
        m_Weight = iWeight
        m_Style = iStyle
    End Sub

    Public ReadOnly Property FamilyName As String
        Get
            Return m_FamilyName
        End Get
    End Property


    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the weight's Integer value instead of the GraphicsFontWeight it stores.
    ''' </summary>
    Public ReadOnly Property Weight As Integer
        Get
            Return m_Weight
        End Get
    End Property

    Public ReadOnly Property Style As GraphicsFontStyle
        Get
            Return m_Style
        End Get
    End Property

End Class

' Holds one GDPR rule as an id, a description, a rule code and a flag value. All four are fixed at
' construction and read back through read-only properties, with no setters to change them later.
Option Explicit On
Imports System.Data.SqlClient

<Microsoft.VisualBasic.ComClass("02e97e97-bc86-4d28-b98d-2681d1fd6607", "4ac5dcd9-9d77-4a4a-906c-d7bbb32cbaa8", "63d39b3e-6684-42a3-82b1-4ed78ca5e915")> _
Public Class clsGdprRules

    Public Const ClassId As String = "02e97e97-bc86-4d28-b98d-2681d1fd6607"
    Public Const InterfaceId As String = "4ac5dcd9-9d77-4a4a-906c-d7bbb32cbaa8"
    Public Const EventsId As String = "63d39b3e-6684-42a3-82b1-4ed78ca5e915"


    '----- Gdpr Rules variables
    Private m_iId As Integer
    Private m_sDesc As String
    Private m_iCodRule As Integer
    Private m_iFkFlag As Integer

    ''' <summary>
    ''' The parameterless constructor leaves the integers at 0 and the description Nothing, and no
    ''' member can set them afterwards.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal iId As Integer, ByVal sDesc As String, ByVal iCodRule As Integer, ByVal iFkFlag As Integer)
        MyBase.New()
        m_iId = iId
        m_sDesc = sDesc
        m_iCodRule = iCodRule
        m_iFkFlag = iFkFlag
    End Sub

    Public ReadOnly Property GetId() As Integer
        Get
            Return m_iId
        End Get
    End Property

    Public ReadOnly Property GetDesc() As String
        Get
            Return m_sDesc
        End Get
    End Property
    Public ReadOnly Property GetCodRule() As Integer
        Get
            Return m_iCodRule
        End Get
    End Property
    Public ReadOnly Property GetFkFlag() As Integer
        Get
            Return m_iFkFlag
        End Get
    End Property

End Class

''' <summary>
''' Holds an integer identifier paired with a date, both set by the constructor and then read or
''' replaced through properties backed by private fields.
''' </summary>
Public Class clsTermeAppSto
    ''' <summary>
    ''' This is the only constructor, so both values must be given when an instance is created.
    ''' </summary>
    Public Sub New(ByVal iAppId As Integer, ByVal dtAppMod As Date)
        m_iAppId = iAppId
        m_dtAppMod = dtAppMod
    End Sub

    Dim m_iAppId As Integer
    Public Property APPID() As Integer
        Get
            Return m_iAppId
        End Get
        Set(ByVal value As Integer)
            m_iAppId = value
        End Set
    End Property

    Dim m_dtAppMod As Date
    Public Property APPMOD() As Date
        Get
            Return m_dtAppMod
        End Get
        Set(ByVal value As Date)
            m_dtAppMod = value
        End Set
    End Property

End Class

Imports TelveRen

''' <summary>The host's line-protocol server: answers its password through evGetRcpPassword.</summary>
Public Class TestServer
    Inherits cRcpSvrNplBase

    Public Const NAME_PWD As String = "NplPwd"
    Public Const NAME_OPEN As String = "NplOpen"
    Public Const KEY As String = "test key"

    Private ReadOnly m_sPwd As String

    Public Sub New(ByVal sName As String, ByVal sPwd As String)
        ' The one name fills both leading base arguments, and every instance shares KEY, so
        ' servers differ only by name and password.
        MyBase.New(sName, sName, KEY)
        m_sPwd = sPwd
    End Sub

    Public ReadOnly Property Name As String
        Get
            ' The value comes from the base class field, not from a copy kept here.
            Return p_sRcpName
        End Get
    End Property

    ''' <summary>
    ''' Whatever bPwdEncryption says, the base class gets back the password given at construction,
    ''' unchanged.
    ''' </summary>
    Private Sub OnGetRcpPassword(ByRef sPwd As String, ByVal bPwdEncryption As Boolean) Handles MyBase.evGetRcpPassword
        sPwd = m_sPwd
    End Sub

End Class

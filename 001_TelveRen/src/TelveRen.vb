' Loads the language file for this module and keeps the three shared forms in step with the
' current language. The nested class's shared constructor does the first load without error
' messages and subscribes to the library's language event. Later language changes reload the file,
' this time with messages, and tell each form to refresh.
Imports System.Net.Sockets

Public Module TelveRen

    Friend f_ml As MideViaLib.cMultiLang

    Public TcpMgr As New frmTcpMgr
    Public NetworkAdaptors As New frmNetworkAdaptors
    Public HostTab As New frmHostTab

    ''' <summary>
    ''' Declared after the three forms so their initializers have run before the shared constructor
    ''' this triggers calls LanguageHandler on each form.
    ''' </summary>
    Private m_oTelveRen As New cTelveRen

    Private Class cTelveRen
        Private Const MINVER_LANGUAGEFILE = "1.99.1.16"

        Public Sub New()
        End Sub

        Shared Sub New()
            AddHandler MideViaLib.MideViaLib.evLanguage, AddressOf LanguageHandler
            LanguageHandler(False)
        End Sub

        ''' <summary>
        ''' Parameterless overload used as the event handler; reloads with error messages enabled.
        ''' </summary>
        Private Shared Sub LanguageHandler()
            LanguageHandler(True)
        End Sub

        Private Shared Sub LanguageHandler(ByVal bErrMsg As Boolean)
            Dim sLngFileName As String = MideViaLib.MideViaLib.MideVia_BasePathLanguageFiles & "TelveRen." &
                    MideViaLib.MideViaLib.MideVia_Language & ".lang"
            f_ml = New MideViaLib.cMultiLang(sLngFileName, MINVER_LANGUAGEFILE, bErrMsg)

            TcpMgr.LanguageHandler()
            NetworkAdaptors.LanguageHandler()
            HostTab.LanguageHandler()
        End Sub
    End Class

End Module

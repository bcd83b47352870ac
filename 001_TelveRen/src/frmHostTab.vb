' Edits and checks a tab-separated host table file that maps host names to IP addresses, service
' tokens, a password column and a TCP port, and answers lookups on it for the rest of the program.
' Check reads the service definitions once. It then drives a state machine, one step per tick of
' Timer1, that loads the table, settles this computer's IP address and host name, adds the
' requested services and, when notes remain, shows the editor before raising evHostTabReady. The
' in-memory table m_oHosts is shared by the lookup functions, the GUI handlers and the
' medium-timer reload. Each change to the table made in the form is written straight back to the
' file through StoreHostTab, which also refreshes the list, while m_bDisableGuiEventHandler keeps
' programmatic filling of the controls from being stored as an edit.
Imports System.Text

Imports MideViaLib

Partial Public Class frmHostTab
    Implements ITimer

#Region " GLOBAL VARIABLES "

    ''' <summary>
    ''' Key handed to m_oHosts.SetKey when the table is loaded or stored in encrypted form; an empty
    ''' key is used for the plain form.
    ''' </summary>
    Private Const HOSTTABKEY = "<HOST_TABLE_KEY>"

#End Region

#Region " MODULE VARIABLES "
    ''' <summary>
    ''' Set after the first Check, so the service definitions file is read and the service list
    ''' filled only once; later calls to Check only replace file name, services, port and password
    ''' and restart the state machine.
    ''' </summary>
    Private m_bInitialised As Boolean = False

    ''' <summary>
    ''' The host table in memory: one row per host, columns separated by tabs and addressed 1-based
    ''' by HTCOLS. Rows are 1-based too, so list box index i maps to row i + 1, and
    ''' GetSeparatorCount serves as the row count throughout.
    ''' </summary>
    Private m_oHosts As cStringList

    Private m_sHostTabFileName As String = ""
    ''' <summary>
    ''' Name and IP address this computer ends up with; set by the state machine and reported
    ''' through evHostTabReady.
    ''' </summary>
    Private m_sHostName As String = ""
    Private m_sHostIp As String = ""
    ''' <summary>
    ''' Port and password passed to Check; state 2 enters each into this computer's row only when it
    ''' is non-empty.
    ''' </summary>
    Private m_sTcpPort As String = ""
    Private m_sRcpPwd As String = ""

    ''' <summary>
    ''' Services this application requests, kept with a leading and trailing comma so whole tokens
    ''' can be found with InStr on ",token,".
    ''' </summary>
    Private m_sMyServiceTypes As String = ""
    Private m_asServiceDefinitions() As String
    ''' <summary>
    ''' Service tokens in list order, with slot 0 as a placeholder so the token of service list item
    ''' i sits at index i + 1.
    ''' </summary>
    Private m_asServiceTokens() As String

    ''' <summary>
    ''' While True, the TextChanged and SelectedIndexChanged handlers do not write control contents
    ''' back into the table; set around code that fills the controls from the table.
    ''' </summary>
    Private m_bDisableGuiEventHandler As Boolean = False

    ''' <summary>
    ''' Step of CheckHostTabStateMachine from 0 to 6; 0 starts a run, 6 means finished.
    ''' </summary>
    Private m_lCheckHostTabState As Integer = 0
    Private m_bDisposed As Boolean = False
#End Region

    ''' <summary>
    ''' Column numbers within one host table row, starting at 1.
    ''' </summary>
    Private Enum HTCOLS
        HT_HOSTNAME = 1
        HT_IPADDRESS = 2
        HT_SERVICES = 3
        HT_RCPPWD = 4
        HT_TCPPORT = 5
    End Enum

#Region " CLASS EVENTS "
    ''' <summary>
    ''' Raised when a host row has no port or password; a handler can fill the ByRef argument with a
    ''' local default, otherwise the caller gets an empty string.
    ''' </summary>
    Public Event evGetLocalPort(ByRef sPort As String)
    Public Event evGetLocalPwd(ByRef sPwd As String)
    ''' <summary>
    ''' Raised once the state machine has settled this computer's name and IP address, including the
    ''' path where no usable address was found.
    ''' </summary>
    Public Event evHostTabReady(ByVal sHostName As String, ByVal sHostIp As String)
    ''' <summary>
    ''' Raised by LoadHostTab whenever the loaded file content differs from the previous load.
    ''' </summary>
    Public Event evHostTabChanged()
#End Region

    ''' <summary>
    ''' Sizing the token array to its single placeholder slot makes every loop from 1 to UBound over
    ''' the tokens run zero times when no definitions file gets loaded.
    ''' </summary>
    Friend Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'sets up the service tokens
        ReDim m_asServiceTokens(0)

    End Sub

    ''' <summary>
    ''' Loads the service definitions on the first call only, stores the parameters and runs state 0
    ''' of the host check synchronously; the remaining states continue on Timer1 ticks. It also
    ''' subscribes to the medium timer, whose handler reloads the table periodically, and applies
    ''' the language texts, which replace the service names first taken from column 1 of the
    ''' definitions.
    ''' </summary>
    Public Sub Check(ByVal sHostTabFileName As String, Optional ByVal sHostServiceDefinitionFileName As String = "", Optional ByVal sMyServiceTypes As String = "", Optional ByVal sTcpPort As String = "", Optional ByVal sRcpPwd As String = "")
        Dim sSource As String
        Dim asSource() As String
        Dim sTok As String
        Dim lIdx As Integer

        If m_bInitialised = False Then

            'load service definitions
            If Len(sHostServiceDefinitionFileName) > 0 Then
                If IO.File.Exists(sHostServiceDefinitionFileName) Then

                    sSource = MideViaLib.MideVia_LoadStringFromFile(sHostServiceDefinitionFileName)
                    ' Len serves as the condition here: any non-zero length counts as True, so
                    ' only an empty result reaches the error branch.
                    If Len(sSource) Then

                        'UNIX hack
                        sSource = Replace(sSource, vbCrLf, vbCr)
                        ' CRLF is replaced before the single LF so Windows files do not turn into
                        ' CR CR pairs and empty lines; after both steps Windows, Unix and old Mac
                        ' line ends all become CR.
                        sSource = Replace(sSource, vbLf, vbCr)

                        'split the source into lines
                        m_asServiceDefinitions = Split(sSource, vbCr)

                        'sets up the service tokens
                        ReDim Preserve m_asServiceTokens(0)

                        ' Starts at 1 to skip the header line. Rows with fewer than two
                        ' tab-separated columns, such as an empty last line, add neither a token
                        ' nor a list item, which keeps tokens and list items in step.
                        For lIdx = 1 To UBound(m_asServiceDefinitions)
                            'get the token (row number - 1)
                            asSource = Split(m_asServiceDefinitions(lIdx), vbTab)
                            If asSource.Length > 1 Then
                                sTok = asSource(0)

                                'gets the name of the service and its token
                                'into the arrays
                                ReDim Preserve m_asServiceTokens(UBound(m_asServiceTokens) + 1)
                                'install services token into the array
                                m_asServiceTokens(UBound(m_asServiceTokens)) = sTok
                                'installs the name of the service and its token into the list
                                lbServices.Items.Add(asSource(1))

                            End If
                        Next lIdx
                    Else
                        MideViaLib.MideVia_Msg(Me, MideViaLib.MideViaLib.MSGLEVEL.S_ERROR, "HostTab", TelveRen.f_ml.GetRow(54, "Die Datei\r\r\t'%0'\r\rmit den Dienst-Definitionen zur Host-Tabelle ist leer oder konnte nicht geladen werden.\rEventuell ist die Funktion dieser Software dadurch eingeschränkt.", sHostServiceDefinitionFileName), TelveRen.f_ml.GetRow(55, "Bitte installieren Sie die fehlende Datei\rund starten Sie die Anwendung erneut"))
                    End If
                Else
                    MideViaLib.MideVia_Msg(Me, MideViaLib.MideViaLib.MSGLEVEL.S_ERROR, "HostTab", TelveRen.f_ml.GetRow(56, "Die Datei\r\r\t'%0'\r\rmit den Dienst-Definitionen zur Host-Tabelle wurde nicht gefunden.\rEventuell ist die Funktion dieser Software dadurch eingeschränkt.", sHostServiceDefinitionFileName), TelveRen.f_ml.GetRow(55, "Bitte installieren Sie die fehlende Datei\rund starten Sie die Anwendung erneut"))
                End If
            End If

            ' Set even when the definitions file is missing or empty, so the error message is not
            ' shown again on later calls.
            m_bInitialised = True
        End If

        m_sHostTabFileName = sHostTabFileName
        ' Wrapped in commas for the whole-token matches in states 2 and 3; "A,B" becomes ",A,B,".
        m_sMyServiceTypes = "," & sMyServiceTypes & ","
        m_sTcpPort = sTcpPort
        m_sRcpPwd = sRcpPwd

        'state machine initialisieren
        m_lCheckHostTabState = 0

        'state machine anstossen um Host-Tabelle zu testen
        CheckHostTabStateMachine()

        ' TimerHandler, driven by this subscription, reloads the table from the file.
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.MEDIUM_TIMER, True)

        ' Spracheinstellungen setzen
        LanguageHandler()

    End Sub

    ''' <summary>
    ''' Number of rows in the table. m_oHosts is created in state 0 of the state machine, so this
    ''' and the indexed getters need Check to have run first.
    ''' </summary>
    Public Function GetHostCount() As Integer
        GetHostCount = m_oHosts.GetSeparatorCount
    End Function

    ''' <summary>
    ''' The overloads without arguments return this computer's values chosen by the state machine;
    ''' the overloads with an index read row lIndex (1-based) of the table.
    ''' </summary>
    Public Function GetHostName() As String
        GetHostName = m_sHostName
    End Function

    Public Function GetHostName(ByVal lIndex As Integer) As String
        GetHostName = m_oHosts.GetSubItem(lIndex, HTCOLS.HT_HOSTNAME)
    End Function

    Public Function GetHostIp() As String
        GetHostIp = m_sHostIp
    End Function

    Public Function GetHostIp(ByVal lIndex As Integer) As String
        GetHostIp = m_oHosts.GetSubItem(lIndex, HTCOLS.HT_IPADDRESS)
    End Function

    ''' <summary>
    ''' An empty port cell falls back to evGetLocalPort, which can fill the return value through its
    ''' ByRef argument.
    ''' </summary>
    Public Function GetHostTcpPort(ByVal lIndex As Integer) As String
        GetHostTcpPort = m_oHosts.GetSubItem(lIndex, HTCOLS.HT_TCPPORT)
        If Len(GetHostTcpPort) = 0 Then
            RaiseEvent evGetLocalPort(GetHostTcpPort)
        End If
    End Function

    ''' <summary>
    ''' The same fallback for the password cell, through evGetLocalPwd.
    ''' </summary>
    Public Function GetHostRcpPwd(ByVal lIndex As Integer) As String
        GetHostRcpPwd = m_oHosts.GetSubItem(lIndex, HTCOLS.HT_RCPPWD)
        If Len(GetHostRcpPwd) = 0 Then
            RaiseEvent evGetLocalPwd(GetHostRcpPwd)
        End If
    End Function

    ''' <summary>
    ''' Finds this computer's row by its IP address, not by name; returns "" when the address has no
    ''' row.
    ''' </summary>
    Public Function GetHostServices() As String
        GetHostServices = GetColEntryBySearch(m_sHostIp, HTCOLS.HT_IPADDRESS, HTCOLS.HT_SERVICES)
    End Function

    Public Function GetHostServices(ByVal lIndex As Integer) As String
        GetHostServices = m_oHosts.GetSubItem(lIndex, HTCOLS.HT_SERVICES)
    End Function

    ''' <summary>
    ''' Wraps the row's services in commas so the token must match a whole entry: for "A,AB" the
    ''' search ",AB," in ",A,AB," succeeds, while token "B" finds nothing.
    ''' </summary>
    Public Function IsServiceAvailable(ByVal lIndex As Integer, ByVal sServiceType As String) As Boolean
        Dim sMyServiceTypes As String
        sMyServiceTypes = "," & m_oHosts.GetSubItem(lIndex, HTCOLS.HT_SERVICES) & ","
        IsServiceAvailable = InStr(1, sMyServiceTypes, "," & sServiceType & ",") > 0
    End Function

    ''' <summary>
    ''' Only changes the check marks in the service list; a change reaches the table through
    ''' lbServices_SelectedIndexChanged, which writes to the host selected in lbHostNames.
    ''' </summary>
    Public Sub SetHostServices(ByVal sMyServiceTypes As String)
        UpdateHostServiceList("," & sMyServiceTypes & ",")
    End Sub

    ''' <summary>
    ''' Adds a token to this computer's services. Trace with services "A,B" and token "C": ",A,B,"
    ''' becomes ",A,B,C,", and Substring(1, Length - 2) strips the outer commas to "A,B,C". A token
    ''' already present leaves the list as it was.
    ''' </summary>
    Public Sub AddService(ByVal sServiceToken As String)
        Dim sHostServices As String

        sHostServices = "," & GetHostServices() & ","
        If InStr(sHostServices, "," & sServiceToken & ",") = 0 Then
            sHostServices &= sServiceToken & ","
        End If

        'request the services that must be offered
        SetHostServices(sHostServices.Substring(1, sHostServices.Length - 2))

    End Sub

    ''' <summary>
    ''' Replacing ",token," by a single comma drops the whole entry: ",A,B,C," without B gives
    ''' ",A,C,", stripped to "A,C".
    ''' </summary>
    Public Sub RemoveService(ByVal sServiceToken As String)
        Dim sHostServices As String

        sHostServices = "," & GetHostServices() & ","
        sHostServices = Replace(sHostServices, "," & sServiceToken & ",", ",")

        'request the services that must be offered
        SetHostServices(sHostServices.Substring(1, sHostServices.Length - 2))

    End Sub

    ''' <summary>
    ''' Row found by IP address; an unknown address or an empty password cell falls back to
    ''' evGetLocalPwd.
    ''' </summary>
    Public Function GetRcpPwdByIpa(ByVal sIpa As String) As String
        GetRcpPwdByIpa = GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_RCPPWD)
        If Len(GetRcpPwdByIpa) = 0 Then
            RaiseEvent evGetLocalPwd(GetRcpPwdByIpa)
        End If
    End Function

    ''' <summary>
    ''' Row found by IP address; an unknown address or an empty port cell falls back to
    ''' evGetLocalPort.
    ''' </summary>
    Public Function GetTcpPortByIpa(ByVal sIpa As String) As String
        GetTcpPortByIpa = GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_TCPPORT)
        If Len(GetTcpPortByIpa) = 0 Then
            RaiseEvent evGetLocalPort(GetTcpPortByIpa)
        End If
    End Function

    ''' <summary>
    ''' True when the first row carrying this name is found, i.e. some row has exactly this host
    ''' name.
    ''' </summary>
    Public Function CheckHostName(ByVal sName As String) As Boolean
        CheckHostName = GetColEntryBySearch(sName, HTCOLS.HT_HOSTNAME, HTCOLS.HT_HOSTNAME) = sName
    End Function

    ''' <summary>
    ''' The loopback address and "localhost" count as known even without a row; any other address
    ''' not in the table falls through to the default False.
    ''' </summary>
    Public Function CheckIpAddress(ByVal sIpa As String) As Boolean
        If GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_IPADDRESS) = sIpa Then
            Return True
        ElseIf sIpa = "127.0.0.1" Or LCase(sIpa) = "localhost" Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the names of matching hosts in table order, each followed by CRLF; the match is
    ''' InStr of the token within the row's services cell, and an empty table yields "".
    ''' </summary>
    Public Function GetHostListByService(ByVal sServiceType As String) As String
        Dim myStringBuilder As New StringBuilder
        Dim lIdx As Integer
        Dim sHostServiceList As String
        For lIdx = 1 To m_oHosts.GetSeparatorCount()
            sHostServiceList = m_oHosts.GetSubItem(lIdx, HTCOLS.HT_SERVICES)
            If InStr(1, sHostServiceList, sServiceType) > 0 Then
                myStringBuilder.Append(m_oHosts.GetSubItem(lIdx, HTCOLS.HT_HOSTNAME) & vbCrLf)
            End If
        Next
        Return myStringBuilder.ToString()
    End Function

    ''' <summary>
    ''' Same scan as GetHostListByService, but collects the IP addresses.
    ''' </summary>
    Public Function GetIpListByService(ByVal sServiceType As String) As String
        Dim myStringBuilder As New StringBuilder
        Dim lIdx As Integer
        Dim sHostServiceList As String
        For lIdx = 1 To m_oHosts.GetSeparatorCount()
            sHostServiceList = m_oHosts.GetSubItem(lIdx, HTCOLS.HT_SERVICES)
            If InStr(1, sHostServiceList, sServiceType) > 0 Then
                myStringBuilder.Append(m_oHosts.GetSubItem(lIdx, HTCOLS.HT_IPADDRESS) & vbCrLf)
            End If
        Next
        Return myStringBuilder.ToString()
    End Function

    Public Function GetNameFromIpAddress(ByVal sIpa As String) As String

        GetNameFromIpAddress = GetColEntryBySearch(sIpa, HTCOLS.HT_IPADDRESS, HTCOLS.HT_HOSTNAME)

        If Len(GetNameFromIpAddress) = 0 And sIpa = "127.0.0.1" Then
            'lokale Adresse umwandeln
            GetNameFromIpAddress = "localhost"
        End If

    End Function

    Public Function GetIpAddressFromName(ByVal sName As String) As String

        GetIpAddressFromName = GetColEntryBySearch(sName, HTCOLS.HT_HOSTNAME, HTCOLS.HT_IPADDRESS)

        If Len(GetIpAddressFromName) = 0 And LCase(sName) = "localhost" Then
            'lokale Details umwandeln
            GetIpAddressFromName = "127.0.0.1"
        End If

    End Function

    ''' <summary>
    ''' Translates the form's controls, sets the caption with the host table file name and swaps the
    ''' service list texts for the column of the current language. Definition row i is written to
    ''' list item i - 1, the order Check added them in; rows lacking the chosen column keep their
    ''' previous text.
    ''' </summary>
    Friend Sub LanguageHandler()
        Dim sCurrLang As String
        Dim lLangCol As Integer
        Dim lIdx As Integer
        Dim asCols() As String

        ' Spracheinstellungen setzen
        ' Übersetzung ablaufen lassen
        TelveRen.f_ml.Translate(Controls, ToolTip1)

        Text = " " & MideViaLib.MideVia_AppFamily & " " & MideViaLib.MideVia_AppComponent & " - " & TelveRen.f_ml.GetRow(4, "Host-Tabelle bearbeiten") & Space(5) & m_sHostTabFileName

        'if there is no service definition there is nothing to do
        If m_asServiceDefinitions Is Nothing Then Exit Sub

        Try
            'gets the current language
            sCurrLang = MideViaLib.MideVia_Language

            ' Column choice: with header columns 1 and 2 holding "de-DE" and "en-US" and current
            ' language "en-GB", no column matches exactly, and the two-letter pass finds "en" in
            ' column 2; with no match at all, column 1 is used.
            lLangCol = 0
            'searches the columns that contain the language
            asCols = Split(m_asServiceDefinitions(0), vbTab)
            For lIdx = 1 To UBound(asCols)
                'check whether the language = the translatation
                If asCols(lIdx) = sCurrLang Then
                    'if yes then takes the column in which it is translated
                    lLangCol = lIdx
                    Exit For
                End If
            Next lIdx

            'if the current language is not found, go back to the first two letters
            If lLangCol = 0 Then
                For lIdx = 1 To UBound(asCols)
                    'check whether the language = the translatation
                    If asCols(lIdx).Substring(0, 2) = sCurrLang.Substring(0, 2) Then
                        'if not, substitute the language column with the column
                        'which contains more or less a relient translation
                        'the translatation
                        lLangCol = lIdx
                        Exit For
                    End If
                Next lIdx
            End If

            'if all funtionality goes wrong, just takes the first column as language
            'this should only happen if an error is found in the coding
            If lLangCol = 0 Then
                lLangCol = 1
            End If

            'loops throuht the rows of the service definitions
            For lIdx = 1 To UBound(m_asServiceDefinitions)
                'splits the columns of each row
                asCols = Split(m_asServiceDefinitions(lIdx), vbTab)
                'check whether the row has the language column
                If asCols.Length > lLangCol Then
                    'if so sets the text
                    lbServices.Items(lIdx - 1) = asCols(lLangCol)
                End If
            Next lIdx
        Catch ex As Exception
            'in case something goes wrong, inform with an error message and exit function
            MideViaLib.MideVia_AppError("HostTab.LanguageHandler", ex.ToString)
        End Try

    End Sub
#Region " INTERFACE TIMER "
    Private ReadOnly Property SubscriberName() As String Implements ITimer.SubscriberName
        Get
            Return "Host-Tabellen-Editor"
        End Get
    End Property

    ''' <summary>
    ''' Reloads the table and refreshes the list on each medium-timer tick while the form is
    ''' visible, and on every twelfth tick while hidden. Trace: a reload sets lCount to 12; hidden
    ''' ticks count it down 11, 10, … 0, and at 0 the next reload runs. lCount is a Static local, so
    ''' it survives between ticks, and becoming visible triggers a reload on the next tick.
    ''' </summary>
    Private Sub TimerHandler(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) Implements ITimer.TimerHandler
        Static Dim lCount As Integer = 0

        If Visible Then
            lCount = 0
        Else
            lCount -= 1
        End If

        If lCount < 1 Then
            lCount = 12

            'timer for updating the GUI according 
            'to changes in the host table

            'Update display each time
            LoadHostTab()
            ' UpdateDisplay returns early when the table text is unchanged, so the periodic call
            ' only rebuilds the list after the file changed.
            UpdateDisplay()
        End If
    End Sub

#End Region

#Region " GUI ROUTINES "
    ''' <summary>
    ''' Each state step stops Timer1 on entry and starts it again after choosing the next state, so
    ''' one step runs per tick and the message loop can show the form in between; in state 0 nothing
    ''' is pending and the timer stays stopped.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If m_lCheckHostTabState = 0 Then
            Timer1.Stop()
        Else
            CheckHostTabStateMachine()
        End If
    End Sub

    Private Sub frmHostTab_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        UpdateDisplay()
    End Sub

    Private Sub frmHostTab_VisibleChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.VisibleChanged
        ' Mono runs ShowDialog of a form that was shown and hidden before with the form disabled.
        If Visible AndAlso Modal Then Enabled = True
    End Sub

    ''' <summary>
    ''' The timer subscription is dropped only during shutdown; otherwise FormClosing cancels the
    ''' close, so the form lives on and keeps getting timer ticks.
    ''' </summary>
    Private Sub frmHostTab_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'helper for let the GUI function an Macro
        If MideViaLib.MideViaLib.MideVia_AppStatus = MideViaLib.MideViaLib.APPSTATUS.SHUTDOWN Then TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.MEDIUM_TIMER)

    End Sub

    ''' <summary>
    ''' Outside shutdown, closing only hides the form, so the same instance, its table and its timer
    ''' subscription stay in use; the reload picks up the file as last stored.
    ''' </summary>
    Private Sub frmHostTab_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'helper for let the GUI function after an Macro
        If MideViaLib.MideViaLib.MideVia_AppStatus <> MideViaLib.MideViaLib.APPSTATUS.SHUTDOWN Then
            'Update display each time
            LoadHostTab()

            Me.Hide()
            e.Cancel = True
        End If
    End Sub

#End Region

#Region " GUI EVENT HANDLER "
    ''' <summary>
    ''' List index i maps to table row i + 1; storing then rebuilds the list from the table.
    ''' </summary>
    Private Sub cbDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDelete.Click

        If lbHostNames.SelectedIndex < 0 Then
            'no entry selected in list
            MsgBox(TelveRen.f_ml.GetRow(29, "Bitte wählen Sie zuerst den Eintrag aus der Liste,\rder gelöscht werden soll!"), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(30, "Hosteintrag löschen"))
            Exit Sub
        Else
            m_oHosts.RemoveItem(lbHostNames.SelectedIndex + 1)
            'store Host-Tab
            StoreHostTab()
        End If

    End Sub

    ''' <summary>
    ''' Swaps rows SelectedIndex and SelectedIndex + 1, the selected row and the one above it: with
    ''' the third entry selected (index 2), rows 2 and 3 swap. The top entry is left alone. The name
    ''' is kept because storing rebuilds the list and the selection must be found again by name.
    ''' </summary>
    Private Sub cbUp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbUp.Click
        Dim sHostName As String = ""

        If lbHostNames.SelectedIndex < 0 Then
            'no entry selected in list
            MsgBox(TelveRen.f_ml.GetRow(31, "Bitte wählen Sie zuerst den Eintrag aus der Liste,\rder verschoben werden soll!"), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(32, "Hosteintrag verschieben"))
            Exit Sub
        ElseIf lbHostNames.SelectedIndex > 0 Then
            sHostName = lbHostNames.SelectedItem
            'swap the items
            m_oHosts.SwapItems(lbHostNames.SelectedIndex, lbHostNames.SelectedIndex + 1)
            'store Host-Tab
            StoreHostTab()
            ' Gewählten Eintrag ermitteln
            MideViaLib.MideVia_SelectListboxItem(lbHostNames, sHostName)
        End If

    End Sub

    ''' <summary>
    ''' Mirror of cbUp_Click: swaps rows SelectedIndex + 1 and SelectedIndex + 2, the selected row
    ''' and the one below it; the last entry stays put.
    ''' </summary>
    Private Sub cbDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDown.Click
        Dim sHostName As String = ""

        If lbHostNames.SelectedIndex < 0 Then
            'no entry selected in list
            MsgBox(TelveRen.f_ml.GetRow(31, "Bitte wählen Sie zuerst den Eintrag aus der Liste,\rder verschoben werden soll!"), , MideViaLib.MideViaLib.MideVia_AppFamily & TelveRen.f_ml.GetRow(32, " - Hosteintrag verschieben"))
            Exit Sub
        ElseIf lbHostNames.SelectedIndex < lbHostNames.Items.Count - 1 Then
            sHostName = lbHostNames.SelectedItem
            'swap the items
            m_oHosts.SwapItems(lbHostNames.SelectedIndex + 1, lbHostNames.SelectedIndex + 2)
            'store Host-Tab
            StoreHostTab()
            ' Gewählten Eintrag ermitteln
            MideViaLib.MideVia_SelectListboxItem(lbHostNames, sHostName)
        End If

    End Sub

    ''' <summary>
    ''' Writing the name into row Items.Count + 1, the row after the last one listed, adds a new row
    ''' with only a host name; the other cells stay empty until edited. The characters |, comma and
    ''' semicolon become underscores.
    ''' </summary>
    Private Sub cbNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbNew.Click
        Dim Ndx As Integer
        Dim sHostName As String = ""

        If Len(tbNewHostName.Text) = 0 Then
            'no new name was given for the new host
            MsgBox(TelveRen.f_ml.GetRow(33, "Bitte tragen Sie zuerst den neuen Namen\rin das Eingabefeld über der Schaltfläche\r'Neu' ein!"), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(34, "Neuen Host anlegen"))
            Exit Sub
        ElseIf CheckHostName(tbNewHostName.Text) Then
            'new name does already exist
            MsgBox(TelveRen.f_ml.GetRow(35, "Der Host-Name '%0'\rwird bereits verwendet.\rBitte wählen Sie einen anderen Namen!", tbNewHostName.Text), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(34, "Neuen Host anlegen"))
            Exit Sub
        Else
            sHostName = tbNewHostName.Text

            'remove suspicious characters
            sHostName = Replace(sHostName, "|", "_")
            sHostName = Replace(sHostName, ",", "_")
            sHostName = Replace(sHostName, ";", "_")

            'create the entry
            Ndx = lbHostNames.Items.Count + 1
            'sets the first sub item to the new host name
            m_oHosts.SetSubItem(Ndx, HTCOLS.HT_HOSTNAME, sHostName)

            'store Host-Tab
            StoreHostTab()

            ' Gewählten Eintrag ermitteln
            MideViaLib.MideVia_SelectListboxItem(lbHostNames, sHostName)

        End If
    End Sub

    ''' <summary>
    ''' Renames the selected row in place, with the same character replacement as cbNew_Click.
    ''' </summary>
    Private Sub cbRename_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbRename.Click
        Dim sHostName As String = ""

        If Len(tbNewHostName.Text) = 0 Then
            'no new name was given for the new host
            MsgBox(TelveRen.f_ml.GetRow(37, "Bitte tragen Sie zuerst den neuen Namen\rin das Eingabefeld über der Schaltfläche\r'Umbenennen' ein!"), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(38, "Host umbenennen"))
            Exit Sub
        ElseIf lbHostNames.SelectedIndex < 0 Then
            'no entry selected in list
            MsgBox(TelveRen.f_ml.GetRow(39, "Bitte wählen Sie zuerst den Hostnamen aus der Liste,\rder umbenannt werden soll!"), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(38, "Host umbenennen"))
            Exit Sub
        ElseIf CheckHostName(tbNewHostName.Text) Then
            'new name does already exist
            MsgBox(TelveRen.f_ml.GetRow(35, "Der Host-Name '%0'\rwird bereits verwendet.\rBitte wählen Sie einen anderen Namen!", tbNewHostName.Text), , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(38, "Host umbenennen"))
            Exit Sub
        Else
            sHostName = tbNewHostName.Text

            'remove suspicious characters
            sHostName = Replace(sHostName, "|", "_")
            sHostName = Replace(sHostName, ",", "_")
            sHostName = Replace(sHostName, ";", "_")

            'rename the entry
            'sets the first sub item to the new host name
            m_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_HOSTNAME, sHostName)

            'store Host-Tab
            StoreHostTab()

            ' Gewählten Eintrag ermitteln
            MideViaLib.MideVia_SelectListboxItem(lbHostNames, sHostName)

        End If
    End Sub

    ''' <summary>
    ''' Writes the IP box into the selected row and stores the file on each text change; the guard
    ''' skips this while the box is filled from the table.
    ''' </summary>
    Private Sub tbIpAddress_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tbIpAddress.TextChanged
        If m_bDisableGuiEventHandler Then Return
        m_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_IPADDRESS, tbIpAddress.Text)
        StoreHostTab()
    End Sub

    ''' <summary>
    ''' Allowed characters for a host name: letters, digits, hyphen, underscore, space and
    ''' backspace. A key that comes back as the null character is swallowed by setting Handled.
    ''' </summary>
    Private Sub tbNewHostName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbNewHostName.KeyPress
        MideVia_CheckKeyboardInput(e.KeyChar, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_ " & vbBack)
        If e.KeyChar = vbNullChar Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same write-through as tbIpAddress_TextChanged, for the password cell.
    ''' </summary>
    Private Sub tbRcpPwd_TextChanged(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles tbRcpPwd.TextChange
        If m_bDisableGuiEventHandler Then Return
        m_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_RCPPWD, tbRcpPwd.Text)
        StoreHostTab()
    End Sub

    ''' <summary>
    ''' Same write-through as tbIpAddress_TextChanged, for the port cell.
    ''' </summary>
    Private Sub tbTcpPort_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tbTcpPort.TextChanged
        If m_bDisableGuiEventHandler Then Return
        m_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_TCPPORT, tbTcpPort.Text)
        StoreHostTab()
    End Sub

    ''' <summary>
    ''' Only digits and backspace get through to the port box.
    ''' </summary>
    Private Sub tbTcpPort_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbTcpPort.KeyPress
        MideViaLib.MideVia_CheckKeyboardInput(e.KeyChar, "0123456789" & vbBack)
        If e.KeyChar = vbNullChar Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the selected host's services cell from the checked items, joined by commas in list
    ''' order; bFirst turns True after the first token, so commas go only between tokens. Example:
    ''' items 0 and 2 checked with tokens A, B, C give "A,C". Also called directly by
    ''' UpdateHostServiceList after it changes check marks by code.
    ''' </summary>
    Private Sub lbServices_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lbServices.SelectedIndexChanged
        Dim lIdx As Integer
        Dim bFirst As Boolean = False
        Dim sbServices As StringBuilder
        If m_bDisableGuiEventHandler Then Return
        ' Service(s) ermitteln
        sbServices = New StringBuilder
        For lIdx = 0 To lbServices.Items.Count - 1
            If lbServices.GetItemChecked(lIdx) = True Then
                If bFirst Then
                    sbServices.Append(",")
                End If
                sbServices.Append(m_asServiceTokens(lIdx + 1))
                bFirst = True
            End If
        Next lIdx
        m_oHosts.SetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_SERVICES, sbServices.ToString())
        StoreHostTab()
    End Sub

    ''' <summary>
    ''' When the user picks a host, its name goes into the name box for renaming; during
    ''' UpdateDisplay the flag is already set and that box keeps what was typed. The other boxes and
    ''' the check marks are then filled with the guard set, so their change handlers do not store
    ''' them back.
    ''' </summary>
    Private Sub lbHostNames_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lbHostNames.SelectedIndexChanged
        Dim lIdx As Integer

        'Display Host details for selected item from listbox
        If m_bDisableGuiEventHandler = False Then
            tbNewHostName.Text = lbHostNames.SelectedItem
        End If

        m_bDisableGuiEventHandler = True

        tbIpAddress.Text = m_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_IPADDRESS)
        tbTcpPort.Text = m_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_TCPPORT)
        tbRcpPwd.Text = m_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_RCPPWD)
        Dim sMyServiceTypes As String

        sMyServiceTypes = "," & m_oHosts.GetSubItem(lbHostNames.SelectedIndex + 1, HTCOLS.HT_SERVICES) & ","
        For lIdx = 0 To lbServices.Items.Count - 1
            ' Same comma-wrapped whole-token match as IsServiceAvailable; token lIdx + 1 belongs
            ' to list item lIdx.
            If InStr(1, sMyServiceTypes, "," & m_asServiceTokens(lIdx + 1) & ",") > 0 Then
                lbServices.SetItemChecked(lIdx, True)
            Else
                lbServices.SetItemChecked(lIdx, False)
            End If
        Next lIdx
        ' Clears the highlight in the service list; with the guard still set, any selection event
        ' this raises writes nothing.
        lbServices.SelectedIndex = -1

        m_bDisableGuiEventHandler = False

    End Sub

    ''' <summary>
    ''' Storing right after the click lets StoreHostTab pick the key from the new check state, so
    ''' the file is rewritten encrypted or plain at once.
    ''' </summary>
    Private Sub chbEncryption_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles chbEncryption.MouseUp
        'speichert die Host-Tabelle
        StoreHostTab()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Edits are already stored as they happen; this only reloads the file and hides the form.
    ''' </summary>
    Private Sub cbAbort_Click()

        LoadHostTab()
        Me.Hide()

    End Sub

    ''' <summary>
    ''' Stores once more, reloads so the checks and the change event run against the file, then
    ''' hides, which also ends a ShowDialog started by state 5.
    ''' </summary>
    Private Sub cbOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbOK.Click

        StoreHostTab()
        LoadHostTab()
        Me.Hide()

    End Sub
#End Region

#Region " GLOBAL ADDRESS SPACE "

#End Region
    ''' <summary>
    ''' Step-wise check of this computer's entry, driven by m_lCheckHostTabState and Timer1. State 0
    ''' loads the table and fixes the IP address, 1 finds or creates the host name, 2 fills address,
    ''' requested services, port and password into the selected row, 3 collects requested services
    ''' still missing, 4 and 5 show the editor modally when there are notes, and reaching 6 hides
    ''' the form, restores its window state and raises evHostTabReady. Static locals carry the notes
    ''' and the saved window state across ticks.
    ''' </summary>
    Private Sub CheckHostTabStateMachine()
        Static Dim sHostLog As String = ""
        Static Dim sHostInfo As String = ""
        Static Dim eFormWindowState As System.Windows.Forms.FormWindowState = FormWindowState.Normal

        Dim sHostServices As String

        Select Case m_lCheckHostTabState
            Case 0
                'Host-Log zurücksetzen
                sHostLog = ""
                'Host-Info zurückietzen
                sHostInfo = ""

                Try
                    ' A fresh table object for each run, with tab as column separator; the notes
                    ' returned by LoadHostTab start sHostInfo.
                    m_oHosts = New cStringList
                    m_oHosts.sOperator = vbTab
                    sHostInfo = LoadHostTab()
                    ' An empty table means a new file; the encryption box is checked so the first
                    ' store writes it encrypted.
                    If Len(m_oHosts.sList) = 0 Then
                        sHostInfo = ""
                        LogMgr.LogMsg(Me, "HostTab: No host data found in file '" & m_sHostTabFileName & "' -> create new HostTab...")
                        chbEncryption.CheckState = System.Windows.Forms.CheckState.Checked
                    End If

                    'check whether IP address is installed
                    m_sHostIp = ""

                    ' Address choice: a single adapter address is used as it is; with several, the
                    ' first one that already has a row in the table wins, else the user picks one
                    ' in the NetworkAdaptors dialog, and an empty pick falls back to the first
                    ' address.
                    Dim oAdapterList As cStringList = NetworkAdaptors.GetList()

                    If oAdapterList.GetSeparatorCount() = 1 Then
                        'only one IP address aviablae --> select this as Host IP for EBUES
                        m_sHostIp = oAdapterList.GetItem(1)
                    ElseIf oAdapterList.GetSeparatorCount() > 1 Then
                        'more than one IP address avaliable 
                        Dim sIp As String
                        Dim lIdx As Integer
                        Dim bFound As Boolean = False
                        For lIdx = 1 To oAdapterList.GetSeparatorCount()
                            sIp = oAdapterList.GetItem(lIdx)
                            'try to get a name for the IP address
                            If Len(GetNameFromIpAddress(sIp)) Then
                                'if the function returns an Name -> this IP is used as Host IP for EBUES
                                m_sHostIp = sIp
                                bFound = True
                                Exit For
                            End If
                        Next lIdx

                        If bFound = False Then
                            'no Host name for IP calsulated an an IP address must be selected from users input

                            ' User hinweisen, dass Netzwerk-Adaptoren konfiguriert werden muessen
                            NetworkAdaptors.labHint.Text = TelveRen.f_ml.GetRow(100, "Auf Ihrem PC sind mehrere IP-Adressen konfiguriert.\rBitte wählen Sie aus der nachfolgenden Liste die IP-Adresse, die von %APPFAMILY% verwendet werden soll. Unter dieser IP-Adresse muss dieser PC von den anderen %APPFAMILY%-Komponenten erreichbar sein, und diese IP-Adresse wird dann auch in der Host-Tabelle von %APPFAMILY% verwendet") & ":"
                            ' Auswahl anzeigen
                            NetworkAdaptors.ShowDialog()

                            ' Nutzerauswahl ermitteln
                            m_sHostIp = NetworkAdaptors.GetSelectedIp()

                            If Len(m_sHostIp) = 0 Then
                                MideViaLib.MideVia_Msg(Me, MideViaLib.MideViaLib.MSGLEVEL.S_ERROR, TelveRen.f_ml.GetRow(43, "Auswahl IP-Adresse"), TelveRen.f_ml.GetRow(44, "Kein Eintrag gewählt!"))

                                'in the case of problems IP address to the first found adaptor
                                m_sHostIp = oAdapterList.GetItem(1)
                            End If
                        End If
                    End If

                    ' With no address or only the loopback address, the computer name becomes the
                    ' host name, the state stays 0 and evHostTabReady fires at once; Timer1 is not
                    ' started, so nothing further runs until the next Check.
                    If Len(m_sHostIp) = 0 Or m_sHostIp = "127.0.0.1" Then
                        MideViaLib.MideVia_Msg(Me, MideViaLib.MideViaLib.MSGLEVEL.S_ERROR, TelveRen.f_ml.GetRow(45, "Überprüfung Netzwerkeinstellungen"), TelveRen.f_ml.GetRow(46, "Hinweis: Dieser PC hat keine feste IP-Adresse bzw. verfügt aktuell über keine Netzwerkanbindung."), TelveRen.f_ml.GetRow(47, "Damit stehen die Funktionen dieser Software nur eingeschränkt zur Verfügung!"))
                        m_sHostName = My.Computer.Name
                        'set step back to 0 loading again each time when the user changed the IP address
                        m_lCheckHostTabState = 0

                        'SEND EVENT
                        RaiseEvent evHostTabReady(m_sHostName, m_sHostIp)
                        Exit Sub
                    End If

                    ' Dialog anzeigen
                    'sets backup of the last formwindow to display the dialog as normal window
                    eFormWindowState = WindowState

                    'change to normal window in case it is minimised because at acceiving the focus is not just put to the form
                    WindowState = FormWindowState.Normal

                    ' Anzeigen
                    Show()
                Catch ex As Exception
                    ' An exception is only reported; the run still moves on to state 1.
                    MideViaLib.MideVia_Msg(Me, MideViaLib.MideViaLib.MSGLEVEL.S_ERROR, TelveRen.f_ml.GetRow(48, "Host-Tabellen-Editor"), ex.ToString)
                End Try

                ' Naechste Pruefung anstossen
                m_lCheckHostTabState = 1
                Timer1.Start()

            ' Looks up the name for the chosen address. Without one, the computer name is proposed
            ' and the input box repeats until a non-empty name is given; a name already taken gets
            ' _0, _1, … appended, so if "PC" and "PC_0" exist, "PC_1" is used. The new row holds
            ' only the name, and selecting it in the list is what makes state 2 write into this
            ' row.
            Case 1
                Timer1.Stop()

                ' Host-Namen ermitteln
                m_sHostName = GetNameFromIpAddress(m_sHostIp)

                ' Neue Host-Tabelle, Namen abfragen
                If Len(m_sHostName) = 0 Then

                    tbNewHostName.Text = My.Computer.Name

                    Do While Len(tbNewHostName.Text) = 0
                        tbNewHostName.Text = InputBox(TelveRen.f_ml.GetRow(49, "Bitte geben Sie einen Namen für Ihren PC-Arbeitsplatz ein") & ":")
                    Loop

                    Dim lHostNumber As Integer = 0

                    m_sHostName = tbNewHostName.Text

                    Do While Me.CheckHostName(tbNewHostName.Text) = True
                        Dim newHostName As String = m_sHostName & "_" & lHostNumber
                        LogMgr.LogMsg(Me, "HostTab: Host name '" & tbNewHostName.Text & "' is already in use for IP address '" & m_sHostIp & "'. So '" & newHostName & "' will be used as name alternativly.")
                        tbNewHostName.Text = newHostName
                        lHostNumber = lHostNumber + 1
                    Loop

                    m_sHostName = tbNewHostName.Text

                    'create the entry
                    'sets the first sub item to the new host name
                    m_oHosts.SetSubItem(lbHostNames.Items.Count + 1, HTCOLS.HT_HOSTNAME, tbNewHostName.Text)

                    'write Host-Tab
                    StoreHostTab()
                End If

                ' Zugehörigen Listeneinrag ermitteln
                MideViaLib.MideVia_SelectListboxItem(lbHostNames, m_sHostName)

                m_lCheckHostTabState = 2
                Timer1.Start()

            ' Setting the boxes fires their TextChanged handlers, which write address, port and
            ' password into the row selected in state 1 and store the file; the True argument
            ' means services are only added here, never removed.
            Case 2
                Timer1.Stop()

                ' Lokale IP-Adresse aus Host-Tab anzeigen
                tbIpAddress.Text = m_sHostIp

                ' Dienste aus Host-Tab anzeigen
                UpdateHostServiceList(m_sMyServiceTypes, True)

                ' TCP-Port uebergeben
                If Len(m_sTcpPort) > 0 Then
                    tbTcpPort.Text = m_sTcpPort
                End If

                ' Passwort für RCP-Dienst uebergeben
                If Len(m_sRcpPwd) > 0 Then
                    tbRcpPwd.Text = m_sRcpPwd
                End If

                ' Naechste Pruefung anstossen
                m_lCheckHostTabState = 3
                Timer1.Start()

            ' Requested tokens unknown to the definitions file produce an error message; known
            ' ones absent from this computer's row prepend a note to sHostInfo. Splitting the
            ' comma-wrapped list yields empty first and last parts, which the length test skips.
            ' With notes, the form is shown and states 4 and 5 follow; otherwise the state jumps
            ' to 6 and the block after the Select finishes in this same call.
            Case 3
                Timer1.Stop()

                ' Dienste aus Host-Tab pruefen
                Dim asMyServiceTypes As String() = Split(m_sMyServiceTypes, ",")
                'get the services of this host from the host tab
                sHostServices = "," & GetHostServices() & ","

                For lIdx As Integer = 0 To UBound(asMyServiceTypes)
                    If Len(asMyServiceTypes(lIdx)) > 0 Then
                        Dim bFound As Boolean = False

                        For lIdx2 As Integer = 1 To UBound(m_asServiceTokens)
                            If m_asServiceTokens(lIdx2) = asMyServiceTypes(lIdx) Then
                                bFound = True
                                Exit For
                            End If
                        Next lIdx2
                        If bFound = True Then
                            If InStr(1, sHostServices, "," & asMyServiceTypes(lIdx) & ",") = 0 Then
                                sHostInfo = TelveRen.f_ml.GetRow(51, "Für diesen PC (%0:%1) ist noch nicht der Diensttyp %2 eingetragen.\r", m_sHostName, m_sHostIp, asMyServiceTypes(lIdx)) & sHostInfo
                            End If
                        Else
                            MideViaLib.MideVia_Msg(Me, MideViaLib.MideViaLib.MSGLEVEL.S_ERROR, TelveRen.f_ml.GetRow(48, "Host-Tabellen-Editor"), TelveRen.f_ml.GetRow(57, "Der von dieser Anwendung gewünschte Diensttyp %0 ist in der Host-Tabelle nicht vorgesehen.", asMyServiceTypes(lIdx)), "?")
                        End If
                    End If
                Next lIdx

                If Len(sHostInfo) Then
                    sHostLog = TelveRen.f_ml.GetRow(59, "HINWEIS:\rFehler beim Laden der Host-Tabelle '%0' gefunden", m_sHostTabFileName) & ":" & vbCr & vbCr & sHostInfo & vbCr & vbCr & MideViaLib.MideVia_AppFamily & " " & TelveRen.f_ml.GetRow(61, "%APPFAMILY% hilft Ihnen mit dem folgenden Formular, die Host-Tabelle zu bearbeiten ...")
                    LogMgr.LogMsg(Me, sHostLog)
                    WindowState = FormWindowState.Normal
                    'shows the dialog
                    Show()

                    m_lCheckHostTabState = 4
                    Timer1.Start()

                Else
                    'no errors
                    m_lCheckHostTabState = 6
                End If

            Case 4
                Timer1.Stop()

                ' Gewählten Eintrag ermitteln
                MideViaLib.MideVia_SelectListboxItem(lbHostNames, m_sHostName)

                m_lCheckHostTabState = 5
                Timer1.Start()

            ' Hide comes before ShowDialog because a form that is already visible cannot be shown
            ' modally; the call blocks until the form is hidden again, and the name is read afresh
            ' since it may have been renamed meanwhile.
            Case 5
                Timer1.Stop()

                MsgBox(sHostLog, , MideViaLib.MideViaLib.MideVia_AppFamily & " - " & TelveRen.f_ml.GetRow(62, "Hinweise zur Host-Tabelle"))

                Me.Hide()
                ShowDialog()

                ' Host-Namen ermitteln
                m_sHostName = GetNameFromIpAddress(m_sHostIp)

                m_lCheckHostTabState = 6

        End Select

        ' Restores the window state saved in state 0 and reports the result; Timer1 is stopped at
        ' this point, and the state stays 6 until Check resets it.
        If m_lCheckHostTabState = 6 Then
            'hides Hostlist
            Me.Hide()

            WindowState = eFormWindowState

            ' We've got our first answer now.
            RaiseEvent evHostTabReady(m_sHostName, m_sHostIp)
        End If

    End Sub

    ''' <summary>
    ''' Reads the host table file into m_oHosts and returns notes, each ending in CR; an empty
    ''' result means nothing was found to report. The encrypted form is tried first, and the
    ''' encryption box ends up checked when the keyed load succeeds and unchecked otherwise, so a
    ''' later StoreHostTab writes the file in the same form.
    ''' </summary>
    Private Function LoadHostTab() As String
        Dim lIdx As Integer
        Dim lIdx2 As Integer
        Dim sHostName As String = ""
        Dim sHostServices As String = ""
        Dim sHostLog As New StringBuilder
        ' Content of the previous load, kept across calls to detect changes; since the loaded text
        ' always ends in CRLF, the first load differs from the empty start and raises
        ' evHostTabChanged.
        Static Dim sHostTabOld As String = ""
        Dim oIpAddress As cStringList

        'check whether a filename was given
        If Len(m_sHostTabFileName) = 0 Then
            'no filename was given though needed
            sHostLog.Append(TelveRen.f_ml.GetRow(63, "Kein Dateiname für Host-Tabelle angegeben.") & vbCr)
        Else
            'check whether the filename exists
            If Len(Dir(m_sHostTabFileName)) = 0 Then
                'the fill has not found
                sHostLog.Append(TelveRen.f_ml.GetRow(69, "Host-Tabellen-Datei '%0' nicht gefunden.", m_sHostTabFileName) & vbCr)
            Else
                'the file has been found
                ' First try to decrypt Host-Tab
                chbEncryption.CheckState = System.Windows.Forms.CheckState.Checked
                m_oHosts.SetKey(HOSTTABKEY)
                If m_oHosts.Load(m_sHostTabFileName) = False Then
                    chbEncryption.CheckState = System.Windows.Forms.CheckState.Unchecked
                    m_oHosts.SetKey("")
                    m_oHosts.Load(m_sHostTabFileName)
                End If

                ' Missing line terminator ?
                If Strings.Right(m_oHosts.sList, 2) <> vbCrLf Then
                    ' A missing final CRLF is appended, so the text compared below and written
                    ' later always ends in a line break.
                    m_oHosts.sList &= vbCrLf
                End If

                If sHostTabOld <> m_oHosts.sList Then
                    sHostTabOld = m_oHosts.sList

                    ' SEND EVENT
                    RaiseEvent evHostTabChanged()
                End If

                oIpAddress = New cStringList

                oIpAddress.sSeparator = "."
                ' Walks the rows from last to first so that RemoveItem on an empty row does not
                ' shift rows still to be visited. A row with neither name nor address is removed;
                ' otherwise the first missing cell or a malformed address yields a note.
                For lIdx = m_oHosts.GetSeparatorCount() To 1 Step -1
                    sHostName = m_oHosts.GetSubItem(lIdx, HTCOLS.HT_HOSTNAME)
                    oIpAddress.sList = m_oHosts.GetSubItem(lIdx, HTCOLS.HT_IPADDRESS)
                    sHostServices = m_oHosts.GetSubItem(lIdx, HTCOLS.HT_SERVICES)

                    If Len(sHostName) = 0 AndAlso Len(oIpAddress.sList) = 0 Then
                        ' Delete empty entries
                        m_oHosts.RemoveItem(lIdx)
                    ElseIf Len(sHostName) = 0 Then
                        sHostLog.Append(TelveRen.f_ml.GetRow(64, "Kein Hostname für IP-Adresse") & " '" & oIpAddress.sList & "' " & TelveRen.f_ml.GetRow(65, "eingetragen!") & vbCr)
                    ElseIf Len(oIpAddress.sList) = 0 Then
                        sHostLog.Append(TelveRen.f_ml.GetRow(66, "Keine IP-Adresse für Host") & " '" & sHostName & "' " & TelveRen.f_ml.GetRow(65, "eingetragen!") & vbCr)
                    ElseIf Len(sHostServices) = 0 Then
                        sHostLog.Append(TelveRen.f_ml.GetRow(67, "Kein Diensttyp für Host") & " '" & sHostName & "' " & TelveRen.f_ml.GetRow(65, "eingetragen!") & vbCr)
                    ElseIf oIpAddress.GetSeparatorCount() <> 3 Then
                        'IP address is built wrong as an IP address has only three separators
                        sHostLog.Append(TelveRen.f_ml.GetRow(68, "Unzulässiges Format bei IP-Adresse für Host") & " '" & sHostName & "'!" & vbCr)
                    Else
                        ' Compares the row with every other row; a duplicate pair is reported
                        ' twice, once from each side, for names and addresses alike.
                        For lIdx2 = 1 To m_oHosts.GetSeparatorCount()
                            If lIdx <> lIdx2 Then
                                If m_oHosts.GetSubItem(lIdx2, HTCOLS.HT_HOSTNAME) = sHostName Then
                                    sHostLog.Append(TelveRen.f_ml.GetRow(70, "Der Hostname") & " '" & sHostName & "' " & TelveRen.f_ml.GetRow(71, "kommt mehrfach vor!") & vbCr)
                                End If

                                If m_oHosts.GetSubItem(lIdx2, HTCOLS.HT_IPADDRESS) = oIpAddress.sList Then
                                    sHostLog.Append(TelveRen.f_ml.GetRow(72, "Die IP-Adresse") & " '" & oIpAddress.sList & "' " & TelveRen.f_ml.GetRow(71, "kommt mehrfach vor!") & vbCr)
                                End If
                            End If
                        Next lIdx2
                    End If
                Next lIdx
                cObjectMgr.DisposeObj(oIpAddress)
            End If
        End If

        LoadHostTab = sHostLog.ToString
    End Function

    ''' <summary>
    ''' Writes the table with the key chosen by the encryption box, then refreshes the list; each
    ''' editing handler ends here.
    ''' </summary>
    Private Sub StoreHostTab()

        If chbEncryption.CheckState = System.Windows.Forms.CheckState.Checked Then
            m_oHosts.SetKey(HOSTTABKEY)
        Else
            m_oHosts.SetKey("")
        End If
        m_oHosts.Store(m_sHostTabFileName)

        'Update display each time
        UpdateDisplay()
    End Sub
#Region " PRIVATE ROUTINES "
    ''' <summary>
    ''' Rebuilds the host list from the table, but only when the table text differs from the last
    ''' rebuild. The previous selection is found again by name, falling back to the first entry, and
    ''' the selection change refills the detail boxes. The IP box caret is restored because typing
    ''' there stores the table, rebuilds the list and rewrites the box, which would move the caret.
    ''' </summary>
    Private Sub UpdateDisplay()
        Dim lIdx As Integer
        Dim lLastCursor As Integer
        Dim sLastHostName As String

        ' Prüfen, ob nde Formularanzeige update erforderlich ist
        Static Dim sLastList As String = ""
        If sLastList = m_oHosts.sList Then Exit Sub
        sLastList = m_oHosts.sList

        m_bDisableGuiEventHandler = True

        ' zuletzt gewählten Namen merken
        sLastHostName = lbHostNames.SelectedItem
        ' Cursorposition merken
        lLastCursor = tbIpAddress.SelectionStart

        '' Alles löschen
        lbHostNames.Items.Clear()
        ' Host-Namen aus Host-Tab anzeigen
        For lIdx = 1 To m_oHosts.GetSeparatorCount()
            lbHostNames.Items.Add(m_oHosts.GetSubItem(lIdx, HTCOLS.HT_HOSTNAME))
        Next lIdx

        If lbHostNames.Items.Count > 0 Then
            ' zuletzt gewählten Namen selektieren
            If Len(sLastHostName) > 0 Then
                MideViaLib.MideVia_SelectListboxItem(lbHostNames, sLastHostName)
            End If
            ' falls kein Eintrag selektiert, den ersten Eintrag selektieren
            If lbHostNames.SelectedIndex < 0 Then
                lbHostNames.SelectedIndex = 0
            End If
        End If

        ' Cursorposition wieder herstellen
        tbIpAddress.SelectionStart = lLastCursor

        m_bDisableGuiEventHandler = False
    End Sub

    ''' <summary>
    ''' Sets the check marks from a comma-wrapped token list; bOnlyAddServices limits it to turning
    ''' marks on. Example with tokens A, B, C (items 0 to 2), A and C checked and list ",B,": with
    ''' True only B gets checked; with False A and C are unchecked and B is checked. Marks set by
    ''' code do not reach the services handler, so on any change it is called directly to write the
    ''' selected host's cell and store.
    ''' </summary>
    Private Sub UpdateHostServiceList(ByVal sMyServiceTypes As String, Optional ByVal bOnlyAddServices As Boolean = False)
        Dim lIdx As Integer
        Dim bCheck As Boolean
        Dim bChanged As Boolean = False

        ' Listenelemente markieren
        For lIdx = 1 To UBound(m_asServiceTokens)
            bCheck = (InStr(1, sMyServiceTypes, "," & m_asServiceTokens(lIdx) & ",") <> 0)
            If bOnlyAddServices = False OrElse bCheck Then
                If bCheck <> lbServices.GetItemChecked(lIdx - 1) Then
                    lbServices.SetItemChecked(lIdx - 1, bCheck)
                    bChanged = True
                End If
            End If
        Next lIdx

        ' Changed ?
        If bChanged Then
            lbServices_SelectedIndexChanged(Me, EventArgs.Empty)
        End If

    End Sub

    ''' <summary>
    ''' Returns column colFind of the first row whose colSearch cell equals sSearch, or "" when no
    ''' row matches.
    ''' </summary>
    Private Function GetColEntryBySearch(ByVal sSearch As String, ByVal colSearch As HTCOLS, ByVal colFind As HTCOLS) As String

        Dim lIndex As Integer

        lIndex = GetColIndexBySearch(sSearch, colSearch)
        If lIndex > 0 Then
            GetColEntryBySearch = m_oHosts.GetSubItem(lIndex, colFind)
        Else
            GetColEntryBySearch = ""
        End If

    End Function

    ''' <summary>
    ''' Linear scan for the first matching 1-based row; 0 means no match or no table created yet.
    ''' </summary>
    Private Function GetColIndexBySearch(ByVal sSearch As String, ByVal colSearch As HTCOLS) As Integer

        Dim lIndex As Integer

        If m_oHosts Is Nothing Then Return 0
        For lIndex = 1 To m_oHosts.GetSeparatorCount()
            If m_oHosts.GetSubItem(lIndex, colSearch) = sSearch Then
                Return lIndex
            End If
        Next

        Return 0
    End Function
#End Region

End Class

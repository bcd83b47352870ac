' Shows, in one label, the DNS host name for an IP address, looked up asynchronously and
' colour-coded by outcome. SetIpAddress parses or accepts an address, shows a busy state and
' starts Dns.BeginGetHostEntry. The callback runs off the UI thread, turns the result or exception
' into text and a status, and marshals it through BeginInvoke to ResultHandler, which updates the
' label, stores the status and raises evDnsHostNameResult. A per-instance call counter tags every
' update, and ResultHandler drops any tag not newer than the last one applied, so a slow earlier
' lookup cannot overwrite a later one.
Imports System.Net
Imports System.Net.Sockets


Public Class ctlDnsHostName

    Public Enum GETHOSTNAMESTAT
        HNS_Idle = 0      'letztes Ergebnis akzeptiert
        HNS_Busy          'dns-query gestartet, noch kein Resultat
        HNS_HostNameValid 'hostname gültig
        HNS_InvalidIpAddress
        HNS_UnknownHost   'unknown host
        HNS_AnErrorOccured
        HNS_Undefined     'undefined
    End Enum

    ''' <summary>
    ''' Travels as AsyncState so the callback knows which address and which counter value its result
    ''' belongs to.
    ''' </summary>
    Private Class MyAsyncCallData
        Private m_sIpa As String
        Private m_i64CallIdx As Int64

        Sub New(ByVal sIpa As String, ByVal i64CallIdx As Int64)
            m_sIpa = sIpa
            m_i64CallIdx = i64CallIdx
        End Sub

        Function GetCallIdx() As Int64
            Return m_i64CallIdx
        End Function

        Function GetRequestedIpa() As String
            Return m_sIpa
        End Function
    End Class

    ''' <summary>
    ''' Holds only the latest address set before the handle existed; a later call replaces it.
    ''' </summary>
    Private m_IpaPending As IPAddress   'externes set pending
    Private m_i64CallCtr As Int64 = 0
    Private m_eStatus As GETHOSTNAMESTAT = GETHOSTNAMESTAT.HNS_Idle

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Event evDnsHostNameResult(ByVal sender As ctlDnsHostName, _
                                     ByVal hostnamestatus As GETHOSTNAMESTAT, _
                                     ByRef sIpa As String, _
                                     ByRef sHostName As String)

    ''' <summary>
    ''' Returns True only when a lookup was started; without a window handle it stores the address,
    ''' returns False and leaves the lookup to the HandleCreated handler.
    ''' </summary>
    Public Function SetIpAddress(ByVal ipa As IPAddress) As Boolean
        If Not Me.IsHandleCreated Then
            m_IpaPending = ipa
            Return False
        End If

        ' The busy display and the lookup each take their own index. Example: counter 4 shows Busy
        ' as 5 and tags the lookup 6, so its result is newer than Busy and gets applied.
        m_i64CallCtr += 1
        ResultHandler(ipa.ToString, "searching...", m_i64CallCtr, GETHOSTNAMESTAT.HNS_Busy)
        m_i64CallCtr += 1
        Try
            Dns.BeginGetHostEntry(ipa, _
                                  AddressOf GetHostEntryCallback, _
                                  New MyAsyncCallData(ipa.ToString, m_i64CallCtr))
            Return True
        Catch ex As Exception
            ResultHandler(ipa.ToString, _
                          "Exception in SetIpAddress(IPAddress): " & ex.ToString, _
                          m_i64CallCtr, _
                          GETHOSTNAMESTAT.HNS_AnErrorOccured)
            Return False
        End Try
    End Function

    Public Function SetIpAddress(ByRef sIpa As String) As Boolean
        ' Len of Nothing is also 0, so Nothing resets to Idle the same way.
        If Len(sIpa) = 0 Then
            m_i64CallCtr += 1
            ResultHandler(sIpa, "", m_i64CallCtr, GETHOSTNAMESTAT.HNS_Idle)
            Return True
        End If

        Try

            Dim ipa As New IPAddress(0)
            If IPAddress.TryParse(sIpa, ipa) Then
                Return SetIpAddress(ipa)
            End If

            m_i64CallCtr += 1
            ResultHandler(sIpa, "invalid ip address", _
                          m_i64CallCtr, GETHOSTNAMESTAT.HNS_InvalidIpAddress)
            Return False
        Catch ex As Exception
            m_i64CallCtr += 1
            ResultHandler(sIpa, _
                          "Exception in SetIpAddress(String): " & ex.ToString, _
                          m_i64CallCtr, GETHOSTNAMESTAT.HNS_AnErrorOccured)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The label can hold a status or error text rather than a name, so check GetHostNameStatus
    ''' before using this.
    ''' </summary>
    Public Function GetHostName() As String
        Return labDnsHostName.Text
    End Function

    Public Function GetHostNameStatus() As GETHOSTNAMESTAT
        Return m_eStatus
    End Function

    Private Sub labDnsHostName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles labDnsHostName.Click
        Dim sTitle As String = "Hostname from DNS"
        If Not labDnsHostName.Tag Is Nothing Then sTitle &= " for " & labDnsHostName.Tag.ToString
        MideViaLib.MideViaLib.MideVia_TextDisplay(labDnsHostName.Text, sTitle, 10, -36, 500, 100)
    End Sub

    Private Sub ctlDnsHostName_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        If m_IpaPending Is Nothing Then Return
        ' Replayed once, so a recreated handle does not look up the old address again.
        Dim ipa As IPAddress = m_IpaPending
        m_IpaPending = Nothing
        SetIpAddress(ipa)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so it touches no controls directly.
    ''' </summary>
    Private Sub GetHostEntryCallback(ByVal ar As IAsyncResult)
        Dim stat As GETHOSTNAMESTAT = GETHOSTNAMESTAT.HNS_Undefined
        Dim sIpa As String = "undefined"
        Dim sRslt As String
        Dim i64CallIdx As Int64 = 0
        Try
            Dim md As MyAsyncCallData = CType(ar.AsyncState, MyAsyncCallData)
            sIpa = md.GetRequestedIpa
            ' If the cast fails, i64CallIdx stays 0 and ResultHandler discards the result.
            i64CallIdx = md.GetCallIdx

            Dim he As System.Net.IPHostEntry = Dns.EndGetHostEntry(ar)
            sRslt = he.HostName
            stat = GETHOSTNAMESTAT.HNS_HostNameValid

        Catch sock As SocketException
            Select Case sock.ErrorCode
                Case 11001  'unknown host
                    sRslt = "unknown host"
                    stat = GETHOSTNAMESTAT.HNS_UnknownHost
                Case Else
                    Dim s As String = sock.ToString
                    ' Flattens the exception text to a single line for the label.
                    s = Replace(s, vbCr, " ")
                    s = Replace(s, vbLf, " ")
                    s = Replace(s, vbTab, " ")
                    sRslt = "SocketException " & sock.ErrorCode.ToString & " in GetHostEntryCallback: " & s
                    stat = GETHOSTNAMESTAT.HNS_AnErrorOccured
            End Select

        Catch ex As Exception
            Dim s As String = ex.ToString
            s = Replace(s, vbCr, " ")
            s = Replace(s, vbLf, " ")
            s = Replace(s, vbTab, " ")
            sRslt = "Exception in GetHostEntryCallback: " & s
            stat = GETHOSTNAMESTAT.HNS_AnErrorOccured
        End Try

        ' BeginInvoke needs a handle; without one the result is dropped.
        If Me.IsHandleCreated Then
            Me.BeginInvoke(New delegateNewResult(AddressOf ResultHandler), sIpa, sRslt, i64CallIdx, stat)
        End If

    End Sub

    Private Delegate Sub delegateNewResult(ByRef sIpa As String, _
                                  ByRef sHostName As String, _
                                  ByVal i64ResultIdx As Int64,
                                  ByVal stat As GETHOSTNAMESTAT)

    ''' <summary>
    ''' Must run on the UI thread. sIpa and sHostName are ByRef and passed on to the event ByRef, so
    ''' a handler assigning them changes the caller's string where one was passed in, as in
    ''' SetIpAddress(String).
    ''' </summary>
    Private Sub ResultHandler(ByRef sIpa As String, _
                              ByRef sHostName As String, _
                              ByVal i64ResultIdx As Int64, _
                              ByVal status As GETHOSTNAMESTAT)

        If i64ResultIdx = 0 Then Return

        ' A Static local in an instance method is kept per control instance, so every control
        ' filters its own results.
        Static i64Old As Int64 = 0

        ' Example: Busy 7 applied, then an older lookup result 6 arrives; 6 <= 7, so it is
        ' ignored.
        If i64ResultIdx <= i64Old Then Return

        i64Old = i64ResultIdx
        m_eStatus = status

        Select Case status
            Case GETHOSTNAMESTAT.HNS_HostNameValid
                labDnsHostName.BackColor = System.Drawing.Color.Lime
            Case GETHOSTNAMESTAT.HNS_Busy
                labDnsHostName.BackColor = System.Drawing.Color.Yellow
            Case GETHOSTNAMESTAT.HNS_Idle
                labDnsHostName.BackColor = System.Drawing.Color.Gray
            Case GETHOSTNAMESTAT.HNS_UnknownHost
                labDnsHostName.BackColor = System.Drawing.Color.White
            Case GETHOSTNAMESTAT.HNS_Undefined
                labDnsHostName.BackColor = System.Drawing.Color.BlueViolet
            Case Else  'inclusive HNS_AnErrorOccured
                labDnsHostName.BackColor = System.Drawing.Color.LightSalmon
        End Select

        ' The label is set before the event is raised, so handlers changing the ByRef arguments do
        ' not affect what it shows.
        labDnsHostName.Text = sHostName   'externes result übergeben
        labDnsHostName.Tag = sIpa
        RaiseEvent evDnsHostNameResult(Me, status, sIpa, sHostName)
    End Sub

End Class

Option Strict On
Option Explicit On

Imports MideViaLib
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Net.NetworkInformation

Public Class ctlPingInfo
	''' <summary>
	''' enum to show the actual status of our ping info
	''' </summary>
	''' <remarks></remarks>
	Public Enum PINGINFOSTAT
		PIS_Idle = 0		' none requested
		PIS_Busy = 1		' request pending
		PIS_ReplyOK = 2		' reply received, no error
		PIS_ReplyError = 3	' reply received, error on remote side
		PIS_InvalidIpAddress = 4 ' invalid address sent
		PIS_Cancelled = 5	' ping cancelled
		PIS_AnErrorOccured = 6
		' always last
		PIS_Undefined = 7		' no idea
	End Enum

	Private Delegate Sub delegateNewResult(ByRef sIpa As String, ByRef sPingInfo As String, _
		ByVal i64ResultIdx As Long, ByVal stat As PINGINFOSTAT)

	Private Class MyAsyncCallData
		Dim m_sIpa As String
		Dim m_i64CallIdx As Long
		Public Sub New(ByVal sIpa As String, ByVal i64CallIdx As Long)
			m_sIpa = sIpa
			m_i64CallIdx = i64CallIdx
		End Sub
		Public Function GetCallIdx() As Long
			Return m_i64CallIdx
		End Function
		Public Function GetRequestedIpa() As String
			Return m_sIpa
		End Function
	End Class
	' -- members
	Dim m_Ipa As Net.IPAddress
	Dim m_IpaPending As Net.IPAddress		' if we set the IP before the control's handle is created
	Dim m_i64CallCtr As Long = 0
	Dim m_eStatus As PINGINFOSTAT = PINGINFOSTAT.PIS_Idle

	Public Function SetIpAddress(ByVal ipa As Net.IPAddress) As Boolean
		' -- we only can work if we have a handle,
		' -- so store it and wait.
		If Not (Me.IsHandleCreated) Then
			m_IpaPending = ipa
			Return False
		End If
		' new async ping
		m_Ipa = ipa
		' The busy state takes index n and the ping takes n+1, so the reply still passes the
		' ordering check in ResultHandler after its own busy result.
		m_i64CallCtr += 1
		ResultHandler(ipa.ToString, "pinging...", m_i64CallCtr, PINGINFOSTAT.PIS_Busy)
		' requested async ping info
		m_i64CallCtr += 1
		Try
			Dim oPing As New System.Net.NetworkInformation.Ping
			AddHandler oPing.PingCompleted, AddressOf Me.PingCompletedCallback
			Dim buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(New String("a"c, 32))
			Dim timeout As Integer = 12000 ' -- 12 secs
			' TTL 128 with the don't-fragment flag set.
			Dim options As New PingOptions(128, True)
			' Send the ping asynchronously.
			oPing.SendAsync(ipa, timeout, buffer, options, New MyAsyncCallData(ipa.ToString, m_i64CallCtr))
			Return True
		Catch ex As Exception
			' m_i64CallCtr already holds the ping's index here, so this error takes that slot
			' instead of a new one.
			ResultHandler(ipa.ToString, "Exception in SetIpAddress(IPAddress): " & ex.ToString, _
				m_i64CallCtr, PINGINFOSTAT.PIS_AnErrorOccured)
			Return False
		End Try
	End Function

	Public Function SetIpAddress(ByRef sIpa As String) As Boolean
		' An empty address shows the idle state and sends no ping.
		If Len(sIpa) = 0 Then
			m_i64CallCtr += 1
			ResultHandler(sIpa, "", m_i64CallCtr, PINGINFOSTAT.PIS_Idle)
			Return True
		End If
		Try
			' The initial value is overwritten by TryParse.
			Dim ipa As New Net.IPAddress(0)
			If Net.IPAddress.TryParse(sIpa, ipa) Then
				Return Me.SetIpAddress(ipa)
			End If
			m_i64CallCtr += 1
			ResultHandler(sIpa, "invalid ip address", m_i64CallCtr, PINGINFOSTAT.PIS_InvalidIpAddress)
			Return False
		Catch ex As Exception
			m_i64CallCtr += 1
			ResultHandler(sIpa, "Exception in SetIpAddress(String): " & ex.ToString, _
					m_i64CallCtr, PINGINFOSTAT.PIS_AnErrorOccured)
			Return False
		End Try
	End Function

	Public Function SetInterval(ByVal i32Seconds As Integer) As Boolean
		If i32Seconds = 0 Then
			Me.Timer1.Stop()
			Return True
		End If
		' new interval
		Try
			' Seconds become milliseconds, so 5 gives 5000. Values the timer rejects, or that
			' overflow the multiply, end in the Catch and return False.
			Me.Timer1.Interval = i32Seconds * 1000	   ' a second
			Me.Timer1.Start()
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function GetPingInfo() As String
		Return Me.labPingInfo.Text
	End Function

	Public Function GetPingInfoStatus() As PINGINFOSTAT
		Return m_eStatus
	End Function

	Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
		' handler for timer tick
		If m_Ipa Is Nothing Then
			Return
		End If
		' A tick is skipped while a ping is pending, so pings never overlap.
		If m_eStatus = PINGINFOSTAT.PIS_Busy Then
			Return
		End If
		SetIpAddress(m_Ipa)
	End Sub

	Private Sub labPingInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles labPingInfo.Click
		Dim sTitle As String = "PingInfo via ICMP"
		If Me.labPingInfo.Tag IsNot Nothing Then
			sTitle &= " from " & Me.labPingInfo.Tag.ToString
		End If
		MideVia_TextDisplay(Me.labPingInfo.Text, sTitle, 10, -36, 500, 100)
	End Sub

	Private Sub ctlPingInfo_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
		' if we set an IP before we could create a handle, 
		' then the ping info will not be retrieved, 
		' so let's do it now
		If m_IpaPending Is Nothing Then
			Return
		End If
		' Replayed once, so a recreated handle does not ping the old address again.
		Dim ipa As Net.IPAddress = m_IpaPending
		m_IpaPending = Nothing
		SetIpAddress(ipa)
	End Sub

	Private Sub PingCompletedCallback(ByVal sender As Object, ByVal e As PingCompletedEventArgs)
		Dim sIpa As String = "undefined"
		Dim sInfo As String = "undefined"
		Dim i64CallIdx As Long = 0
		Dim stat As PINGINFOSTAT = PINGINFOSTAT.PIS_Undefined

		If (e.Cancelled) Then
			stat = PINGINFOSTAT.PIS_Cancelled
			sInfo = "cancelled"
		ElseIf (e.Error IsNot Nothing) Then
			stat = PINGINFOSTAT.PIS_AnErrorOccured
			sInfo = "PingError: " & e.Error.ToString
		ElseIf e.Reply.Status = IPStatus.Success Then
			stat = PINGINFOSTAT.PIS_ReplyOK
			sInfo = "OK: " & e.Reply.RoundtripTime & " ms" & _
				" from " & e.Reply.Address.ToString
		Else
			stat = PINGINFOSTAT.PIS_ReplyError
			sInfo = e.Reply.Status.ToString
		End If
		' UserState is always the MyAsyncCallData passed to SendAsync, which gives the reply the
		' index of its request.
		Dim myasync As MyAsyncCallData = CType(e.UserState, MyAsyncCallData)
		sIpa = myasync.GetRequestedIpa
		i64CallIdx = myasync.GetCallIdx
		' Each ping object serves one request.
		CType(sender, Ping).Dispose()
		ResultHandler(sIpa, sInfo, i64CallIdx, stat)
	End Sub

	Private Sub ResultHandler(ByRef sIpa As String, ByRef sPingInfo As String, _
			ByVal i64ResultIdx As Long, ByVal status As PINGINFOSTAT)
		' Index 0 is never handed out, because every caller increments the counter first.
		If i64ResultIdx = 0 Then
			Return
		End If
		' Results with an index at or below the last one accepted are dropped. For example, a
		' reply tagged 2 that arrives after a busy result tagged 3 is ignored.
		Static i64LastIdx As Long = 0
		If i64ResultIdx <= i64LastIdx Then
			' this result is not actual
			Return
		End If
		i64LastIdx = i64ResultIdx
		m_eStatus = status
		Select Case status
			Case PINGINFOSTAT.PIS_ReplyOK
				labPingInfo.BackColor = Color.Lime
			Case PINGINFOSTAT.PIS_Busy
				labPingInfo.BackColor = Color.Yellow
			Case PINGINFOSTAT.PIS_Idle
				labPingInfo.BackColor = Color.Gray
			Case PINGINFOSTAT.PIS_Cancelled
				labPingInfo.BackColor = Color.LightSalmon
			Case PINGINFOSTAT.PIS_Undefined
				labPingInfo.BackColor = Color.BlueViolet
			Case Else
				labPingInfo.BackColor = Color.LightSalmon
		End Select
		' A busy result only writes the text while the label still shows "-". Later pings turn it
		' yellow but keep the previous result visible.
		If status <> PINGINFOSTAT.PIS_Busy Or _
				Me.labPingInfo.Text = "-" Then
			' set only once for a series
			Me.labPingInfo.Text = sPingInfo
			Me.labPingInfo.Tag = sIpa
		End If
		RaiseEvent evPingInfoResult(Me, status, sIpa, sPingInfo)
	End Sub
	''' <summary>
	''' documentation for users
	''' </summary>
	Public Event evPingInfoResult(ByVal sender As ctlPingInfo, ByVal pinginfostatus As PINGINFOSTAT, _
		ByRef sIpa As String, ByRef sPingInfo As String)
End Class

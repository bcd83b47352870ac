Option Explicit On
Option Strict On

Imports MideViaLib
Imports MideViaLib.cStringList
Imports System.Net


Public Class frmNetworkAdaptors
	Inherits System.Windows.Forms.Form
	Private m_oAdapterList As MideViaLib.cStringList
	Private m_lCnt As Integer = 0
	' dispose stuff
	Private m_bDisposed As Boolean = False
	' standard c'tor stuff
	Friend Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		UpdateAdaptorList()
	End Sub

	Public Function GetList() As MideViaLib.cStringList
		If m_oAdapterList Is Nothing Then
			UpdateAdaptorList()
		End If
		Return m_oAdapterList
	End Function

	Public Function GetSelectedIp() As String
		If lbNetworkAdapter.Items.Count > 0 AndAlso _
				lbNetworkAdapter.SelectedIndex > -1 Then
			' Row n of the list box and item n+1 of m_oAdapterList come from the same address,
			' because UpdateAdaptorList fills both in the same order.
			Return m_oAdapterList.GetItem(lbNetworkAdapter.SelectedIndex + 1)
		End If
		Return ""
	End Function
	' standard language handlers, one for every form
	Friend Sub LanguageHandler()
		Me.Text = " " & MideVia_AppFamily & " " & MideVia_AppComponent & " - " & f_ml.GetRow(43, "Auswahl IP-Adresse")
	End Sub

	Private Sub frmNetworkAdaptors_Activated(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) _
		Handles MyBase.Activated
		UpdateAdaptorList()
	End Sub

	Private Sub frmNetworkAdaptors_FormClosing(ByVal sender As Object, _
		ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		' Closing only hides the form until the application has ended, so the same instance and
		' its list are reused.
		If MideVia_AppStatus <> APPSTATUS.APPSTAT_ENDED Then
			Me.Hide()
			e.Cancel = True
		End If
	End Sub

	Private Sub lbNetworkAdapter_SelectedIndexChanged(ByVal eventSender As Object, _
			ByVal eventArgs As System.EventArgs) Handles lbNetworkAdapter.SelectedIndexChanged
		' Picking an entry closes the window at once, and the caller reads GetSelectedIp
		' afterwards. Clearing the list on activation raises this too, with no entry picked.
		If lbNetworkAdapter.SelectedIndex < 0 Then Return
		Me.Hide()
	End Sub

	Private Sub UpdateAdaptorList()
		m_oAdapterList = New MideViaLib.cStringList
		m_oAdapterList.sSeparator = vbTab
		m_lCnt = 0
		Me.lbNetworkAdapter.Items.Clear()

		Dim ipAddresses As IPAddress() = Dns.GetHostAddresses(Dns.GetHostName())
		Dim intCounter As Integer
		Dim ip As String

		For intCounter = 0 To ipAddresses.Length - 1
			' Only IPv4 addresses are kept. m_lCnt numbers them from 1 for display, for example
			' "1.: " followed by the address.
			If ipAddresses(intCounter).AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
				ip = ipAddresses(intCounter).ToString()
				m_lCnt += 1
				m_oAdapterList.AddItem(ip)
				Me.lbNetworkAdapter.Items.Add(m_lCnt & ".: " & ip)
			End If
		Next
	End Sub
End Class

Option Explicit On

Imports MideViaLib

Friend Class cRcpDispatcher
  '-------------------------------------------------------------------------------
  ' Klasse: cRcpDispatcher
  ' Zweck: 
  '   Offenes Logical-Endpoint Objekt für RALVIBEX Gateways, Schnittstellen Module, Remote Configuration, Remote Software Update
  '   und andere Projekte, die unter Verwendung der Ralvibex-TcpProt-DLL.
  '
  '-------------------------------------------------------------------------------

#Region "Private Declarations"
  Private m_loIRcp As New List(Of IRcp)
  Private m_bDisposed As Boolean = False 'Object disposed flag
#End Region

#Region "Public Interface"
  Friend Sub New(ByVal oTCP As ctlTcpRcp, ByRef loIRcp As List(Of IRcp))
    Dim oRcp As IRcp
    ObjNew(Me)

    m_loIRcp = loIRcp
    If m_loIRcp.Count = 0 Then
      MideVia_AppError("RcpDispatcher", "There was an incoming TCP call, but no protocol module to handle it")
    Else
      For Each oRcp In m_loIRcp
        '.......................................................
        oRcp.Init(oTCP)
        '.......................................................
      Next
    End If
  End Sub

  Friend Sub Dispose(Optional ByVal oExeptThisRcpFromClose As IRcp = Nothing)
    If ObjDisposed(Me, m_bDisposed) Then Exit Sub

    Dim oIRcp As IRcp
    For Each oIRcp In m_loIRcp
      If oIRcp IsNot oExeptThisRcpFromClose Then
        oIRcp.DisconnectTcpAtDispose = False
        oIRcp.Dispose()
      End If
      oIRcp = Nothing
    Next
  End Sub

#End Region

End Class 'cRcpDispatcher

''' <summary>
''' Disposable contract that receives a ctlTcpRcp through Init, exposes it, and also exposes a
''' protocol string and a write-only disconnect-at-dispose flag.
''' </summary>
Public Interface IRcp
    Inherits IDisposable

    Sub Init(ByVal oTCP As ctlTcpRcp)

    ReadOnly Property TCP() As ctlTcpRcp

    ReadOnly Property Protocol() As String

    WriteOnly Property DisconnectTcpAtDispose() As Boolean

End Interface

' Stand-in for the outside library's object manager (MideViaLib.cObjectMgr): guards against a
' second Dispose and releases references.
Namespace MideViaLib

    Public Class cObjectMgr

        ''' <summary>Called by every constructor; this stand-in keeps no instance register.</summary>
        Public Shared Sub ObjNew(Of T)(ByVal o As T, Optional ByVal sInfo As String = "")
        End Sub

        ''' <summary>Returns True when bDisposed was already set; otherwise sets it and returns False.</summary>
        Public Shared Function ObjDisposed(Of T)(ByVal o As T, ByRef bDisposed As Boolean) As Boolean
            If bDisposed Then Return True
            bDisposed = True
            Return False
        End Function

        ''' <summary>Disposes o if it can be disposed and sets the reference to Nothing.</summary>
        Public Shared Sub DisposeObj(Of T)(ByRef o As T)
            Dim oDisposable As IDisposable = TryCast(o, IDisposable)
            o = Nothing
            If oDisposable IsNot Nothing Then oDisposable.Dispose()
        End Sub

    End Class

End Namespace

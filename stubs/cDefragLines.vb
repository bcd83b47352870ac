' Stand-in for the outside library's line splitter (MideViaLib.cDefragLines): collects TCP chunks
' and raises evLineComplete for every line ended by CR LF, without the CR LF.
Namespace MideViaLib

    Public Class cDefragLines

        Public Event evLineComplete(ByRef sLine As String)

        Private m_sRest As String = ""

        Public Sub Analyse(ByVal sData As String)
            m_sRest &= sData
            Dim iEnd As Integer = m_sRest.IndexOf(vbCrLf, StringComparison.Ordinal)
            Do While iEnd >= 0
                Dim sLine As String = m_sRest.Substring(0, iEnd)
                m_sRest = m_sRest.Substring(iEnd + 2)
                RaiseEvent evLineComplete(sLine)
                iEnd = m_sRest.IndexOf(vbCrLf, StringComparison.Ordinal)
            Loop
        End Sub

    End Class

End Namespace

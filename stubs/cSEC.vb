' Stand-in for the outside library's key-based encoding (MideViaLib.cSEC), used for the login's
' authentication and the host-table file. Encode turns a text into a string of byte-valued
' characters: a marker, a check value of key and text, then the UTF-8 text mixed with a SHA-256
' key stream. Decode refuses data without the marker or whose check value does not fit the key.
Imports System.Security.Cryptography
Imports System.Text

Namespace MideViaLib

    Public Class cSEC

        Private Const MARKER As String = "cS"
        Private Const CHECKLEN As Integer = 4

        Private ReadOnly m_abKey() As Byte

        Public Sub New(ByVal sKey As String)
            m_abKey = Encoding.UTF8.GetBytes(If(sKey, ""))
        End Sub

        Public Sub Encode(ByRef sText As String)
            Dim abPlain() As Byte = Encoding.UTF8.GetBytes(If(sText, ""))
            Dim sb As New StringBuilder(MARKER)
            For Each b As Byte In CheckValue(abPlain)
                sb.Append(ChrW(b))
            Next
            For Each b As Byte In Mix(abPlain)
                sb.Append(ChrW(b))
            Next
            sText = sb.ToString()
        End Sub

        ''' <summary>Returns False and leaves sText as it is when sText was not encoded with this key.</summary>
        Public Function Decode(ByRef sText As String, Optional ByVal bErrMsg As Boolean = True) As Boolean
            Dim bOk As Boolean = sText IsNot Nothing AndAlso sText.Length >= MARKER.Length + CHECKLEN AndAlso sText.StartsWith(MARKER, StringComparison.Ordinal)
            Dim abData() As Byte = Nothing
            If bOk Then
                Dim abAll(sText.Length - MARKER.Length - 1) As Byte
                For i As Integer = 0 To abAll.Length - 1
                    Dim iChar As Integer = AscW(sText(MARKER.Length + i))
                    If iChar > 255 Then bOk = False : Exit For
                    abAll(i) = CByte(iChar)
                Next
                If bOk Then
                    Dim abCipher(abAll.Length - CHECKLEN - 1) As Byte
                    Array.Copy(abAll, CHECKLEN, abCipher, 0, abCipher.Length)
                    abData = Mix(abCipher)
                    Dim abCheck() As Byte = CheckValue(abData)
                    For i As Integer = 0 To CHECKLEN - 1
                        If abCheck(i) <> abAll(i) Then bOk = False
                    Next
                End If
            End If
            If Not bOk Then
                If bErrMsg Then MideVia_AppError("cSEC.Decode", "the data was not encoded with this key")
                Return False
            End If
            sText = Encoding.UTF8.GetString(abData)
            Return True
        End Function

        Private Function CheckValue(ByVal abPlain() As Byte) As Byte()
            Using oHmac As New HMACSHA256(m_abKey)
                Dim abHash() As Byte = oHmac.ComputeHash(abPlain)
                ReDim Preserve abHash(CHECKLEN - 1)
                Return abHash
            End Using
        End Function

        ''' <summary>XOR with SHA-256(key, block number) blocks; applying it twice gives the input back.</summary>
        Private Function Mix(ByVal abIn() As Byte) As Byte()
            Dim abOut(abIn.Length - 1) As Byte
            Using oSha As SHA256 = SHA256.Create()
                Dim abBlock() As Byte = Nothing
                For i As Integer = 0 To abIn.Length - 1
                    If i Mod 32 = 0 Then
                        Dim abSeed(m_abKey.Length + 3) As Byte
                        Array.Copy(m_abKey, abSeed, m_abKey.Length)
                        Array.Copy(BitConverter.GetBytes(i \ 32), 0, abSeed, m_abKey.Length, 4)
                        abBlock = oSha.ComputeHash(abSeed)
                    End If
                    abOut(i) = abIn(i) Xor abBlock(i Mod 32)
                Next
            End Using
            Return abOut
        End Function

    End Class

End Namespace

' Stand-in for the outside library's string list (MideViaLib.cStringList): a text of items, each
' ended or divided by sSeparator (CR LF unless set), each item made of sub-items divided by
' sOperator ("=" unless set, so "key=value" items can be looked up). Load and Store read and write
' the text to a file, cSEC-encoded while a key is set.
Imports System.Text

Namespace MideViaLib

    Public Class cStringList

        Public sList As String = ""
        Public sSeparator As String = vbCrLf
        Public sOperator As String = "="

        Private m_sKey As String = ""
        Private Shared ReadOnly s_oLatin1 As Encoding = Encoding.GetEncoding(28591)

        Public Sub New()
        End Sub

        Public Sub New(ByVal sListText As String, ByVal sItemSeparator As String)
            sList = If(sListText, "")
            sSeparator = sItemSeparator
        End Sub

        Public Function GetSeparatorCount() As Integer
            If Len(sList) = 0 OrElse Len(sSeparator) = 0 Then Return 0
            Return (sList.Length - sList.Replace(sSeparator, "").Length) \ sSeparator.Length
        End Function

        ''' <summary>Item iIndex, counted from 1; "" past the end.</summary>
        Public Function GetItem(ByVal iIndex As Integer) As String
            Dim asItems() As String = Items()
            If iIndex < 1 OrElse iIndex > asItems.Length Then Return ""
            Return asItems(iIndex - 1)
        End Function

        Public Sub AddItem(ByVal sItem As String)
            sList &= sItem & sSeparator
        End Sub

        ''' <summary>Sub-item iCol of item iIndex, both counted from 1; "" where there is none.</summary>
        Public Function GetSubItem(ByVal iIndex As Integer, ByVal iCol As Integer) As String
            Dim asCols() As String = Split(GetItem(iIndex), sOperator)
            If iCol < 1 OrElse iCol > asCols.Length Then Return ""
            Return asCols(iCol - 1)
        End Function

        ''' <summary>Sets sub-item iCol of item iIndex, adding empty items and sub-items up to it.</summary>
        Public Sub SetSubItem(ByVal iIndex As Integer, ByVal iCol As Integer, ByVal sValue As String)
            If iIndex < 1 OrElse iCol < 1 Then Return
            Dim loItems As New List(Of String)(Items())
            Do While loItems.Count < iIndex
                loItems.Add("")
            Loop
            Dim loCols As New List(Of String)(Split(loItems(iIndex - 1), sOperator))
            Do While loCols.Count < iCol
                loCols.Add("")
            Loop
            loCols(iCol - 1) = sValue
            loItems(iIndex - 1) = String.Join(sOperator, loCols)
            SetItems(loItems)
        End Sub

        Public Sub RemoveItem(ByVal iIndex As Integer)
            Dim loItems As New List(Of String)(Items())
            If iIndex < 1 OrElse iIndex > loItems.Count Then Return
            loItems.RemoveAt(iIndex - 1)
            SetItems(loItems)
        End Sub

        Public Sub SwapItems(ByVal iIndex1 As Integer, ByVal iIndex2 As Integer)
            Dim loItems As New List(Of String)(Items())
            If iIndex1 < 1 OrElse iIndex2 < 1 OrElse iIndex1 > loItems.Count OrElse iIndex2 > loItems.Count Then Return
            Dim s As String = loItems(iIndex1 - 1)
            loItems(iIndex1 - 1) = loItems(iIndex2 - 1)
            loItems(iIndex2 - 1) = s
            SetItems(loItems)
        End Sub

        ''' <summary>The rest of the first item that starts with sKey and sOperator, else sDefault.</summary>
        Public Function GetValue(ByVal sKey As String, ByVal sDefault As String) As String
            Dim sStart As String = sKey & sOperator
            For Each sItem As String In Items()
                If sItem.StartsWith(sStart, StringComparison.Ordinal) Then Return sItem.Substring(sStart.Length)
            Next
            Return sDefault
        End Function

        ''' <summary>The key for Load and Store; "" means a plain file.</summary>
        Public Sub SetKey(ByVal sKey As String)
            m_sKey = If(sKey, "")
        End Sub

        ''' <summary>Reads the file into sList. With a key, False when the file was not encoded with it.</summary>
        Public Function Load(ByVal sFileName As String) As Boolean
            If Not IO.File.Exists(sFileName) Then Return False
            If Len(m_sKey) = 0 Then
                sList = IO.File.ReadAllText(sFileName, Encoding.UTF8)
                Return True
            End If
            Dim sText As String = s_oLatin1.GetString(IO.File.ReadAllBytes(sFileName))
            If Not New cSEC(m_sKey).Decode(sText, False) Then Return False
            sList = sText
            Return True
        End Function

        Public Function Store(ByVal sFileName As String) As Boolean
            Try
                If Len(m_sKey) = 0 Then
                    IO.File.WriteAllText(sFileName, sList, New UTF8Encoding(False))
                Else
                    Dim sText As String = sList
                    Dim oSec As New cSEC(m_sKey)
                    oSec.Encode(sText)
                    IO.File.WriteAllBytes(sFileName, s_oLatin1.GetBytes(sText))
                End If
                Return True
            Catch ex As Exception
                MideVia_AppError("cStringList.Store", ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>The items; a last separator ends the last item and starts no new one.</summary>
        Private Function Items() As String()
            If Len(sList) = 0 Then Return New String() {}
            Dim s As String = sList
            If Len(sSeparator) > 0 AndAlso s.EndsWith(sSeparator, StringComparison.Ordinal) Then s = s.Substring(0, s.Length - sSeparator.Length)
            Return Split(s, sSeparator)
        End Function

        Private Sub SetItems(ByVal loItems As List(Of String))
            Dim sb As New StringBuilder
            For Each sItem As String In loItems
                sb.Append(sItem).Append(sSeparator)
            Next
            sList = sb.ToString()
        End Sub

    End Class

End Namespace

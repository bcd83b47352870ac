' Stand-in for the outside library's language texts (MideViaLib.cMultiLang). A language file is
' UTF-8 text: a first line "version<TAB>x.y.z.w", then one line "id<TAB>text" per text; lines
' starting with ";" are comments. Texts missing from the file fall back to the caller's default.
' In a text, \r stands for a line break, \t for a tab, %0, %1 ... for the arguments and
' %APPFAMILY% for MideVia_AppFamily.
Namespace MideViaLib

    Public Class cMultiLang

        Private ReadOnly m_dicTexts As New Dictionary(Of Integer, String)

        Public Sub New(ByVal sFileName As String, ByVal sMinVersion As String, Optional ByVal bErrMsg As Boolean = True)
            If Not IO.File.Exists(sFileName) Then
                If bErrMsg Then MideVia_Msg(Me, MSGLEVEL.MSGL_WARNING, "Language", "Language file '" & sFileName & "' not found, default texts are used")
                Return
            End If
            Dim asLines() As String = IO.File.ReadAllLines(sFileName, Text.Encoding.UTF8)
            Dim asHead() As String = If(asLines.Length > 0, Split(asLines(0), vbTab), New String() {""})
            If asHead(0) <> "version" OrElse asHead.Length < 2 OrElse Not MideVia_CheckVersion(asHead(1), sMinVersion) Then
                If bErrMsg Then MideVia_Msg(Me, MSGLEVEL.S_ERROR, "Language", "Language file '" & sFileName & "' is older than version " & sMinVersion & " and is not used")
                Return
            End If
            For i As Integer = 1 To asLines.Length - 1
                Dim iTab As Integer = asLines(i).IndexOf(vbTab, StringComparison.Ordinal)
                Dim iId As Integer
                If asLines(i).StartsWith(";") OrElse iTab < 1 Then Continue For
                If Integer.TryParse(asLines(i).Substring(0, iTab), iId) Then m_dicTexts(iId) = asLines(i).Substring(iTab + 1)
            Next
        End Sub

        Public Function GetRow(ByVal iId As Integer, ByVal sDefault As String, ByVal ParamArray asArgs() As String) As String
            Dim sText As String = Nothing
            If Not m_dicTexts.TryGetValue(iId, sText) Then sText = sDefault
            sText = Replace(Replace(sText, "\r", vbCr), "\t", vbTab)
            sText = Replace(sText, "%APPFAMILY%", MideVia_AppFamily)
            ' Highest first, so %1 is not taken for the start of %10.
            For i As Integer = asArgs.Length - 1 To 0 Step -1
                sText = Replace(sText, "%" & i, asArgs(i))
            Next
            Return sText
        End Function

        ''' <summary>
        ''' Sets the texts of the controls and their children from their Tag "#text id#;#tooltip id#"
        ''' (either part may be empty).
        ''' </summary>
        Public Sub Translate(ByVal oControls As Control.ControlCollection, ByVal oToolTip As ToolTip)
            For Each ctl As Control In oControls
                Dim asIds() As String = Split(If(TryCast(ctl.Tag, String), ""), ";")
                Dim iId As Integer
                If Integer.TryParse(asIds(0).Trim("#"c), iId) Then ctl.Text = GetRow(iId, ctl.Text)
                If asIds.Length > 1 AndAlso oToolTip IsNot Nothing AndAlso Integer.TryParse(asIds(1).Trim("#"c), iId) Then
                    oToolTip.SetToolTip(ctl, GetRow(iId, oToolTip.GetToolTip(ctl)))
                End If
                Translate(ctl.Controls, oToolTip)
            Next
        End Sub

    End Class

End Namespace

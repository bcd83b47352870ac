' Stand-in for the outside VB library MideViaLib (which the project's files also call
' RalvibexVbLib, AccVbLib and MellaVik): its module with application state, messages, logging,
' string, file and date helpers. Messages and log lines go to standard output; no modal box opens.
Imports System.Globalization
Imports System.Text

Namespace MideViaLib

    Public Module MideViaLib

        ' The member names are the ones the callers use.
        Public Enum APPSTATUS
            ASTAT_RUNNING = 0
            SHUTDOWN
            ABEND
            APPSTAT_ENDED
        End Enum

        Public Enum MSGLEVEL
            MSGL_WARNING = 3
            S_ERROR = 4
            HIGH = 5
        End Enum

        Public Enum MSG_ACCEPTSTAT
            MAS_UNDEFINED = 0
            ask = 1
            OK_IMMER = 4
        End Enum

        Public Const LOGLEVEL_UNEXPECTED As Integer = 2

        Public MideVia_AppFamily As String = EntryName()
        Public MideVia_AppComponent As String = EntryName()
        Public MideVia_AppStatus As APPSTATUS = APPSTATUS.ASTAT_RUNNING
        Public MideVia_BasePathLanguageFiles As String = AppDomain.CurrentDomain.BaseDirectory

        Public LogMgr As New cLogMgr
        Public TimerMgr As New frmTimerMgr

        ''' <summary>Raised when MideVia_Language is set to another language.</summary>
        Public Event evLanguage()

        Private m_sLanguage As String = "de"
        Private ReadOnly m_dtStart As DateTime = DateTime.Now

        Public Property MideVia_Language As String
            Get
                Return m_sLanguage
            End Get
            Set(value As String)
                If value = m_sLanguage Then Return
                m_sLanguage = value
                RaiseEvent evLanguage()
            End Set
        End Property

        Private Function EntryName() As String
            Dim oAsm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            If oAsm Is Nothing Then Return "App"
            Return oAsm.GetName().Name
        End Function

        Public Sub MideVia_Msg(ByVal oSender As Object, ByVal eLevel As MSGLEVEL, ByVal sTitle As String, ByVal sText As String,
                               Optional ByVal sHint As String = "", Optional ByVal oOwner As Object = Nothing,
                               Optional ByVal sDetails As String = "", Optional ByVal sMsgId As String = "",
                               Optional ByVal eAccept As MSG_ACCEPTSTAT = MSG_ACCEPTSTAT.MAS_UNDEFINED,
                               Optional ByVal bLog As Boolean = True, Optional ByVal bOnce As Boolean = True)
            Dim sb As New StringBuilder
            sb.Append("MSG ").Append(eLevel.ToString()).Append(" [").Append(TypeName(oSender)).Append("] ")
            sb.Append(sTitle).Append(": ").Append(sText)
            If Len(sHint) > 0 Then sb.Append(" | ").Append(sHint)
            If Len(sDetails) > 0 Then sb.Append(" | ").Append(sDetails)
            If Len(sMsgId) > 0 Then sb.Append(" (").Append(sMsgId).Append(")")
            Console.WriteLine(MideVia_Escaping(sb.ToString()))
        End Sub

        Public Sub MideVia_AppError(ByVal sModule As String, ByVal sMsg As String)
            Console.WriteLine("APPERROR " & sModule & ": " & MideVia_Escaping(sMsg))
        End Sub

        ''' <summary>Shows a text in a small window beside the mouse, without blocking.</summary>
        Public Sub MideVia_TextDisplay(ByVal sText As String, ByVal sTitle As String, ByVal iLeft As Integer, ByVal iTop As Integer,
                                       ByVal iWidth As Integer, ByVal iHeight As Integer)
            Dim frm As New Form With {.Text = sTitle, .StartPosition = FormStartPosition.Manual,
                .Location = New Point(Cursor.Position.X + iLeft, Math.Max(0, Cursor.Position.Y + iTop)),
                .Size = New Size(iWidth, iHeight)}
            frm.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
                .Dock = DockStyle.Fill, .Text = Replace(Replace(sText, vbCrLf, vbCr), vbCr, vbCrLf)})
            frm.Show()
        End Sub

        ''' <summary>Makes control characters and backslashes readable, e.g. CR LF becomes \r\n.</summary>
        Public Function MideVia_Escaping(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Dim sb As New StringBuilder
            For Each c As Char In s
                Select Case c
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If AscW(c) < 32 Then sb.Append("\x").Append(AscW(c).ToString("X2")) Else sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Each character (0 to 255) becomes two hex digits.</summary>
        Public Function MideVia_String2Hex(ByVal s As String) As String
            Dim sb As New StringBuilder
            For Each c As Char In s
                sb.Append((AscW(c) And &HFF).ToString("X2"))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The inverse of MideVia_String2Hex; stops at the first pair that is not hex.</summary>
        Public Function MideVia_Hex2String(ByVal sHex As String) As String
            Dim sb As New StringBuilder
            Dim iVal As Integer
            For i As Integer = 0 To Len(sHex) - 2 Step 2
                If Not Integer.TryParse(sHex.Substring(i, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, iVal) Then Exit For
                sb.Append(ChrW(iVal))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The leading integer of a text, or 0.</summary>
        Public Function MideVia_String2Int32(ByVal s As String) As Int32
            Dim iVal As Int32
            If Int32.TryParse(Trim(s), NumberStyles.Integer, CultureInfo.InvariantCulture, iVal) Then Return iVal
            Return 0
        End Function

        ''' <summary>Breaks every line longer than iMaxLength, at the last blank where there is one.</summary>
        Public Function MideVia_LineLengthLimiter(ByVal sText As String, ByVal iMaxLength As Int32) As String
            If iMaxLength < 1 OrElse sText Is Nothing Then Return sText
            Dim loOut As New List(Of String)
            For Each sLine As String In sText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
                Do While sLine.Length > iMaxLength
                    Dim iCut As Integer = sLine.LastIndexOf(" "c, iMaxLength)
                    If iCut < 1 Then iCut = iMaxLength
                    loOut.Add(sLine.Substring(0, iCut).TrimEnd())
                    sLine = sLine.Substring(iCut).TrimStart()
                Loop
                loOut.Add(sLine)
            Next
            Return String.Join(vbCrLf, loOut)
        End Function

        ''' <summary>True when the dotted version sVersion is at least sMinVersion.</summary>
        Public Function MideVia_CheckVersion(ByVal sVersion As String, ByVal sMinVersion As String) As Boolean
            Dim asVer() As String = Split(Trim(sVersion), ".")
            Dim asMin() As String = Split(Trim(sMinVersion), ".")
            For i As Integer = 0 To asMin.Length - 1
                Dim iMin As Integer = MideVia_String2Int32(asMin(i))
                Dim iVer As Integer = If(i < asVer.Length, MideVia_String2Int32(asVer(i)), 0)
                If iVer <> iMin Then Return iVer > iMin
            Next
            Return True
        End Function

        ''' <summary>
        ''' Checks the handshake line "connect X to NAME" CRLF at the start of sData. When NAME is
        ''' sRcpName, X goes to sRemoteEndpoint, the line is cut from sData and True is returned.
        ''' </summary>
        Public Function MideVia_IsThisForMe(ByRef sData As String, ByRef sRemoteEndpoint As String,
                                            ByRef sLocalEndpoint As String, ByVal sRcpName As String) As Boolean
            Dim iEnd As Integer = InStr(sData, vbCrLf)
            If iEnd = 0 Then Return False
            Dim sLine As String = Left(sData, iEnd - 1)
            Const cnstConnect As String = "connect "
            Dim sTo As String = " to " & sRcpName
            If Not sLine.StartsWith(cnstConnect, StringComparison.Ordinal) OrElse Not sLine.EndsWith(sTo, StringComparison.Ordinal) Then Return False
            If sLine.Length < cnstConnect.Length + sTo.Length Then Return False
            sRemoteEndpoint = sLine.Substring(cnstConnect.Length, sLine.Length - cnstConnect.Length - sTo.Length)
            sData = sData.Substring(iEnd + 1)
            Return True
        End Function

        Public Sub MideVia_AddBackslash(ByRef sPath As String)
            If Right(sPath, 1) <> "\" Then sPath &= "\"
        End Sub

        Public Function MideVia_FileRead(ByVal sPath As String) As Byte()
            Return IO.File.ReadAllBytes(sPath)
        End Function

        Public Function MideVia_LoadStringFromFile(ByVal sPath As String) As String
            Try
                Return IO.File.ReadAllText(sPath)
            Catch ex As Exception
                MideVia_AppError("LoadStringFromFile", ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>Selects the entry whose text is sItem; selects nothing if there is none.</summary>
        Public Sub MideVia_SelectListboxItem(ByVal lb As ListBox, ByVal sItem As String)
            lb.SelectedIndex = lb.FindStringExact(sItem)
        End Sub

        ''' <summary>A key that is not in sAllowed becomes a null character.</summary>
        Public Sub MideVia_CheckKeyboardInput(ByRef cKey As Char, ByVal sAllowed As String)
            If InStr(sAllowed, cKey, CompareMethod.Binary) = 0 Then cKey = vbNullChar
        End Sub

        ''' <summary>Seconds since 1970-01-01 UTC.</summary>
        Public Function DAT_GetCurrentSecond() As Long
            Return CLng(Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds))
        End Function

        ''' <summary>Time since this library was loaded, as d.hh:mm:ss.</summary>
        Public Function DAT_GetElapsedOperatingTime() As String
            Return (DateTime.Now - m_dtStart).ToString("d\.hh\:mm\:ss", CultureInfo.InvariantCulture)
        End Function

        Public Function DAT_GetCurrentTimeInCanonicFormat() As String
            Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

    End Module

    ''' <summary>Writes log lines to standard output.</summary>
    Public Class cLogMgr
        Public Sub LogMsg(ByVal oSender As Object, ByVal sMsg As String, Optional ByVal iLevel As Integer = 5)
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture) & " L" & iLevel & " " & MideVia_Escaping(sMsg))
        End Sub
    End Class

End Namespace

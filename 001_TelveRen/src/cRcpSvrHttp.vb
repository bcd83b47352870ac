' Serves static files over TCP in answer to HTTP GET requests, from a root directory. Incoming
' data is buffered until a complete GET request line is present. After that, every chunk goes to a
' line defragmenter, and each completed line it reports is turned into a file response.
' GetPathFromUrl turns a request line into a relative path and also stores the client's HTTP
' version, which SendHttpStatus echoes in the status line, so parsing has to happen before any
' response is sent. Each instance owns one entry in the shared status list and overwrites it with
' its latest request or status.
Imports System.Text

''' <summary>
''' TCP-RCP-Server for HTTP protocol
''' </summary>
''' <remarks>
''' "Keep-Alive" supported
''' </remarks>
Partial Public Class cRcpSvrHttp
    Inherits cRcpBase


    Private Const cnstHttpSvrName As String = "AccHttpSvr"
    Private Const cnstHttpSvrVersion As String = "0.0.4"

    Private Const cnstGet As String = "GET "
    Private Const cnstHttp As String = " HTTP/"


    Private m_sRootDir As String

    Private m_sHttpVer As String
    ''' <summary>
    ''' Index of this instance's entry in p_losStatus, taken as the list count just before the entry
    ''' is added.
    ''' </summary>
    Private m_iMyStatusIdx As Integer

    Private WithEvents m_oDefragLines As MideViaLib.cDefragLines

    Private Sub New()
        MyBase.New(cnstHttpSvrName, cnstHttpSvrName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("Idle")

        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData

        m_oDefragLines = New MideViaLib.cDefragLines
    End Sub

    Public Sub New(ByVal sHttpRootDir As String)

        ' Runs the private constructor first, so the status entry, the data handler and the
        ' defragmenter exist before the root directory is set.
        Me.New()

        MideViaLib.MideVia_AddBackslash(sHttpRootDir)

        m_sRootDir = sHttpRootDir

    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)

        ' bPlain stays True once the first complete GET line has been seen; from then on, raw data
        ' bypasses the buffer.
        Static bPlain As Boolean = False
        Static sbAll As New System.Text.StringBuilder

        If bPlain Then
            If m_oDefragLines Is Nothing Then Exit Sub
            m_oDefragLines.Analyse(sData)
            GoTo hell
        End If

        sbAll.Append(sData)

        ' The data is only kept until the buffer starts with "GET " and holds " HTTP/", a version
        ' and a carriage return.
        If Len(GetPathFromUrl(sbAll.ToString)) = 0 Then
            '  need more data
            Exit Sub
        End If

        bThisIsForMe = True

        bPlain = True
        p_sRemoteHostName = HostTab.GetNameFromIpAddress(Tcp.RemoteIP)

        ' Replays the whole buffer through the bPlain branch, so the first request reaches the
        ' defragmenter the same way as all later ones.
        EventhandlerTcpIncomingData(sbAll.ToString, False)
        sbAll.Clear()


hell:
    End Sub

    Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete

        Dim sPath As String
        Dim sPars As String
        Dim vPars() As String
        Dim sExt As String
        Dim aoData() As Byte

        ' The carriage return is appended because GetPathFromUrl needs it to end the version;
        ' lines not starting with "GET ", such as headers or blank lines, yield Nothing and stop
        ' at the length check below.
        sPath = GetPathFromUrl(sLine & vbCr)

        vPars = Split(sPath, "?")
        sPath = vPars(0)

        If Len(sPath) = 0 Then
            '  error: emtpy line after GET
            Exit Sub
        End If

        sPars = ""
        If vPars.Length > 1 Then
            sPars = vPars(1)
        End If

        MideViaLib.LogMgr.LogMsg(Me, "cRcpSvrHttp: navigating to '" & sPath & "'" & sPars)

        p_losStatus(m_iMyStatusIdx) = "navigating '" & sPath & "'" & sPars

        TcpMgr.TelveRen_AnnounceHttpRequest(sPath, sPars)

        sPath = Replace(sPath, "/", "\")

        ' Checked after slashes have become backslashes, so "/../x" or "C:/x" is rejected as well.
        If sPath.Contains("..\") Or sPath.Contains(":\") Or sPath.StartsWith("\\") Then
            SendHttpStatus("403 Forbidden")
            TcpSend("Content-Length: 0" & vbCrLf & vbCrLf)
            Dispose()
            Exit Sub
        End If

        Try
            If Not IO.Directory.Exists(m_sRootDir) Then
                IO.Directory.CreateDirectory(m_sRootDir)
            End If
        Catch ex As Exception
            SendHttpStatus("403 Forbidden")
            TcpSend("Content-Length: 0" & vbCrLf & vbCrLf)
            Dispose()
            Exit Sub
        End Try

        sPath = m_sRootDir & sPath

        ' Error responses send no body and end with Dispose; a 200 response leaves the object in
        ' place for further requests.
        If IO.File.Exists(sPath) = False Then
            SendHttpStatus("404 Not Found")
            TcpSend("Content-Length: 0" & vbCrLf & vbCrLf)
            Dispose()
            Exit Sub
        End If

        aoData = MideViaLib.MideVia_FileRead(sPath)

        SendHttpStatus("200 OK")

        TcpSend("Content-Length: " & aoData.Length & vbCrLf)
        TcpSend("Content-Language: de" & vbCrLf)

        ' Only JPEG extensions get an image type; any other file, even a .png, is labelled
        ' text/html.
        sExt = LCase(IO.Path.GetExtension(sPath))
        Select Case sExt
            Case ".jpg", ".jpeg", ".jpe"
                TcpSend("Content-Type: image/jpeg" & vbCrLf)
            Case Else
                TcpSend("Content-Type: text/html" & vbCrLf)
        End Select

        TcpSend(vbCrLf)

        TcpSend(aoData)

        MideViaLib.LogMgr.LogMsg(Me, "cRcpSvrHttp: data sent!")

    End Sub

    Private Function GetPathFromUrl(ByRef sData As String) As String

        ' returns requested path or Nothing if request is incomplete
        Dim i1 As Integer = InStr(sData, cnstGet)
        ' The request must begin with "GET " at position 1.
        If i1 <> 1 Then Return Nothing

        Dim i2 As Integer = InStr(i1, sData, cnstHttp)
        If i2 <= i1 Then Return Nothing

        Dim i3 As Integer = InStr(i2, sData, vbCr)
        If i3 <= i2 Then Return Nothing

        ' Length of the version text: "GET /a.html HTTP/1.1" with its CR at 21 gives i2 = 12 and
        ' i4 = 21 - 12 - 6 = 3, so "1.1"; only 2 to 5 characters are accepted.
        Dim i4 As Integer = i3 - i2 - Len(cnstHttp)

        If i4 > 1 And i4 < 6 Then
            m_sHttpVer = sData.Substring(i2 + Len(cnstHttp) - 1, i4)

        Else
            Return Nothing
        End If

        ' Same example: i5 = 12 - 1 - 4 - 1 = 6 and the substring starts at index 5, giving
        ' "a.html" without the leading slash, which keeps the path relative to the root directory.
        Dim i5 As Integer = i2 - i1 - Len(cnstGet) - 1
        Dim sPath As String = sData.Substring(i1 + Len(cnstGet), i5)

        If InStr(sPath, vbCr) <> 0 Then Return Nothing
        If InStr(sPath, vbLf) <> 0 Then Return Nothing

        sPath = System.Uri.UnescapeDataString(sPath)

        ' "GET / HTTP/1.1" leaves an empty path, which is mapped to the default page.
        If Len(sPath) = 0 Then sPath = "index.html"

        GetPathFromUrl = sPath

    End Function

    Private Sub SendHttpStatus(ByRef sHttpStatus As String)

        MideViaLib.LogMgr.LogMsg(Me, "cRcpSvrHttp: SendHttpStatus '" & sHttpStatus & "'")

        ' Must be the first response line; the Connection and Server lines follow, and callers
        ' append Content-Length and the blank line.
        TcpSend("HTTP/" & m_sHttpVer & " " & sHttpStatus & vbCrLf)
        TcpSend("Connection: Keep-Alive" & vbCrLf)
        TcpSend("Server: " & cnstHttpSvrName & "/" & cnstHttpSvrVersion & " (Windows)" & vbCrLf)

        p_losStatus(m_iMyStatusIdx) = "HTTP Status " & sHttpStatus

    End Sub

End Class  ' cRcpSvrHttp

Imports MideViaLib
Imports TelveRen

Public Class HostTabTests

    ''' <summary>
    ''' The service definitions file is expected next to the test assembly and is passed to every
    ''' Check call as the second path.
    ''' </summary>
    Private Shared ReadOnly s_sDefs As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostServices.txt")

    Private Shared Function TempFile() As String
        ' Each call gives a new name in the temp folder, so no two tests share a table file.
        Return IO.Path.Combine(IO.Path.GetTempPath(), "hosttab-" & Guid.NewGuid().ToString("N") & ".txt")
    End Function

    ''' <summary>
    ''' Runs Check on the UI thread, then the user's part (aUser, from the test thread), and waits for
    ''' evHostTabReady; returns "name|address".
    ''' </summary>
    Private Shared Function Check(ByVal sFile As String, ByVal sMyServices As String, Optional ByVal sPort As String = "", Optional ByVal sPwd As String = "", Optional ByVal aUser As Action = Nothing) As String
        ' sReady stays Nothing until evHostTabReady fires; the handler below writes it through the
        ' closure.
        Dim sReady As String = Nothing
        Dim hReady As frmHostTab.evHostTabReadyEventHandler = Sub(sName, sIp) sReady = sName & "|" & sIp
        ' The handler is added on the UI thread before Check runs, so a ready event raised during
        ' Check itself is not missed.
        Ui.Run(Sub()
                   AddHandler HostTab.evHostTabReady, hReady
                   HostTab.Check(sFile, s_sDefs, sMyServices, sPort, sPwd)
               End Sub)
        ' aUser runs on the test thread after Check has been started, so it can wait for and drive
        ' the dialogs that appear before the table is ready.
        If aUser IsNot Nothing Then aUser()
        ' The result of WaitFor is not checked; if the event never comes, Check returns Nothing
        ' and the caller's Assert.Equal fails.
        Ui.WaitFor(Function() sReady IsNot Nothing)
        ' Removing the handler keeps later Check calls from writing into this closure.
        Ui.Run(Sub() RemoveHandler HostTab.evHostTabReady, hReady)
        Return sReady
    End Function

    ''' <summary>
    ''' Takes the first tab-separated field of each line; this only gives names for a plain,
    ''' unencrypted table file.
    ''' </summary>
    Private Shared Function Names(ByVal sFile As String) As String()
        Return IO.File.ReadAllLines(sFile).Select(Function(s) s.Split(ControlChars.Tab)(0)).ToArray()
    End Function

    <Fact>
    Public Sub CheckCreatesEncryptedTableThatLoadsBack()
        Dim sFile As String = TempFile()
        Assert.Equal(Environment.MachineName & "|127.0.0.2", Check(sFile, "NPL", "4711", "pw"))
        Assert.True(IO.File.Exists(sFile))
        ' Code page 28591 maps each byte to one character, so any file content can be read; the
        ' address not being found as text shows that the rows were written encrypted.
        Assert.DoesNotContain("127.0.0.2", IO.File.ReadAllText(sFile, Text.Encoding.GetEncoding(28591)))

        ' The box is cleared before loading again, and the next lines expect it checked
        ' afterwards, so loading an encrypted file sets the box from the file.
        Ui.Run(Sub() HostTab.chbEncryption.Checked = False)
        Assert.Equal(Environment.MachineName & "|127.0.0.2", Check(sFile, "NPL"))
        Assert.True(Ui.Run(Function() HostTab.chbEncryption.Checked))
        ' Port and password come back from the encrypted file, although the second Check passed
        ' neither.
        Assert.Equal("4711", Ui.Run(Function() HostTab.GetTcpPortByIpa("127.0.0.2")))
        Assert.Equal("pw", Ui.Run(Function() HostTab.GetRcpPwdByIpa("127.0.0.2")))
        Assert.True(Ui.Run(Function() HostTab.IsServiceAvailable(1, "NPL")))
    End Sub

    <Fact>
    Public Sub EditorButtonsChangeRowsOfPlainFile()
        Dim sFile As String = TempFile()
        ' Plain rows hold name, address, services, password and port, separated by tabs; PC1 has
        ' an empty password and port 4711, while PC2 stops after its services.
        IO.File.WriteAllText(sFile, "PC1" & vbTab & "127.0.0.2" & vbTab & "NPL" & vbTab & vbTab & "4711" & vbCrLf &
                                    "PC2" & vbTab & "127.0.0.3" & vbTab & "HTTP" & vbCrLf)
        ' Check answers with PC1, the row at this machine's address 127.0.0.2.
        Assert.Equal("PC1|127.0.0.2", Check(sFile, "NPL"))
        ' The editor is shown without being modal; each button below writes the file at once,
        ' which is why Names is read straight after every click.
        Ui.Run(Sub()
                   HostTab.Show()
                   HostTab.tbNewHostName.Text = "PC3"
                   HostTab.cbNew.PerformClick()
               End Sub)
        Assert.Equal({"PC1", "PC2", "PC3"}, Names(sFile))
        Ui.Run(Sub()
                   ' Index 2 is the newly added PC3.
                   HostTab.lbHostNames.SelectedIndex = 2
                   HostTab.tbNewHostName.Text = "PC;4"
                   HostTab.cbRename.PerformClick()
               End Sub)
        ' Separator characters in a name are replaced, and the renamed row stays selected.
        Assert.Equal({"PC1", "PC2", "PC_4"}, Names(sFile))
        ' After the rename, the list box selection is still on the renamed row.
        Assert.Equal("PC_4", Ui.Run(Function() HostTab.lbHostNames.Text))
        ' Up moves the selected row one place: PC_4 goes from third to second, and Down below
        ' moves it back.
        Ui.Run(Sub() HostTab.cbUp.PerformClick())
        Assert.Equal({"PC1", "PC_4", "PC2"}, Names(sFile))
        Ui.Run(Sub() HostTab.cbDown.PerformClick())
        Assert.Equal({"PC1", "PC2", "PC_4"}, Names(sFile))
        ' Delete removes the row that is still selected, PC_4.
        Ui.Run(Sub() HostTab.cbDelete.PerformClick())
        Assert.Equal({"PC1", "PC2"}, Names(sFile))
        ' The fields of PC2 are edited, and OK saves them and hides the editor.
        Ui.Run(Sub()
                   HostTab.lbHostNames.SelectedIndex = 1
                   HostTab.tbIpAddress.Text = "127.0.0.4"
                   HostTab.tbTcpPort.Text = "5000"
                   HostTab.tbRcpPwd.Text = "geheim"
                   HostTab.cbOK.PerformClick()
               End Sub)
        Assert.False(Ui.Run(Function() HostTab.Visible))
        ' The saved row keeps the field order name, address, services, password, port, so "geheim"
        ' comes before "5000".
        Assert.Equal("PC2" & vbTab & "127.0.0.4" & vbTab & "HTTP" & vbTab & "geheim" & vbTab & "5000", IO.File.ReadAllLines(sFile)(1))
    End Sub

    <Fact>
    Public Sub LoadProblemOpensModalEditorThatCanBeUsed()
        Dim sFile As String = TempFile()
        ' The second row has an empty address field, which makes loading report a problem.
        IO.File.WriteAllText(sFile, "PC1" & vbTab & "127.0.0.2" & vbTab & "NPL" & vbCrLf &
                                    "PC9" & vbTab & vbTab & "HTTP" & vbCrLf)
        ' The message box is found as any open modal form other than HostTab.
        Dim fBox As Func(Of Form) = Function() Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f IsNot HostTab)
        ' The message box lists the problem, and the user closes it, then edits a row in the editor.
        Dim aUser As Action = Sub()
                                  Assert.True(Ui.WaitFor(Function() fBox() IsNot Nothing))
                                  Ui.Run(Sub() fBox().Close())
                                  ' Once the box is closed, the editor must come up modal, visible
                                  ' and usable.
                                  Assert.True(Ui.WaitFor(Function() HostTab.Modal AndAlso HostTab.Visible))
                                  Assert.True(Ui.Run(Function() HostTab.Enabled))
                                  Ui.Run(Sub()
                                             ' Row 1 is PC9, and it gets the missing address
                                             ' before OK.
                                             HostTab.lbHostNames.SelectedIndex = 1
                                             HostTab.tbIpAddress.Text = "127.0.0.9"
                                             HostTab.cbOK.PerformClick()
                                         End Sub)
                              End Sub
        ' aUser is passed by name because the port and password parameters are left at their
        ' defaults; the ready event still names PC1.
        Assert.Equal("PC1|127.0.0.2", Check(sFile, "NPL", aUser:=aUser))
        ' The fixed row is saved with only three fields, without empty password and port fields
        ' after them.
        Assert.Equal("PC9" & vbTab & "127.0.0.9" & vbTab & "HTTP", IO.File.ReadAllLines(sFile)(1))
    End Sub

    <Fact>
    Public Sub LookupsAnswerFromTable()
        Dim sFile As String = TempFile()
        ' PC1 has password pw1 and port 4711; PC2 lists two services, separated by a comma, and
        ' has no password or port.
        IO.File.WriteAllText(sFile, "PC1" & vbTab & "127.0.0.2" & vbTab & "NPL" & vbTab & "pw1" & vbTab & "4711" & vbCrLf &
                                    "PC2" & vbTab & "127.0.0.3" & vbTab & "HTTP,NPLX" & vbCrLf)
        ' The result is not needed; this only loads the table, with NPL as this host's service.
        Check(sFile, "NPL")
        ' The handler answers through its ByRef argument.
        Dim hPort As frmHostTab.evGetLocalPortEventHandler = Sub(ByRef sPort As String) sPort = "9999"
        Ui.Run(Sub()
                   Assert.Equal("PC2", HostTab.GetNameFromIpAddress("127.0.0.3"))
                   Assert.Equal("localhost", HostTab.GetNameFromIpAddress("127.0.0.1"))
                   ' An address that is not in the table gives an empty string, not Nothing.
                   Assert.Equal("", HostTab.GetNameFromIpAddress("127.0.0.9"))
                   Assert.Equal("127.0.0.2", HostTab.GetIpAddressFromName("PC1"))
                   Assert.Equal("127.0.0.1", HostTab.GetIpAddressFromName("localhost"))
                   Assert.True(HostTab.CheckHostName("PC2"))
                   ' Names are compared with case: "pc2" is not found.
                   Assert.False(HostTab.CheckHostName("pc2"))
                   Assert.True(HostTab.CheckIpAddress("127.0.0.3"))
                   Assert.False(HostTab.CheckIpAddress("127.0.0.9"))
                   Assert.Equal("PC1" & vbCrLf & "PC2" & vbCrLf, HostTab.GetHostListByService("NPL"))
                   Assert.Equal("127.0.0.3" & vbCrLf, HostTab.GetIpListByService("HTTP"))
                   Assert.False(HostTab.IsServiceAvailable(2, "NPL"))
                   ' The port of PC1 comes from the table.
                   Assert.Equal("4711", HostTab.GetTcpPortByIpa("127.0.0.2"))
                   ' PC2 has no port field, so its port is taken from whatever the evGetLocalPort
                   ' handler sets.
                   AddHandler HostTab.evGetLocalPort, hPort
                   Assert.Equal("9999", HostTab.GetTcpPortByIpa("127.0.0.3"))
                   RemoveHandler HostTab.evGetLocalPort, hPort
                   ' Services are added to this host's own list, NPL from Check, and kept as a
                   ' comma list in the order added.
                   HostTab.AddService("HTTP")
                   Assert.Equal("NPL,HTTP", HostTab.GetHostServices())
                   HostTab.RemoveService("NPL")
                   Assert.Equal("HTTP", HostTab.GetHostServices())
               End Sub)
        ' The service changes are written at once to this host's row, PC1, and its password and
        ' port stay as they were.
        Assert.Equal("PC1" & vbTab & "127.0.0.2" & vbTab & "HTTP" & vbTab & "pw1" & vbTab & "4711", IO.File.ReadAllLines(sFile)(0))
    End Sub

    <Fact>
    Public Sub AdapterPickerListsThisPcsAddresses()
        Ui.Run(Sub()
                   Dim oList As cStringList = NetworkAdaptors.GetList()
                   Assert.Equal(1, oList.GetSeparatorCount())
                   Assert.Equal("127.0.0.2", oList.GetItem(1))
                   NetworkAdaptors.Show()
                   ' Entries are shown numbered from 1 as "1.: address", and selecting one already
                   ' hides the picker.
                   NetworkAdaptors.lbNetworkAdapter.SelectedIndex = 0
                   Assert.Equal("1.: 127.0.0.2", NetworkAdaptors.lbNetworkAdapter.Text)
                   Assert.Equal("127.0.0.2", NetworkAdaptors.GetSelectedIp())
                   Assert.False(NetworkAdaptors.Visible)
               End Sub)
    End Sub

    <Fact>
    Public Sub LanguageFileTextsReachTheForms()
        ' The trailing separator is needed because the file names below are joined to the folder
        ' with & rather than Path.Combine.
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "lang-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sDir)
        ' A language file holds key, tab, text on each line, ending with LF, with its version on
        ' the first line; text 106 becomes the end of TcpMgr's title, with %APPFAMILY% replaced by
        ' MideVia_AppFamily, and text 5 becomes HostTab.Label1.
        IO.File.WriteAllText(sDir & "TelveRen.xx.lang", "version" & vbTab & "1.99.1.16" & vbLf & "106" & vbTab & "Connections of %APPFAMILY%" & vbLf & "5" & vbTab & "About the table" & vbLf)
        IO.File.WriteAllText(sDir & "TelveRen.old.lang", "version" & vbTab & "1.0" & vbLf & "106" & vbTab & "Old list" & vbLf)
        Try
            Ui.Run(Sub()
                       ' The folder is set before the language, and the forms already show the new
                       ' texts right after the language is set.
                       MideViaLib.MideViaLib.MideVia_BasePathLanguageFiles = sDir
                       MideViaLib.MideViaLib.MideVia_Language = "xx"
                       Assert.EndsWith(" - Connections of " & MideViaLib.MideViaLib.MideVia_AppFamily, TcpMgr.Text)
                       Assert.Equal("About the table", HostTab.Label1.Text)
                       ' A file older than the version TelveRen needs is not used.
                       MideViaLib.MideViaLib.MideVia_Language = "old"
                       ' With the too-old file, TcpMgr's title ends with its default German text
                       ' again.
                       Assert.EndsWith(" - TCP/IP Verbindungs Liste", TcpMgr.Text)
                   End Sub)
        Finally
            ' Going back to "de" keeps the temp language from reaching later tests, even when an
            ' assertion above fails.
            Ui.Run(Sub() MideViaLib.MideViaLib.MideVia_Language = "de")
        End Try
    End Sub

End Class

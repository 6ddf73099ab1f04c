' Drives the configuration window the way a user would, with a fresh temporary folder for each
' test. Each test points FileLocation at that folder, opens frmStart, answers the licence dialog
' from a timer, and then checks both the controls and the text files written. The edit dialogs are
' modal, so WhenShown arms a timer before the click that opens one, and the timer's tick acts on
' the dialog inside its own message loop. The tests share FileLocation, boolChangeFlag,
' boolclsLicense and the application's open forms, so parallel runs are switched off for the
' assembly and Dispose puts FileLocation back.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' CodecControl's jobs, run through its main window as a user runs them: the window opens behind
''' the licence check (through Demo Mode), and its buttons open the edit dialogs, which a timer
''' fills in and saves once they show.
''' </summary>
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Captured when the instance is built, before any test changes it, so that Dispose can restore
    ''' the real setting.
    ''' </summary>
    Private ReadOnly strSavedLocation As String = FileLocation
    ''' <summary>
    ''' A GUID-named folder per instance keeps the tests from seeing each other's files.
    ''' </summary>
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "codeccontrol-" & Guid.NewGuid().ToString("N"))
    Private frmWindow As frmStart

    Public Sub New()
        Directory.CreateDirectory(strFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If frmWindow IsNot Nothing Then frmWindow.Dispose()
        FileLocation = strSavedLocation
        Directory.Delete(strFolder, True)
    End Sub

    ''' <summary>
    ''' Runs the action on the first form of type T once it shows; a modal dialog blocks its caller.
    ''' </summary>
    Private Shared Sub WhenShown(Of T As Form)(ByVal action As Action(Of T))
        ' A Windows Forms timer ticks on the UI thread's message loop, which keeps running inside
        ' ShowDialog, so the action runs while its caller is blocked.
        Dim timWatch As New Timer With {.Interval = 50}
        AddHandler timWatch.Tick,
            Sub()
                ' Only visible forms count, so a dialog that has been created but not yet shown is
                ' picked up on a later tick.
                Dim frmFound As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                If frmFound IsNot Nothing Then
                    ' The timer is stopped before the action, so a nested modal loop started by
                    ' the action cannot fire this tick again.
                    timWatch.Stop()
                    action(frmFound)
                End If
            End Sub
        timWatch.Start()
    End Sub

    ' Shows the main window and runs the message loop until its Load has run.
    Private Sub ShowMainWindow()
        frmWindow = New frmStart
        frmWindow.Show()
        ' The loop ends when LoadConfiguration has set strConfigPath, when the window has closed
        ' itself after a refused licence, or after ten seconds, so a failed start cannot hang the
        ' run.
        Dim timeEnd As Date = Now.AddSeconds(10)
        While frmWindow.strConfigPath Is Nothing AndAlso frmWindow.Visible AndAlso Now < timeEnd
            Application.DoEvents()
        End While
    End Sub

    Private Function OpenMainWindow() As frmStart
        ' Pointing at the test folder means no folder browser is shown.
        FileLocation = strFolder
        boolChangeFlag = False
        boolclsLicense = False
        ' Armed before ShowMainWindow because the licence dialog opens modally inside Load; the
        ' licence test shows that Button1 is Demo Mode.
        WhenShown(Of frmLicense)(Sub(f) f.Button1.PerformClick())
        ShowMainWindow()
        Return frmWindow
    End Function

    Private Function ReadLines(ByVal strName As String) As String()
        ' Blank lines are dropped, so a trailing newline does not count as a line.
        Return File.ReadAllLines(Path.Combine(strFolder, strName)).Where(Function(l) l <> "").ToArray()
    End Function

    <Fact>
    Public Sub FirstStartCreatesTheFilesAndFillsTheWindow()
        ' An existing list entry is written first, to check that CreateFiles keeps it and adds its
        ' own entry after it.
        File.WriteAllText(Path.Combine(strFolder, "ListLocation.txt"), "1" & vbTab & "(Telos)" & vbTab & "Telos.txt" & vbCrLf)
        Dim frm As frmStart = OpenMainWindow()

        Assert.Equal(strFolder, FileLocation)
        ' Expected: the existing line, then the new entry with index 0 and the full path of
        ' APTAutoDial.txt inside the folder.
        Assert.Equal({"1" & vbTab & "(Telos)" & vbTab & "Telos.txt", "0" & vbTab & "(APT)" & vbTab & strFolder & "\APTAutoDial.txt"}, ReadLines("ListLocation.txt"))
        Assert.Empty(ReadLines("Codecs.txt"))
        Dim arrayAdmin() As String = Split(ReadLines("Security.txt").Single(), vbTab)
        Assert.Equal({"Admin", "Admin", "0"}, {arrayAdmin(0), PassDecode(arrayAdmin(1)), arrayAdmin(2)})
        Assert.Contains("MasterWebPort=80", ReadLines("UserOptions.txt"))

        Assert.Equal("Admin", frm.LViewUsers.Items(0).Text)
        Assert.Equal("Full Control", frm.LViewUsers.Items(0).SubItems(1).Text)
        Assert.Equal("80", frm.txtWebServPort.Text)
        Assert.Equal("C:\Program Files\CodecServer\Web\", frm.txtWebLocation.Text)
    End Sub

    <Fact>
    Public Sub LicenceDialogShowsTheRequestCodeAndDemoModeOpensTheWindow()
        Dim strRequestCode As String = Nothing
        FileLocation = strFolder
        boolclsLicense = False
        WhenShown(Of frmLicense)(
            Sub(f)
                ' Read before the click, since the click closes the dialog.
                strRequestCode = f.txtRequestCode.Text
                f.Button1.PerformClick()
            End Sub)
        ShowMainWindow()

        ' The request code is four groups of six capitals joined by hyphens; neither it nor an
        ' invented key of that shape passes TestKey.
        Assert.Matches("^[A-Z]{6}(-[A-Z]{6}){3}$", strRequestCode)
        Assert.False(TestKey("ABCDEF-ABCDEF-ABCDEF-ABCDEF"))
        Assert.False(TestKey(strRequestCode))
        Assert.True(boolclsLicense)
        Assert.Equal("Codec Control - Demo Mode", frmWindow.Text)
        Assert.Equal("", GetLicenseInfo())
    End Sub

    <Fact>
    Public Sub ClosingTheLicenceDialogWithoutAChoiceEndsTheProgram()
        FileLocation = strFolder
        boolChangeFlag = False
        boolclsLicense = False
        ' Closing without pressing a button leaves boolclsLicense False, so Load closes the window
        ' before LoadConfiguration.
        WhenShown(Of frmLicense)(Sub(f) f.Close())
        ShowMainWindow()

        Assert.False(boolclsLicense)
        Assert.False(frmWindow.Visible)
        ' No Codecs.txt shows that CreateFiles never ran.
        Assert.False(File.Exists(Path.Combine(strFolder, "Codecs.txt")))
    End Sub

    <Fact>
    Public Sub CodecsAreAddedEditedAndRemovedInCodecsTxt()
        Dim frm As frmStart = OpenMainWindow()

        WhenShown(Of frmCodecEdit)(
            Sub(f)
                f.txtCodecName.Text = "Studio 1"
                f.butSave.PerformClick()
            End Sub)
        ' The click comes after WhenShown, so the timer is already armed when ShowDialog blocks.
        frm.butAddCodec.PerformClick()
        WhenShown(Of frmCodecEdit)(
            Sub(f)
                f.txtCodecName.Text = "Studio2"
                f.ComboIndex.Text = "2"
                f.butSave.PerformClick()
            End Sub)
        frm.butAddCodec.PerformClick()
        ' File fields are name (spaces turned into underscores), type, connection, port, settings
        ' and then chain ID, which is a different order from the list view columns; the other
        ' values are the dialog's defaults.
        Assert.Equal({"Studio_1" & vbTab & "1" & vbTab & "0" & vbTab & "1" & vbTab & "19200,N,8,1" & vbTab & "1",
                      "Studio2" & vbTab & "1" & vbTab & "0" & vbTab & "1" & vbTab & "19200,N,8,1" & vbTab & "2"}, ReadLines("Codecs.txt"))

        ' butEditCodec_Click edits the first selected row, so selecting it is the setup.
        frm.lboxcodecs.Items(1).Selected = True
        WhenShown(Of frmCodecEdit)(
            Sub(f)
                Assert.Equal("Studio2", f.txtCodecName.Text)
                f.ComboPort.Text = "3"
                f.butSave.PerformClick()
            End Sub)
        frm.butEditCodec.PerformClick()
        ' Only the port, the fourth field, changed from 1 to 3, and the row stayed at index 1.
        Assert.Equal("Studio2" & vbTab & "1" & vbTab & "0" & vbTab & "3" & vbTab & "19200,N,8,1" & vbTab & "2", ReadLines("Codecs.txt")(1))

        frm.lboxcodecs.Items(0).Selected = True
        frm.butRemoveCodec.PerformClick()
        Assert.Equal({"Studio2"}, ReadLines("Codecs.txt").Select(Function(l) Split(l, vbTab)(0)).ToArray())
        Assert.True(boolChangeFlag)
    End Sub

    <Fact>
    Public Sub ValidateCodecEditRefusesASecondCodecOnTheSamePortAndChainIndex()
        Dim frm As frmStart = OpenMainWindow()
        Dim CodecHolder As structCodec
        CodecHolder.strCodecName = "Studio1"
        CodecHolder.strCodecType = "Milano"
        CodecHolder.strConnType = "Serial Port"
        CodecHolder.intPort = 1
        CodecHolder.strSettings = "19200,N,8,1"
        CodecHolder.intChainID = 1
        ' Adds the codec directly, without the dialog, so that ValidateCodecEdit is checked
        ' against exactly one existing row.
        frm.ModifyCodec(-1, CodecHolder)
        Dim strMessage As String = ""

        Assert.False(ValidateCodecEdit(-1, CodecHolder, strMessage))
        Assert.Equal("You cannot create two codecs with the same port number and the same chain ID!", strMessage)
        ' Passing the row's own index 0 is accepted, so an edit does not clash with itself; a
        ' different chain ID on the same port is accepted too.
        Assert.True(ValidateCodecEdit(0, CodecHolder, strMessage))
        CodecHolder.intChainID = 2
        Assert.True(ValidateCodecEdit(-1, CodecHolder, strMessage))
    End Sub

    <Fact>
    Public Sub UsersAreAddedEditedAndRemovedInSecurityTxt()
        Dim frm As frmStart = OpenMainWindow()

        WhenShown(Of frmUserEdit)(
            Sub(f)
                f.txtUserName.Text = "viewer"
                f.txtPasswordA.Text = "secret"
                f.txtPasswordB.Text = "secret"
                f.comboAccessLevel.Text = "View Only"
                f.butSave.PerformClick()
            End Sub)
        frm.butAddUser.PerformClick()
        Dim arrayUser() As String = Split(ReadLines("Security.txt")(1), vbTab)
        Assert.Equal({"viewer", "secret", "1"}, {arrayUser(0), PassDecode(arrayUser(1)), arrayUser(2)})

        frm.LViewUsers.Items(1).Selected = True
        WhenShown(Of frmUserEdit)(
            Sub(f)
                ' The dialog is filled with the stored password, not with a blank.
                Assert.Equal("secret", f.txtPasswordB.Text)
                f.comboAccessLevel.Text = "Dial/Hangup Only"
                f.butSave.PerformClick()
            End Sub)
        frm.butEditUser.PerformClick()
        Assert.Equal({"Admin", "viewer"}, ReadLines("Security.txt").Select(Function(l) Split(l, vbTab)(0)).ToArray())
        ' Dial/Hangup Only is stored as 2.
        Assert.Equal("2", Split(ReadLines("Security.txt")(1), vbTab)(2))

        frm.LViewUsers.Items(0).Selected = True
        frm.butRemoveUser.PerformClick()
        Assert.Equal("viewer", Split(ReadLines("Security.txt").Single(), vbTab)(0))
    End Sub

    <Fact>
    Public Sub WebOptionsAreSavedToUserOptionsTxtAndReadBack()
        Dim frm As frmStart = OpenMainWindow()
        frm.txtWebLocation.Text = "/srv/codec/Web"
        frm.txtWebServPort.Text = "8080"
        ' Cleared after opening, so the assertion below sees only the effect of the save.
        boolChangeFlag = False

        frm.butSaveOptions.PerformClick()

        ' No trailing back-slash is added when saving.
        Assert.Equal({"WebPageDirectory=/srv/codec/Web", "MasterWebPort=8080"}, ReadLines("UserOptions.txt"))
        Assert.True(boolChangeFlag)
        ' Emptied so that the next lines show RetrieveUserOptions refilling the port box and
        ' adding the back-slash to the folder it returns.
        frm.txtWebServPort.Text = ""
        Assert.Equal("/srv/codec/Web\", RetrieveUserOptions(Path.Combine(strFolder, "UserOptions.txt")))
        Assert.Equal("8080", frm.txtWebServPort.Text)
    End Sub

    <Fact>
    Public Sub OpeningExistingFilesLeavesTheChangeFlagClear()
        ' The first window creates the files and the second finds them already there, so the flag
        ' must stay clear and Admin must not be added twice.
        OpenMainWindow().Dispose()
        Dim frm As frmStart = OpenMainWindow()

        Assert.False(boolChangeFlag)
        Assert.Equal(1, frm.LViewUsers.Items.Count)
    End Sub
End Class

''' <summary>
''' The main window. It checks the licence, finds the configuration folder (FileLocation, asked for
''' once), creates the files there and shows the codecs, users and web options that the Codec
''' Server service reads when it starts.
''' </summary>
Public Class frmStart

    ''' <summary>
    ''' The configuration folder, ending in a back-slash.
    ''' </summary>
    Friend strConfigPath As String

    ''' <summary>
    ''' Sets frmMain before the licence dialog can open. A stored key that passes TestKey skips the
    ''' dialog; otherwise the dialog has to set boolclsLicense itself, or the window closes without
    ''' reading or creating any configuration file.
    ''' </summary>
    Private Sub frmStart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        frmMain = Me

        If TestKey(GetLicenseInfo()) Then
            boolclsLicense = True
        Else
            Dim frmLicenseBox As New frmLicense
            frmLicenseBox.ShowDialog()
            frmLicenseBox.Dispose()
            If boolclsLicense = False Then
                ' Exit Sub is needed after Close so that Load does not go on to LoadConfiguration
                ' and create files for a refused licence.
                Me.Close()
                Exit Sub
            End If
        End If

        LoadConfiguration()
    End Sub

    Friend Sub LoadConfiguration()
        ' FileLocation is empty only until a folder is chosen once; the choice is saved back to it
        ' below, so the folder browser does not appear on later starts.
        Dim strPath As String = FileLocation

        If strPath = "" Then
            Dim dlgFolder As New FolderBrowserDialog
            dlgFolder.Description = "Select the folder for the Codec Control configuration files"
            ' Cancelling leaves FileLocation empty, so the same question comes back on the next
            ' start.
            If dlgFolder.ShowDialog() <> DialogResult.OK Then
                Me.Close()
                Exit Sub
            End If
            strPath = dlgFolder.SelectedPath
            FileLocation = strPath
        End If
        ' Adds the trailing back-slash, e.g. C:\Cfg becomes C:\Cfg\, because every file name below
        ' is appended by plain concatenation.
        If Microsoft.VisualBasic.Right(strPath, 1) <> "\" Then strPath = strPath & "\"
        strConfigPath = strPath

        ' Must run before the three readers so that their files exist. On first start the tests
        ' show it appending an entry for APTAutoDial.txt to an existing ListLocation.txt, writing
        ' an Admin user and a web port of 80, and keeping lines already there.
        CreateFiles(strConfigPath, strConfigPath & "APTAutoDial.txt", "C:\Program Files\CodecServer\Web\")
        FillCodecs(strConfigPath & "Codecs.txt")
        FillUsers(strConfigPath & "Security.txt")
        ' Per the tests, RetrieveUserOptions also fills txtWebServPort itself and returns the web
        ' folder with a trailing back-slash.
        txtWebLocation.Text = RetrieveUserOptions(strConfigPath & "UserOptions.txt")
    End Sub

    ''' <summary>
    ''' Called by frmCodecEdit: -1 adds a codec, any other index replaces that row. The list is then
    ''' written to Codecs.txt.
    ''' </summary>
    Friend Sub ModifyCodec(ByVal intIndex As Integer, ByVal CodecData As structCodec)
        ' Column order (name, type, connection, port, chain ID, settings) must match the SubItems
        ' indexes that butEditCodec_Click reads back.
        Dim itemValue As New ListViewItem(CodecData.strCodecName)
        itemValue.SubItems.Add(CodecData.strCodecType)
        itemValue.SubItems.Add(CodecData.strConnType)
        ' Str puts a leading space before a non-negative number, so Trim is needed: 3 gives " 3"
        ' and then "3".
        itemValue.SubItems.Add(Trim(Str(CodecData.intPort)))
        itemValue.SubItems.Add(Trim(Str(CodecData.intChainID)))
        itemValue.SubItems.Add(CodecData.strSettings)
        If intIndex = -1 Then
            lboxcodecs.Items.Add(itemValue)
        Else
            ' Any index other than -1 must be an existing row; ListView throws for an index out of
            ' range.
            lboxcodecs.Items(intIndex) = itemValue
        End If
        ' The whole list is written out after each add or replace, so the file follows the list
        ' view's row order.
        UpdateCodecList(strConfigPath & "Codecs.txt")
    End Sub

    ''' <summary>
    ''' Called by frmUserEdit: -1 adds a user, any other index replaces that row. The list is then
    ''' written to Security.txt.
    ''' </summary>
    Friend Sub ModifyUser(ByVal intIndex As Integer, ByVal UserData As structUserBase)
        Dim itemValue As New ListViewItem(UserData.Name)
        ' Rights are kept as display text, and butEditUser_Click maps these same strings back, so
        ' the texts in both Select blocks must stay in step; any right not matched shows as Full
        ' Control.
        Select Case UserData.Rights
            Case enumUserRights.enmelDialHangupOnly
                itemValue.SubItems.Add("Dial/Hangup Only")
            Case enumUserRights.enmelViewOnly
                itemValue.SubItems.Add("View Only")
            Case Else
                itemValue.SubItems.Add("Full Control")
        End Select
        itemValue.SubItems.Add(UserData.Password)
        If intIndex = -1 Then
            LViewUsers.Items.Add(itemValue)
        Else
            LViewUsers.Items(intIndex) = itemValue
        End If
        UpdateUserList(strConfigPath & "Security.txt")
    End Sub

    Private Sub butAddCodec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAddCodec.Click
        Dim frmEdit As New frmCodecEdit
        ' -1 marks a new codec. ShowDialog blocks until the dialog closes, and any save reaches
        ' the list through ModifyCodec during that time.
        frmEdit.intIndex = -1
        frmEdit.ShowDialog()
        frmEdit.Dispose()
    End Sub

    Private Sub butEditCodec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butEditCodec.Click
        ' With nothing selected there is nothing to edit; only the first selected row is used.
        If lboxcodecs.SelectedItems.Count = 0 Then Exit Sub
        Dim itemValue As ListViewItem = lboxcodecs.SelectedItems(0)
        Dim CodecHolder As structCodec
        CodecHolder.strCodecName = itemValue.Text
        CodecHolder.strCodecType = itemValue.SubItems(1).Text
        CodecHolder.strConnType = itemValue.SubItems(2).Text
        ' Val reads back the number text written by ModifyCodec; a cell that is not numeric gives
        ' 0.
        CodecHolder.intPort = Val(itemValue.SubItems(3).Text)
        CodecHolder.intChainID = Val(itemValue.SubItems(4).Text)
        CodecHolder.strSettings = itemValue.SubItems(5).Text
        Dim frmEdit As New frmCodecEdit
        ' The row index lets ModifyCodec replace this row instead of adding one.
        frmEdit.intIndex = itemValue.Index
        frmEdit.CodecData = CodecHolder
        frmEdit.ShowDialog()
        frmEdit.Dispose()
    End Sub

    Private Sub butRemoveCodec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butRemoveCodec.Click
        If lboxcodecs.SelectedItems.Count = 0 Then Exit Sub
        ' The removal is written to Codecs.txt at once, with no confirmation.
        lboxcodecs.SelectedItems(0).Remove()
        UpdateCodecList(strConfigPath & "Codecs.txt")
    End Sub

    Private Sub butAddUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAddUser.Click
        Dim frmEdit As New frmUserEdit
        frmEdit.intIndex = -1
        frmEdit.ShowDialog()
        frmEdit.Dispose()
    End Sub

    Private Sub butEditUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butEditUser.Click
        If LViewUsers.SelectedItems.Count = 0 Then Exit Sub
        Dim itemValue As ListViewItem = LViewUsers.SelectedItems(0)
        Dim UserHolder As structUserBase
        UserHolder.Name = itemValue.Text
        ' LCase makes the match ignore case, and unknown text falls back to full control, the same
        ' default that ModifyUser uses.
        Select Case LCase(itemValue.SubItems(1).Text)
            Case "dial/hangup only"
                UserHolder.Rights = enumUserRights.enmelDialHangupOnly
            Case "view only"
                UserHolder.Rights = enumUserRights.enmelViewOnly
            Case Else
                UserHolder.Rights = enumUserRights.enmelFullControl
        End Select
        UserHolder.Password = itemValue.SubItems(2).Text
        Dim frmEdit As New frmUserEdit
        frmEdit.intIndex = itemValue.Index
        frmEdit.UserData = UserHolder
        frmEdit.ShowDialog()
        frmEdit.Dispose()
    End Sub

    Private Sub butRemoveUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butRemoveUser.Click
        If LViewUsers.SelectedItems.Count = 0 Then Exit Sub
        LViewUsers.SelectedItems(0).Remove()
        UpdateUserList(strConfigPath & "Security.txt")
    End Sub

    Private Sub butSaveOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSaveOptions.Click
        UpdateUserOptions(strConfigPath & "UserOptions.txt")
    End Sub

    ''' <summary>
    ''' The service reads the files only when it starts, so any change written here is reported.
    ''' </summary>
    Private Sub frmStart_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Per the tests, writing a file sets boolChangeFlag, while a start that only reads
        ' existing files leaves it clear.
        If boolChangeFlag = True Then
            MsgBox("The Codec Server service must be restarted to use the changes!", MsgBoxStyle.OKOnly)
        End If
    End Sub
End Class

''' <summary>
''' Collects one user record and hands it to frmMain.ModifyUser together with the index stored
''' through intIndex, then closes. Both properties only fill controls, so the dialog holds no copy
''' of the incoming record.
''' </summary>
Public Class frmUserEdit

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'this is the index number of the selected record (items collection)
    Friend WriteOnly Property intIndex() As Integer
        Set(ByVal Value As Integer)
            ' Kept for butSave_Click. A value of -1 captions the button "&Add" and any other value
            ' "&Save". The value is passed on unchanged, so -1 reaches ModifyUser as -1.
            intIndexHolder = Value

            If Value = -1 Then
                butSave.Text = "&Add"
            Else
                butSave.Text = "&Save"
            End If
        End Set
    End Property

    Friend WriteOnly Property UserData() As modCommon.structUserBase
        Set(ByVal Value As modCommon.structUserBase)
            ' Both password boxes get the same stored value, so an unedited record passes the
            ' match check on save.
            txtUserName.Text = Value.Name
            txtPasswordA.Text = Value.Password
            txtPasswordB.Text = Value.Password

            ' These captions must match the lowercased strings in butSave_Click, or a saved right
            ' falls back to full control. An unknown Rights value shows "Full Control".
            Select Case Value.Rights
                Case modCommon.enumUserRights.enmelDialHangupOnly
                    comboAccessLevel.Text = "Dial/Hangup Only"
                Case modCommon.enumUserRights.enmelFullControl
                    comboAccessLevel.Text = "Full Control"
                Case modCommon.enumUserRights.enmelViewOnly
                    comboAccessLevel.Text = "View Only"
                Case Else
                    comboAccessLevel.Text = "Full Control"
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Stays 0 if intIndex is never set, and 0 is then what ModifyUser receives.
    ''' </summary>
    Friend intIndexHolder As Integer

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        '//validations
        'make sure User Name is not empty
        If Trim(txtUserName.Text) = "" Then
            MsgBox("User Name Field cannot be Blank!")
            Exit Sub
        End If

        'make sure passwords are not empty
        If Trim(txtPasswordA.Text) = "" Or Trim(txtPasswordB.Text) = "" Then
            MsgBox("User Password Field cannot be blank!")
            Exit Sub
        End If

        'make sure passwords match
        If Trim(txtPasswordA.Text) <> Trim(txtPasswordB.Text) Then
            MsgBox("User Passwords do not Match!")
            Exit Sub
        End If

        'Save All//////////////
        Dim udtUser As New structUserBase
        With udtUser
            .Name = Trim(txtUserName.Text)
            .Password = Trim(txtPasswordA.Text)
        End With

        'update rights
        Select Case LCase(Trim(comboAccessLevel.Text))
            Case "full control"
                udtUser.Rights = enumUserRights.enmelFullControl
            Case "dial/hangup only"
                udtUser.Rights = enumUserRights.enmelDialHangupOnly
            Case "view only"
                udtUser.Rights = enumUserRights.enmelViewOnly
            Case Else
                udtUser.Rights = enumUserRights.enmelFullControl
        End Select

        frmMain.ModifyUser(intIndexHolder, udtUser)

        '//hide & exit
        Me.Close()
    End Sub

    Private Sub frmUserEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' KeyPreview is set, so these keys reach the form before the focused control. Enter runs the
    ''' same checks as the button, and the form closes only if they pass.
    ''' </summary>
    Private Sub frmUserEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then 'if user hits Enter, save
            e.Handled = True
            butSave_Click(Me, Nothing)
        End If

        If e.KeyChar = ChrW(Keys.Escape) Then 'if user hits ESC, signal quit
            e.Handled = True
            butCancel_Click(Me, Nothing)
            Exit Sub
        End If
    End Sub
End Class

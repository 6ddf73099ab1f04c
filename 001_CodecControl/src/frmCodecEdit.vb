Public Class frmCodecEdit
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the list position passed to ValidateCodecEdit and frmMain.ModifyCodec on save; -1
    ''' marks a new entry, so intIndex must be set before Save is clicked.
    ''' </summary>
    Friend intIndexHolder As Integer

    ''' <summary>
    ''' Besides storing the index, relabels the save button: -1 shows "Add", any other value shows
    ''' "Save".
    ''' </summary>
    Friend WriteOnly Property intIndex() As Integer
        Set(ByVal Value As Integer)
            intIndexHolder = Value
            If Value = -1 Then
                butSave.Text = "&Add"
            Else
                butSave.Text = "&Save"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills the controls from an existing entry; the numeric intPort and intChainID are converted
    ''' to text for their combo boxes.
    ''' </summary>
    Friend WriteOnly Property CodecData() As structCodec
        Set(ByVal Value As structCodec)
            txtCodecName.Text = Value.strCodecName
            comboCodecType.Text = Value.strCodecType
            comboConnType.Text = Value.strConnType
            ComboPort.Text = Value.intPort
            ComboSettings.Text = Value.strSettings
            ComboIndex.Text = Value.intChainID
        End Set
    End Property


    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click

        Me.Close()

    End Sub

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        Dim blnValid As Boolean = True
        Dim strReason As String
        Dim nCodecData As structCodec

        ' Spaces, which the key filter lets through, become underscores before any trimming, so "
        ' ab" is stored as "_ab" rather than "ab".
        txtCodecName.Text = Replace(txtCodecName.Text, " ", "_")

        nCodecData.strCodecName = Trim(txtCodecName.Text)
        nCodecData.strCodecType = Trim(comboCodecType.Text)
        nCodecData.strConnType = Trim(comboConnType.Text)
        ' Val reads leading digits only, so "3" gives 3 and non-numeric text gives 0.
        nCodecData.intPort = Val(ComboPort.Text)
        nCodecData.strSettings = Trim(ComboSettings.Text)
        nCodecData.intChainID = Val(ComboIndex.Text)

        blnValid = ValidateCodecEdit(intIndexHolder, nCodecData, strReason)

        If blnValid = True Then
            ' The form saves and closes only when validation passes; otherwise it stays open and
            ' shows strReason.
            frmMain.ModifyCodec(intIndexHolder, nCodecData)
            Me.Close()
        Else
            MsgBox(strReason)
        End If

    End Sub

    Private Sub frmCodecEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' KeyPreview lets the form see keys first; Handled stops Enter or Escape (27) from also
    ''' reaching the focused control.
    ''' </summary>
    Private Sub frmCodecEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = vbCr Then
            e.Handled = True
            butSave_Click(Me, Nothing)
        ElseIf e.KeyChar = Chr(27) Then
            e.Handled = True
            butCancel_Click(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Any character outside the listed codes is dropped by setting Handled.
    ''' </summary>
    Private Sub txtCodecName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtCodecName.KeyPress
        Select Case Asc(e.KeyChar)
            Case 8 'backspace OK
            Case 9 'tab OK
            Case 10 'line feed OK
            Case 13 'enter OK
            Case 32 'space OK
            Case 48 To 57 '0-9 OK
            Case 65 To 90 'A-Z OK
            Case 97 To 122 'a-z OK
            Case 95 '_ OK
            Case Else
                e.Handled = True
        End Select
    End Sub
End Class

Public Class frmLicense

    ''' <summary>
    ''' Holds the request code generated on load; the box is always reset to this value.
    ''' </summary>
    Friend strRequestCode As String

    Private Sub frmLicense_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Must be set before the box below, because filling the box raises TextChanged, which
        ' copies this field back in.
        strRequestCode = GenerateRequestCode()
        Me.txtRequestCode.Text = strRequestCode

    End Sub

    ''' <summary>
    ''' Reverts any typing in the request code box, so the box stays effectively read-only.
    ''' </summary>
    Private Sub txtRequestCode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRequestCode.TextChanged
        Me.txtRequestCode.Text = strRequestCode
    End Sub

    Private Sub butRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butRegister.Click
        Dim strLicense As String

        Dim bolTest As Boolean = True

        ' Trim strips surrounding spaces, so " KEY " is tested and stored as "KEY".
        strLicense = Trim(txtLicense.Text)

        If TestKey(strLicense) = bolTest Then
            ' Runs only when TestKey returns True, before the flag is set and the form closes.
            StoreLicense(strLicense)
            boolclsLicense = True
            MsgBox("Thank you for registering Codec Control!  This program is now licensed for Full Functionality.", MsgBoxStyle.OKOnly)
            MsgBox("Please restart the Codec Server Service or application to gain full use of the product!", MsgBoxStyle.OKOnly)
            Me.Close()
        Else
            MsgBox("The License Key is Not Valid!", MsgBoxStyle.OKOnly)
        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Stores no key, yet sets the same flag as a valid registration.
        frmMain.Text = "Codec Control - Demo Mode"
        boolclsLicense = True
        Me.Close()
    End Sub

    Private Sub frmLicense_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

    End Sub
End Class

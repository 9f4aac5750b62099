''' <summary>
''' Lets the user replace the application's stored password. Load keeps the current setting value
''' and clears both entry boxes. Change checks that the trimmed new and confirm entries are present
''' and equal, then saves a PBKDF2 hash to the settings and closes. Each failed check shows a
''' message and uses Exit Try, so the form stays open. Cancel closes without saving.
''' </summary>
Public Class frmSecurity

#Region "Local Variables"
    Private mCurrentPass As String = String.Empty
    Private mNewPass As String = String.Empty
    Private mConfirm As String = String.Empty
#End Region

#Region "Form Events"
    Private Sub frmSecurity_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Holds the previous salt:hash setting; nothing is compared against it before the new
        ' value overwrites it.
        mCurrentPass = My.Settings.InstalledResourceCode
        txtNewPass.Text = String.Empty
        txtConfirmPass.Text = String.Empty
    End Sub

    Private Sub btnChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChange.Click
        Try
            'validation - As entered
            If txtNewPass.Text.Trim <> String.Empty Then
                mNewPass = txtNewPass.Text.Trim
            Else
                MsgBox("Enter a value for the new password.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Security Error")
                Exit Try
            End If

            ' This test uses the untrimmed text. A confirm entry of only spaces passes here, trims
            ' to empty, and then fails the match test below.
            If txtConfirmPass.Text <> String.Empty And txtConfirmPass.Text <> "" Then
                mConfirm = txtConfirmPass.Text.Trim
            Else
                MsgBox("Enter a value for the for the Confirm Password.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Security Error")
                Exit Try
            End If

            If mNewPass <> mConfirm Then
                MsgBox("The New and Confirm passords Do Not Match.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Security Error")
                Exit Try
            End If

            ' Only a salted hash is stored: the random salt and the PBKDF2 hash, in Base64, as salt:hash.
            Dim Kdf As New System.Security.Cryptography.Rfc2898DeriveBytes(mNewPass, 16, 10000)
            ' A 16-byte salt gives 24 Base64 characters and the 20-byte hash gives 28, so the
            ' saved string is 53 characters.
            My.Settings.InstalledResourceCode = Convert.ToBase64String(Kdf.Salt) & ":" & Convert.ToBase64String(Kdf.GetBytes(20))
            My.Settings.Save()
            txtConfirmPass.Text = String.Empty
            txtNewPass.Text = String.Empty
            MsgBox("The password has been Changed!", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Success")
            Me.Close()

        Catch ex As System.Exception
            ' Failures are only logged, so the user sees no message and the form stays open.
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.ERROR, "Error in {0}.{1}() = {2}", Me.Name, "btnChange_Click", ex.ToString())
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
#End Region

End Class

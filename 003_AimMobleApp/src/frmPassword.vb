' Shows a modal dialog that collects a password; the OK button copies the text box into Password
' and returns DialogResult.OK.
Partial Public Class frmPassword
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private mPassword As String = Nothing

    Public ReadOnly Property Password() As String
        Get
            Return Me.mPassword
        End Get
    End Property

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.mPassword = Me.txtPassword.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel closes without setting the field, so Password stays Nothing after Cancel.
        Me.Close()
    End Sub

End Class

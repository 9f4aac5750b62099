''' <summary>
''' Lets the user view, test and save the host database connection string kept in application
''' settings. Load fills the text box from the saved value, and Test tries to open a SQL Server
''' connection with the trimmed text. OK saves the text after warning when it is blank or differs
''' from the last saved-or-tested value. Cancel closes without saving.
''' </summary>
Public Class frmDataBase
    ''' <summary>
    ''' Set to the saved value at load and after a successful open in TestSQLConnectionString; OK compares the trimmed box
    ''' text against it to decide whether to warn.
    ''' </summary>
    Private mTestedSQLConnectionString As String = ""
    Private Sub mnuCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCancel.Click
        Me.Close()
    End Sub

    Private Sub frmDataBase_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Reloads settings from storage, so the box shows the saved value rather than any unsaved
        ' in-memory change.
        My.Settings.Load()
        txtSQLConnectionString.Text = My.Settings.HostDBConnectionString
        mTestedSQLConnectionString = txtSQLConnectionString.Text.Trim
    End Sub

    Private Sub mnuOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOK.Click
        If txtSQLConnectionString.Text.Trim = "" Then
            ' No is the default button; answering Yes here still leads to the untested-change
            ' check below.
            If MessageBox.Show("A SQL Connection String is blank. Continue?", "Warning...", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.Yes Then
                txtSQLConnectionString.SelectAll()
                Exit Sub
            End If
        End If

        ' Comparison is on trimmed text: with "Server=A" saved, " Server=A " passes silently,
        ' while "Server=B" warns unless a test of "Server=B" has succeeded.
        If txtSQLConnectionString.Text.Trim <> mTestedSQLConnectionString Then
            If MessageBox.Show("A SQL Connection String has been changed without Testing.  Continue without testing?", "Warning...", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.Yes Then
                txtSQLConnectionString.SelectAll()
                Exit Sub
            End If
        End If

        My.Settings.HostDBConnectionString = txtSQLConnectionString.Text.Trim
        My.Settings.Save()
        Me.Close()
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        ' The button stays disabled while the test runs synchronously on the UI thread.
        btnTest.Enabled = False
        TestSQLConnectionString(txtSQLConnectionString.Text.Trim)
        btnTest.Enabled = True
    End Sub

    Private Sub TestSQLConnectionString(ByVal ConnectionString As String)
        Try
            Dim dbConn As New System.Data.SqlClient.SqlConnection(ConnectionString)
            dbConn.Open()
            dbConn.Close()
            ' Reached only after Open succeeds, so a failed test leaves the last good value and OK
            ' keeps warning.
            mTestedSQLConnectionString = ConnectionString
            MessageBox.Show("Database Connection Successfully!", "Connection Test", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
        Catch sqlEx As System.Data.SqlClient.SqlException
            MessageBox.Show(sqlEx.Message, "SQL Exception", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "TestSQLConnectionString-SQLException", sqlEx.ToString)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Exception", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, "Error in {0}.{1}() = {2}", Me.Name, "TestSQLConnectionString", ex.ToString)
        End Try
    End Sub
End Class

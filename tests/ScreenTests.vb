Imports System.IO
Imports System.Windows.Forms
Imports AimMobleApp
Imports RenleTro.GalaxyTRACK.AIM

''' <summary>The screens nothing in the program opens, opened as a caller would.</summary>
Public Class ScreenTests

    ''' <summary>
    ''' Builds a tag-file line: the AIM128's full hex form, a space, and a TID whose last four hex
    ''' digits are TidSerial. Tags sharing a part and serial still get distinct TIDs; for example,
    ''' TidSerial 4 gives a TID ending in 0004.
    ''' </summary>
    Private Shared Function TagLine(ByVal Part As String, ByVal Serial As UShort, ByVal TidSerial As Integer) As String
        Return New AIM128(AIM128.FilterValues.SingleItem, 0, 0, Part, 1, 2, New Date(2024, 3, 1), Serial).GetHexStringFull() & " E2801100200000000000" & TidSerial.ToString("X4")
    End Function

    Private Shared Function Rows(ByVal Form As Form) As List(Of String)
        ' Each row becomes its first two columns joined by '='. The cart test reads these as part
        ' and count, for example 4711=2.
        Return FormDriver.Find(Of ListView)(Form, "lvParts").Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(0).Text & "=" & i.SubItems(1).Text).ToList()
    End Function

    <Fact>
    Public Sub CartScanCountsPartsByUniqueSerialAndFlagsDuplicates()
        FormDriver.PlaceSettings()
        Using Field As New ReaderTests.TestReader(TagLine("4711", 1, 1), TagLine("4711", 2, 2), TagLine("5820", 1, 3)), Driver As New FormDriver(), Cart As New frmScanCart() With {.ScanType = "CART"}
            Cart.Show()
            ' The reader connects in the background, so the test pumps messages until the status
            ' label changes rather than asserting at once.
            Assert.True(FormDriver.PumpUntil(Function() FormDriver.Find(Of Label)(Cart, "lblReaderStatus").Text = "Connected", 20000))
            Dim Scan As Button = FormDriver.Find(Of Button)(Cart, "btnScan")
            Scan.PerformClick()
            ' The same button toggles scanning, and its caption names the action the next click
            ' will take.
            Assert.Equal("Stop Scanning", Scan.Text)
            ' Three distinct part-and-serial pairs give a total of 3 and the rows 4711=2 and
            ' 5820=1, in that order.
            Assert.True(FormDriver.PumpUntil(Function() FormDriver.Find(Of Label)(Cart, "lblTotalQty").Text = "Total Part Count: 3", 15000))
            Assert.Equal({"4711=2", "5820=1"}, Rows(Cart))
            Assert.False(FormDriver.Find(Of Label)(Cart, "lblDupSN").Visible)
            ' A second tag with a serial already counted for its part.
            File.AppendAllLines(Field.TagFile, {TagLine("4711", 2, 4)})
            Assert.True(FormDriver.PumpUntil(Function() FormDriver.Find(Of Label)(Cart, "lblDupSN").Visible, 15000))
            Assert.Equal(Drawing.Color.Red, FormDriver.Find(Of ListView)(Cart, "lvParts").Items(0).BackColor)
            Assert.Equal("Total Part Count: 3", FormDriver.Find(Of Label)(Cart, "lblTotalQty").Text)
            Scan.PerformClick()
            Assert.Equal("Start Scanning", Scan.Text)
            ' Clear empties the list and resets the total to zero.
            FormDriver.Find(Of Button)(Cart, "btnClear").PerformClick()
            Assert.Empty(Rows(Cart))
            Assert.Equal("Total Part Count: 0", FormDriver.Find(Of Label)(Cart, "lblTotalQty").Text)
            ' Stopped: the tags in the field are not counted again.
            Assert.False(FormDriver.PumpUntil(Function() Rows(Cart).Count > 0, 2500))
            Cart.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ShipScanSendsOneShipObservationPerCountedTag()
        Using Host As New HostTests.TestHost(), Field As New ReaderTests.TestReader(TagLine("4711", 1, 1), TagLine("5820", 1, 2), TagLine("5820", 2, 3))
            ' The host's settings are placed instead of FormDriver's, so the screen's host status
            ' can reach On-Line against the test host.
            Host.PlaceSettings()
            Using Driver As New FormDriver(), Ship As New frmScanCart() With {.ScanType = "SHIP"}
                Ship.Show()
                Assert.True(FormDriver.PumpUntil(Function() FormDriver.Find(Of Label)(Ship, "lblReaderStatus").Text = "Connected" AndAlso FormDriver.Find(Of Label)(Ship, "lblHostStatus").Text = "On-Line", 20000))
                FormDriver.Find(Of Button)(Ship, "btnScan").PerformClick()
                Assert.True(FormDriver.PumpUntil(Function() FormDriver.Find(Of Label)(Ship, "lblTotalQty").Text = "Total Part Count: 3", 15000))
                ' The test waits for at least three Ship lines in the host's log, then pumps
                ' another 1.5 seconds so any late extra send is counted before it requires exactly
                ' three.
                Assert.True(FormDriver.PumpUntil(Function() Host.LogText().Split(ControlChars.Lf).Count(Function(l) l.Contains("Type=Ship")) >= 3, 15000))
                FormDriver.PumpUntil(Function() False, 1500)
                Assert.Equal(3, Host.LogText().Split(ControlChars.Lf).Count(Function(l) l.Contains("Type=Ship")))
                Ship.Close()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseScreenTestsAndSavesTheConnectionString()
        Using Host As New HostTests.TestHost()
            FormDriver.PlaceSettings()
            Using Driver As New FormDriver(), Screen As New frmDataBase()
                Screen.Show()
                Dim Text As TextBox = FormDriver.Find(Of TextBox)(Screen, "txtSQLConnectionString")
                ' Waiting until the box holds a string naming the AIM_GalaxyTRACK catalog shows
                ' the screen has loaded its current value before the test overwrites it.
                Assert.True(FormDriver.PumpUntil(Function() Text.Text.Contains("AIM_GalaxyTRACK")))
                ' This string points at a port from FreePort rather than the host, and the test
                ' expects the check to fail. The two-second timeout bounds how long that takes,
                ' and only the absence of the success text is checked.
                Text.Text = "Data Source=127.0.0.1," & GalaxyTRACKAIMTests.FreePort() & ";Initial Catalog=AIM_GalaxyTRACK;User Id=u;Password=p;Connect Timeout=2"
                FormDriver.Find(Of Button)(Screen, "btnTest").PerformClick()
                ' Driver.Messages collects each message box the screen shows, so its count tells
                ' how many have appeared so far.
                Assert.True(FormDriver.PumpUntil(Function() Driver.Messages.Count = 1, 20000))
                Assert.NotEqual("Database Connection Successfully!", Driver.Messages(0))

                Text.Text = Host.ConnectionString
                FormDriver.Find(Of Button)(Screen, "btnTest").PerformClick()
                Assert.True(FormDriver.PumpUntil(Function() Driver.Messages.Count = 2, 20000))
                Assert.Equal("Database Connection Successfully!", Driver.Messages(1))

                Dim Menu As MainMenu = Screen.Menu
                ' Driver.Answer supplies the reply to the next prompt. Answering No to the
                ' blank-string question must leave the screen open.
                Driver.Answer = DialogResult.No
                Text.Text = ""
                Menu.MenuItems.Cast(Of MenuItem)().Single(Function(m) m.Text = "OK").PerformClick()
                Assert.True(FormDriver.PumpUntil(Function() Driver.Messages.Count = 3))
                Assert.Equal("A SQL Connection String is blank. Continue?", Driver.Messages(2))
                Assert.True(Screen.Visible)

                Text.Text = Host.ConnectionString
                ' With a valid string, OK closes the screen and writes the string into the config
                ' file as element text, hence the surrounding > and <.
                Menu.MenuItems.Cast(Of MenuItem)().Single(Function(m) m.Text = "OK").PerformClick()
                Assert.True(FormDriver.PumpUntil(Function() Not Screen.Visible))
                Assert.Contains(">" & Host.ConnectionString & "<", File.ReadAllText("/Application/AimMobleApp/AimMobleApp.config"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PasswordScreenReturnsThePasswordOnlyOnOK()
        Using Ask As New frmPassword()
            Ask.Show()
            FormDriver.Find(Of TextBox)(Ask, "txtPassword").Text = "secret"
            FormDriver.Find(Of Button)(Ask, "btnOK").PerformClick()
            ' OK yields DialogResult.OK and the typed password. The Cancel case below leaves
            ' Password as Nothing even though text was typed.
            Assert.Equal(DialogResult.OK, Ask.DialogResult)
            Assert.Equal("secret", Ask.Password)
        End Using
        Using Ask As New frmPassword()
            Ask.Show()
            FormDriver.Find(Of TextBox)(Ask, "txtPassword").Text = "secret"
            FormDriver.Find(Of Button)(Ask, "btnCancel").PerformClick()
            Assert.Null(Ask.Password)
        End Using
    End Sub

    <Fact>
    Public Sub SecurityScreenChangesThePasswordWhenBothEntriesMatch()
        FormDriver.PlaceSettings()
        Using Driver As New FormDriver(), Screen As New frmSecurity()
            Screen.Show()
            Dim NewPass As TextBox = FormDriver.Find(Of TextBox)(Screen, "txtNewPass"), Confirm As TextBox = FormDriver.Find(Of TextBox)(Screen, "txtConfirmPass")
            Dim Change As Button = FormDriver.Find(Of Button)(Screen, "btnChange")
            ' Three failing clicks come in turn: both fields empty, then only Confirm empty (it is
            ' cleared after NewPass is set), then two different values. Each click shows its own
            ' message, in that order.
            Change.PerformClick()
            Confirm.Text = "abc"
            NewPass.Text = "abc"
            Confirm.Text = ""
            Change.PerformClick()
            NewPass.Text = "abc"
            Confirm.Text = "abd"
            Change.PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() Driver.Messages.Count = 3))
            Assert.Equal({"Enter a value for the new password.", "Enter a value for the for the Confirm Password.", "The New and Confirm passords Do Not Match."}, Driver.Messages)
            Confirm.Text = "abc"
            ' With matching entries the screen confirms the change and closes.
            Change.PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() Not Screen.Visible))
            Assert.Equal("The password has been Changed!", Driver.Messages(3))
            ' Only a salted hash of the new password is stored, as salt:hash in Base64.
            Dim Stored As String() = Xml.Linq.XDocument.Load("/Application/AimMobleApp/AimMobleApp.config").Root.Element("InstalledResourceCode").Value.Split(":"c)
            ' The stored salt is reused to recompute PBKDF2 with 10000 iterations and 20 output
            ' bytes. The check passes only if the screen hashed the password abc with these same
            ' settings.
            Dim Kdf As New Security.Cryptography.Rfc2898DeriveBytes("abc", Convert.FromBase64String(Stored(0)), 10000)
            Assert.Equal(Stored(1), Convert.ToBase64String(Kdf.GetBytes(20)))
        End Using
    End Sub
End Class

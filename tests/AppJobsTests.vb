Imports System.IO
Imports System.Windows.Forms
Imports AimMobleApp
Imports RenleTro.GalaxyTRACK.AIM

''' <summary>frmMain's jobs as a person does them, with the scanner, reader and host stand-ins.</summary>
Public Class AppJobsTests

    ''' <summary>The program's main screen started against a host and a reader made for the test.</summary>
    Private Class Station
        Implements IDisposable
        ''' <summary>
        ''' Each Station builds its own host, tag reader, scanner input and form driver and then
        ''' starts frmMain against them, so each test wraps one in Using and Dispose tears all of it
        ''' down.
        ''' </summary>
        Public ReadOnly Host As New HostTests.TestHost()
        ''' <summary>
        ''' The tags this reader reports come from its TagFile, and the tests rewrite that file to
        ''' put tags into or take them out of the field while the program runs.
        ''' </summary>
        Public ReadOnly Field As ReaderTests.TestReader
        ''' <summary>
        ''' This becomes Console.In below, and the scanner stub reads one scan per line from
        ''' Console.In, so Scanner.Scan feeds the program a barcode.
        ''' </summary>
        Public ReadOnly Scanner As New ScanInput()
        ''' <summary>
        ''' Messages holds the text of each message box the program shows, in order, so tests
        ''' compare its Count to spot a new box; Answer is set before a Yes/No question is expected.
        ''' </summary>
        Public ReadOnly Driver As New FormDriver()
        Public ReadOnly Main As frmMain

        ''' <summary>
        ''' Passing Nothing skips the SQL step, so the host database keeps only what TestHost gives
        ''' it.
        ''' </summary>
        Public Sub New(ByVal ParamArray Tags As String())
            Me.New(Nothing, Tags)
        End Sub

        ''' <summary>With HostSql run on the host's database before the program starts.</summary>
        Public Sub New(ByVal HostSql As String, ByVal Tags As String())
            ' The SQL runs on the host's database file through its own connection, which is closed
            ' before the reader and the program start, so the rows are in place before the program
            ' first looks.
            If HostSql IsNot Nothing Then
                Using Db As New System.Data.SqlServerCe.SqlCeConnection("Data Source=" & Host.DbFile)
                    Db.Open()
                    Dim Cmd As System.Data.SqlServerCe.SqlCeCommand = Db.CreateCommand()
                    Cmd.CommandText = HostSql
                    Cmd.ExecuteNonQuery()
                End Using
            End If
            ' The reader, settings and console input are all set up before frmMain is made,
            ' because the scanner stub takes Console.In once, when a Barcode2 is constructed.
            Field = New ReaderTests.TestReader(Tags)
            Host.PlaceSettings()
            Console.SetIn(Scanner)
            Main = New frmMain()
            Main.Show()
            ' Pumps the message loop for up to 20000 ms until both links report up, so a station
            ' whose reader or host never connects fails here rather than in a later step.
            Assert.True(FormDriver.PumpUntil(Function() Label("lblReaderStatus") = "Connected" AndAlso Label("lblHostStatus") = "On-Line", 20000), "stations up")
        End Sub

        ''' <summary>
        ''' Any control is found by name under the main screen, so this also reads text boxes such
        ''' as txtRoutingPartNbr.
        ''' </summary>
        Public Function Label(ByVal Name As String) As String
            Return FormDriver.Find(Of Control)(Main, Name).Text
        End Function

        Public Function Message() As String
            Return Label("lblMessage")
        End Function

        ''' <summary>Scans until the part is found (the host tables reach the local copy once the link is up).</summary>
        Public Sub ScanRoutedPart(ByVal Part As String)
            ' Up to 20 tries: a scan that raises a new box (an unknown part, while the host tables
            ' have not yet reached the local copy) is followed by a 500 ms pause and another scan,
            ' and a scan with no new box returns. For example, boxes on tries 1 and 2 and none on
            ' try 3 mean three scans and about one second of pauses.
            For Attempt As Integer = 1 To 20
                Dim Boxes As Integer = Driver.Messages.Count
                Scanner.Scan(Part)
                FormDriver.PumpUntil(Function() Message() = "Looking for Tags" OrElse Driver.Messages.Count > Boxes)
                If Driver.Messages.Count = Boxes Then Return
                ' A predicate that is never true makes PumpUntil pump for the whole 500 ms, so the
                ' form keeps running while the test waits.
                FormDriver.PumpUntil(Function() False, 500)
            Next
            Assert.Fail("routed part " & Part & " not found")
        End Sub

        ''' <summary>
        ''' This searches every box shown since the station started, so a text that an earlier step
        ''' already showed makes it true at once.
        ''' </summary>
        Public Function WaitForBox(ByVal Text As String) As Boolean
            Return FormDriver.PumpUntil(Function() Driver.Messages.Contains(Text), 15000)
        End Function

        ''' <summary>
        ''' The form is closed first, while the driver, reader and host it talks to still exist.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Main.Close()
            Main.Dispose()
            Driver.Dispose()
            Field.Dispose()
            Host.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The first space-separated field of each line is the tag's hex, as the Split calls below use
    ''' it; the tests below read AIM128Line as molded part 4711 and AIM96Line as 5820.
    ''' </summary>
    Private Shared ReadOnly AIM128Of4711 As String = ReaderTests.AIM128Line
    Private Shared ReadOnly AIM96Of5820 As String = ReaderTests.AIM96Line

    ''' <summary>
    ''' A known routed part fills txtRoutingPartNbr and starts the tag search, and Reset clears it;
    ''' an unknown part gets a box naming it and leaves the screen at the scan prompt.
    ''' </summary>
    <Fact>
    Public Sub ScannedPartIsLookedUpAndUnknownOnesRefused()
        Using S As New Station()
            S.ScanRoutedPart("4711200")
            Assert.Equal("Looking for Tags", S.Message())
            Assert.Equal("4711200", S.Label("txtRoutingPartNbr"))
            FormDriver.Find(Of Button)(S.Main, "btnReset").PerformClick()
            Assert.Equal("Scan Operation PN", S.Message())
            Assert.Equal("", S.Label("txtRoutingPartNbr"))
            S.Scanner.Scan("9999999")
            Assert.True(S.WaitForBox("Invalid Routed Part Nbr(9999999)"))
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Scan Operation PN" AndAlso S.Label("txtRoutingPartNbr") = ""))
        End Using
    End Sub

    ''' <summary>
    ''' The host row adds routed part 4711200RED. The field changes step by step: a non-AIM tag,
    ''' then two tags, then a 5820 tag against routed part 4711200, each with its own box, and last
    ''' the matching 4711 tag, which reaches Ready to Write Tag and is logged to the host.
    ''' </summary>
    <Fact>
    Public Sub TagInTheFieldIsCheckedAgainstTheRoutedPart()
        Using S As New Station("INSERT INTO PartDetail VALUES ('4711', '4711200RED', 'Front bumper, red, longer number', 2, 12, 1, '2024-01-15 08:00:00', NULL)", {ReaderTests.SGTINLine})
            S.ScanRoutedPart("4711200")
            Assert.True(S.WaitForBox("This Tag is not configured as an AIM tag."))
            File.WriteAllLines(S.Field.TagFile, {AIM128Of4711, AIM96Of5820})
            Assert.True(S.WaitForBox("Multiple Tags Found, Remove extra tags from Reader's Field"))
            File.WriteAllLines(S.Field.TagFile, {AIM96Of5820})
            Assert.True(S.WaitForBox("The Molded part number does not conform to the Routing Part Scanned"))
            File.WriteAllLines(S.Field.TagFile, {AIM128Of4711})
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Ready to Write Tag", 15000))
            Assert.Equal("4711", S.Label("txtMoldedPartNbr"))
            Assert.True(FormDriver.Find(Of Button)(S.Main, "btnWriteTag").Enabled)
            Assert.True(FormDriver.PumpUntil(Function() S.Host.LogText().Contains("Type=ReadUntaggedDataTag Tag=" & AIM128Of4711.Split(" "c)(0))))
            ' A routed part number longer than the tag holds is reported, and Look for Tags reads again.
            FormDriver.Find(Of Button)(S.Main, "btnReset").PerformClick()
            S.ScanRoutedPart("4711200RED")
            ' Boxes is counted after the scan, so the first wait needs one new box for the
            ' 10-character 4711200RED and the wait after btnStartRFID needs a second one.
            Dim Boxes As Integer = S.Driver.Messages.Count
            Assert.True(FormDriver.PumpUntil(Function() S.Driver.Messages.Count > Boxes, 15000))
            FormDriver.Find(Of Button)(S.Main, "btnStartRFID").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() S.Driver.Messages.Count > Boxes + 1, 15000))
        End Using
    End Sub

    ''' <summary>
    ''' The field holds only the AIM96 tag of molded part 5820; Write Tag should leave an AIM128 tag
    ''' carrying routed part 5820100, verified on read-back and logged as Verified, and closing the
    ''' screen logs the station off at the host.
    ''' </summary>
    <Fact>
    Public Sub MoldedAim96TagIsWrittenAsTheRoutedPartAndVerified()
        Using S As New Station(AIM96Of5820)
            S.ScanRoutedPart("5820100")
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Ready to Write Tag", 15000))
            Assert.Equal("5820", S.Label("txtMoldedPartNbr"))
            Assert.True(FormDriver.PumpUntil(Function() S.Host.LogText().Contains("Type=ReadUntaggedDataTag Tag=" & AIM96Of5820.Split(" "c)(0))))
            FormDriver.Find(Of Button)(S.Main, "btnWriteTag").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Tag Verified", 20000), S.Message())
            ' The test takes the last line of the tag file as the written tag and decodes its hex
            ' to check the part number and process code it holds.
            Dim Written As AIM128 = AIM128.TryConvertTagHexToAIM128(File.ReadAllLines(S.Field.TagFile).Last().Split(" "c)(0))
            Assert.Equal("5820100", Written.PartNumber)
            Assert.Equal(CByte(1), Written.ProcessCode)
            Assert.True(FormDriver.PumpUntil(Function() S.Host.LogText().Contains("Type=Verified Tag=" & Written.GetHexStringFull())))
            S.Main.Close()
            Assert.True(FormDriver.PumpUntil(Function() S.Host.LogText().Contains("StationLogOff")))
        End Using
    End Sub

    ''' <summary>
    ''' There are two read-back failures, first with a different tag in the field and then with
    ''' none; No to the verify question goes back to looking for tags, and after the second failure
    ''' Look for Tags reads again once a tag is back.
    ''' </summary>
    <Fact>
    Public Sub ReadBackThatDiffersFailsAndOffersToVerifyAgain()
        Using S As New Station(AIM128Of4711)
            S.ScanRoutedPart("4711200")
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Ready to Write Tag", 15000))
            FormDriver.Find(Of Button)(S.Main, "btnWriteTag").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Verifying Tag", 15000))
            ' Another tag takes the written one's place before the read-back.
            File.WriteAllLines(S.Field.TagFile, {AIM128Of4711})
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Tag Verify Failed", 20000), S.Message())
            ' Answer is set before the click, so the verify question that follows is answered No.
            S.Driver.Answer = DialogResult.No
            FormDriver.Find(Of Button)(S.Main, "btnStartRFID").PerformClick()
            Assert.True(S.WaitForBox("The last Tag was not verified. Do you want to Verify the last tag?"))
            ' No looks for tags again. A read-back that finds no tag fails too, and looking reads again after it.
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Ready to Write Tag", 15000))
            FormDriver.Find(Of Button)(S.Main, "btnWriteTag").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Verifying Tag", 15000))
            ' An empty tag file leaves no tag in the field for the read-back.
            File.WriteAllLines(S.Field.TagFile, New String() {})
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Tag Verify Failed", 20000), S.Message())
            FormDriver.Find(Of Button)(S.Main, "btnStartRFID").PerformClick()
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Looking for Tags", 15000))
            File.WriteAllLines(S.Field.TagFile, {AIM128Of4711})
            Assert.True(FormDriver.PumpUntil(Function() S.Message() = "Ready to Write Tag", 15000), S.Message())
        End Using
    End Sub
End Class

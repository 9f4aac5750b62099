Imports System.IO
Imports System.Net
Imports System.Text
Imports RenleTro.GalaxyTRACK.AIM
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>002: the AIM tag formats, the host service client and HostControl's local stores.</summary>
Public Class GalaxyTRACKAIMTests

    ''' <summary>
    ''' Registering the three AIM factories once, before any test in the class runs, lets
    ''' EPCEncodingFactory.Create return AIM96, AIM128 and AIMPlacard objects; the Assert.IsType
    ''' checks below depend on it.
    ''' </summary>
    Shared Sub New()
        AIM96Factory.Register()
        AIM128Factory.Register()
        AIMPlacardFactory.Register()
    End Sub

    <Fact>
    Public Sub AimTagsRoundTripThroughTheFactoriesAndConvert()
        ' Builds an AIM-96 tag from known field values, so each field read back after the factory
        ' round trip can be compared with what went in.
        Dim Old As New AIM96(AIM96.FilterValues.SingleItem, AIM96.ProcessCodes.Routed, 2, 123UI, 5, 7, New Date(2015, 2, 1), 42)
        ' Rebuilding from only the protocol-control word and the EPC words proves those two carry
        ' every field. The hex, part number and CompareTo checks then confirm nothing was lost.
        Dim Back96 As AIM96 = Assert.IsType(Of AIM96)(EPCEncodingFactory.Create(Old.ProtocolControl, Old.GetEPCData()))
        Assert.Equal(Old.GetHexStringFull(), Back96.GetHexStringFull())
        Assert.Equal(123UI, Back96.PartNumber)
        Assert.Equal(0, Back96.CompareTo(Old))
        ' The tag URI must survive a parse and a re-render unchanged.
        Assert.Equal(Old.GetTagUriString(), AIM96.ParseTagEncodingURI(Old.GetTagUriString()).GetTagUriString())
        ' Manufacture date bits 27-14 holding 2016 with day zero are no date.
        Dim Words As UShort() = Old.GetEPCData()
        ' (16 << 9) >> 2 equals 16 << 7, which is 2048 (&H0800). That value fits below the &HF000
        ' mask that keeps word 4's top four bits. Word 5 then loses its top two bits through
        ' &H3FFF.
        Words(4) = CUShort((Words(4) And &HF000) Or ((16 << 9) >> 2))
        Words(5) = CUShort(Words(5) And &H3FFF)
        ' With these date bits, TryConvertTagDataToAIM96 is expected to answer Nothing rather than
        ' throw.
        Assert.Null(AIM96.TryConvertTagDataToAIM96(Old.ProtocolControl, Words))

        ' As the main screen converts a molded part's AIM-96 tag before writing it.
        Dim Converted As New AIM128(AIM128.FilterValues.Other, CByte(Back96.ProcCode), Back96.PaintCount, Back96.PartNumber.ToString, Back96.PlantCode, Back96.StationId, Back96.MfrDate, Back96.SerialNumber)
        Dim Read As AIM128 = Assert.IsType(Of AIM128)(EPCEncodingFactory.Create(Converted.ProtocolControl, Converted.GetEPCData()))
        ' The numeric part number 123UI comes back as the string "123", with no padding.
        Assert.Equal("123", Read.PartNumber)
        Assert.Equal(Converted.GetDisplayString(), Read.GetDisplayString())
        Assert.Equal(0, Read.CompareTo(Converted))
        ' Changing only the part number must make CompareTo report a difference, so the comparison
        ' covers that field.
        Read.PartNumber = "4567"
        Assert.True(Read.CompareTo(Converted) <> 0)
        ' Parsing the full hex string must reproduce it exactly.
        Assert.Equal(Read.GetHexStringFull(), AIM128.TryConvertTagHexToAIM128(Read.GetHexStringFull()).GetHexStringFull())

        ' The placard is built from a color code alone; 321 must come back as 321US after the
        ' round trip.
        Dim Placard As New AIMPlacard(321)
        Dim BackPlacard As AIMPlacard = Assert.IsType(Of AIMPlacard)(EPCEncodingFactory.Create(Placard.ProtocolControl, Placard.GetEPCData()))
        Assert.Equal(321US, BackPlacard.ColorCode)
        Assert.Equal(Placard.GetHexStringFull(), AIMPlacard.TryConvertTagHexToAIMPlacard(Placard.GetHexStringFull()).GetHexStringFull())
        ' An EPCglobal tag is no AIM tag.
        Assert.Null(AIM96.TryConvertTagDataToAIM96(&H3000, New UShort() {&H3074, &H257B, &HF719, &H4E40, 0, &H1A85}))
    End Sub

    ''' <summary>A one-shot SOAP endpoint on loopback answering with the given envelope body.</summary>
    Private Shared Function Serve(ByVal Status As Integer, ByVal Body As String, ByRef Url As String, ByVal Seen As StringBuilder) As Threading.Tasks.Task
        ' Each call takes a fresh port, so a listener left over from an earlier call cannot answer
        ' this one.
        Dim Port As Integer = FreePort()
        ' Url goes back to the caller ByRef. The listener prefix below is the parent path, so
        ' HttpListener still matches the full service path.
        Url = "http://127.0.0.1:" & Port & "/GalaxyTRACK/GalaxyTRACKData_mobile"
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/GalaxyTRACK/")
        Listener.Start()
        ' The task serves exactly one request and then stops the listener. Once a caller's wait on
        ' it completes, the reply has gone out and the request text is in Seen.
        Return Threading.Tasks.Task.Run(
            Sub()
                Dim Context = Listener.GetContext()
                ' Records the SOAPAction header followed by the raw request body, so tests can
                ' check both the operation called and the XML the client wrote.
                Seen.Append(Context.Request.Headers("SOAPAction")).Append(New StreamReader(Context.Request.InputStream).ReadToEnd())
                ' Wraps the given body in a SOAP 1.1 envelope. The status code is set separately,
                ' so the same helper serves normal replies and faults.
                Dim Bytes = Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" & Body & "</s:Body></s:Envelope>")
                Context.Response.StatusCode = Status
                Context.Response.ContentType = "text/xml; charset=utf-8"
                ' Setting ContentLength64 before writing sends a fixed-length body instead of a
                ' chunked one.
                Context.Response.ContentLength64 = Bytes.Length
                Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                Context.Response.Close()
                Listener.Stop()
            End Sub)
    End Function

    ''' <summary>The last port FreePort handed out; below the ephemeral range, so no outgoing connection takes it meanwhile.</summary>
    Private Shared LastPort As Integer = 20000 + Process.GetCurrentProcess().Id Mod 10000

    ''' <summary>A loopback port that is free now and that no later call hands out again.</summary>
    Friend Shared Function FreePort() As Integer
        ' Ports are handed out in rising order from LastPort and never again within the process. A
        ' port that cannot be bound raises SocketException, and the loop moves on to the next one.
        ' Example: for process ID 12345, LastPort starts at 20000 + 2345 = 22345, so the first
        ' call returns 22346 if it is free.
        Do
            LastPort += 1
            Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, LastPort)
            Try
                ' Binding and releasing at once only proves the port was free at that moment; the
                ' caller binds it later.
                Probe.Start()
                Probe.Stop()
                Return LastPort
            Catch ex As Sockets.SocketException
            End Try
        Loop
    End Function

    <Fact>
    Public Sub ServiceClientSendsSoapAndReadsTheReplyOrFault()
        Dim Url As String = Nothing, Seen As New StringBuilder()
        ' The server answers 200 with a result holding CurrentTime and IsError in the
        ' data-contract namespace, which the client must deserialize.
        Dim Server = Serve(200, "<LogTagObservationResponse xmlns=""http://tempuri.org/""><LogTagObservationResult xmlns:a=""http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTRACK.AIM""><a:CurrentTime>2030-01-02T03:04:05</a:CurrentTime><a:IsError>false</a:IsError></LogTagObservationResult></LogTagObservationResponse>", Url, Seen)
        Dim Client As New GalaxyTRACKDataClient(GalaxyTRACKDataClient.CreateDefaultBinding(), New ServiceModel.EndpointAddress(Url))
        Dim Reply As StationReply = Client.LogTagObservation(New TagObservation(Date.Now, "4108.0102", "7", 1, 1, TagObservation.ObservationType.Verified))
        ' Waiting on the server task makes sure Seen holds the whole request before it is
        ' inspected.
        Server.Wait(5000)
        ' CurrentTimeSpecified shows the optional element was present and parsed, not just left at
        ' its default.
        Assert.True(Reply.CurrentTimeSpecified)
        Assert.Equal(New Date(2030, 1, 2, 3, 4, 5), Reply.CurrentTime)
        Assert.False(Reply.IsError)
        ' The SOAPAction header must name the contract operation under the tempuri namespace.
        Assert.Contains("http://tempuri.org/IGalaxyTRACKData/LogTagObservation", Seen.ToString())
        ' The tag text must appear as the content of the TagData element in the request body.
        Assert.Contains(">4108.0102</TagData>", Seen.ToString())

        Seen.Clear()
        ' A 500 status with a SOAP Fault body must make the client throw CFFaultException carrying
        ' the faultstring.
        Server = Serve(500, "<s:Fault><faultcode>s:Client</faultcode><faultstring>no such station</faultstring></s:Fault>", Url, Seen)
        ' A new client is needed because Url now names a different port.
        Client = New GalaxyTRACKDataClient(GalaxyTRACKDataClient.CreateDefaultBinding(), New ServiceModel.EndpointAddress(Url))
        Dim Fault = Assert.Throws(Of RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFFaultException)(Function() Client.StationLogOn())
        Server.Wait(5000)
        Assert.Equal("no such station", Fault.FaultMessage)
    End Sub

    <Fact>
    Public Sub WithNoHostReachableLookupsAnswerFromTheLocalCopy()
        ' The host port and the SQL port in the connection string are both fresh ports with
        ' nothing listening, so every host call fails.
        Dim Control As New HostControl("127.0.0.1", FreePort(), "Data Source=127.0.0.1," & FreePort() & ";Initial Catalog=AIM_GalaxyTRACK;User ID=u;Password=p")
        ' Seeds the local SQL Server CE copy of the host tables directly, under the common
        ' app-data path HostControl reports, before the control runs.
        Using Local As New System.Data.SqlServerCe.SqlCeConnection("Data Source=" & Path.Combine(HostControl.GetCommonAppDataPath(), "Data", "HostTables.sdf"))
            Local.Open()
            Dim Cmd = Local.CreateCommand()
            ' This row exists only locally, so finding it through the control proves the lookup
            ' answered from the local copy.
            Cmd.CommandText = "INSERT INTO PartDetail (FromPart, ToPart, Description, ProcessCode, ColorCode, Status) VALUES ('1234', '5678', 'Bumper', 2, 9, 1)"
            Cmd.ExecuteNonQuery()
        End Using
        ' The first pass fails to log on and to copy the host tables; the local copy stays.
        Control.Start()
        ' ShutdownWithWait must report that the control stopped within 10 seconds, even after the
        ' failed log-on and table copy.
        Assert.True(Control.ShutdownWithWait(10000))
        ' FromHost starts True, so the False asserted later must have been written by the lookup.
        Dim Rec As PartDetailRecord = Nothing, FromHost As Boolean = True, Stamp As Date
        ' The lookup goes by ToPart: 5678 finds the seeded row, whose FromPart is 1234.
        Assert.True(Control.GetPartDetailRecordByToPart("5678", Rec, FromHost, Stamp))
        Assert.Equal("1234", Rec.FromPart)
        Assert.False(FromHost)
        ' An unknown ToPart gives False rather than an exception.
        Assert.False(Control.GetPartDetailRecordByToPart("0000", Rec, FromHost, Stamp))
    End Sub
End Class

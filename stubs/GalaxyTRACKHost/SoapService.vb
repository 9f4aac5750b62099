' The stand-in host's web service: SOAP 1.1 at /GalaxyTRACK/GalaxyTRACKData_mobile on 127.0.0.1,
' reading each request with the program's own request classes and answering with its response
' classes. Log-on, log-off, station status and tag observations are appended to the log; the paint
' and colour operations read the database file.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Mono.Data.Sqlite
Imports RenleTro.GalaxyTRACK.AIM

''' <summary>
''' Every failure, including an unknown action or a database error, comes back with faultcode
''' Client, whereas SOAP 1.1 keeps Client for faulty requests and uses Server when a correct request
''' fails while it is processed.
''' </summary>
Public Class SoapService
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const ActionPrefix As String = "http://tempuri.org/IGalaxyTRACKData/"
    Public Const Version As String = "GalaxyTRACKHost 1.0"

    Private ReadOnly mListener As New HttpListener()
    Private ReadOnly mConnectionString As String
    Private ReadOnly mLog As TextWriter

    Public Sub New(ByVal DbFile As String, ByVal Port As Integer, ByVal Log As TextWriter)
        mConnectionString = "Data Source=" & DbFile
        mLog = Log
        mListener.Prefixes.Add("http://127.0.0.1:" & Port & "/GalaxyTRACK/")
    End Sub

    Public Sub Start()
        mListener.Start()
        Dim Acceptor As New Threading.Thread(AddressOf Listen) With {.IsBackground = True, .Name = "SOAP listener"}
        Acceptor.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    Private Sub Listen()
        Try
            Do
                Dim Context As HttpListenerContext = mListener.GetContext()
                Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(Context))
            Loop
        Catch ex As HttpListenerException
            ' Stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Answer(ByVal Context As HttpListenerContext)
        Dim Status As Integer = 200
        Dim Body As String
        Try
            Dim Action As String = If(Context.Request.Headers("SOAPAction"), "").Trim(""""c)
            Dim Operation As String = If(Action.StartsWith(ActionPrefix), Action.Substring(ActionPrefix.Length), Action)
            Dim Envelope As New XmlDocument()
            Envelope.Load(Context.Request.InputStream)
            Dim Ns As New XmlNamespaceManager(Envelope.NameTable)
            Ns.AddNamespace("s", SoapNs)
            Dim RequestElement As XmlNode = Envelope.SelectSingleNode("/s:Envelope/s:Body/*", Ns)
            Body = Perform(Operation, RequestElement)
        Catch ex As Exception
            Status = 500
            Body = "<s:Fault><faultcode>s:Client</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></s:Fault>"
        End Try
        Dim Bytes As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><s:Envelope xmlns:s=""" & SoapNs & """><s:Body>" & Body & "</s:Body></s:Envelope>")
        Context.Response.StatusCode = Status
        Context.Response.ContentType = "text/xml; charset=utf-8"
        Context.Response.ContentLength64 = Bytes.Length
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Context.Response.Close()
    End Sub

    ''' <summary>Reads the request with its own class, performs the operation and returns the response's XML.</summary>
    Private Function Perform(ByVal Operation As String, ByVal RequestElement As XmlNode) As String
        Dim RequestType As Type = GetType(HostMessage).Assembly.GetType("RenleTro.GalaxyTRACK.AIM." & Operation & "Request")
        If RequestType Is Nothing OrElse RequestElement Is Nothing Then Throw New InvalidOperationException("Unknown action: " & Operation)
        Dim Request As Object = New XmlSerializer(RequestType, {GetType(HostMessage)}).Deserialize(New XmlNodeReader(RequestElement))
        Dim Response As Object
        Select Case Operation
            Case "StationLogOn", "StationLogOff"
                Response = Reply(Operation, Operation)
            Case "SetStationStatus"
                Dim R As SetStationStatusRequest = DirectCast(Request, SetStationStatusRequest)
                Response = Reply(Operation, String.Format("SetStationStatus UpTime={0} IsEnabled={1} IsRunning={2} ReaderOnLine={3}", R.UpTime, R.IsEnabled, R.IsRunning, R.ReaderOnLine))
            Case "LogTagObservation"
                Dim Obs As TagObservation = DirectCast(Request, LogTagObservationRequest).TagObs
                Response = Reply(Operation, String.Format("LogTagObservation Type={0} Tag={1} Station={2} Time={3:s}", Obs.Type, Obs.TagData, Obs.StationId, Obs.ObservationTime))
            Case "GetVersion"
                Response = New GetVersionResponse() With {.GetVersionResult = Version}
            Case "GetPaintRecordbyRoutedPart"
                Dim R As GetPaintRecordbyRoutedPartRequest = DirectCast(Request, GetPaintRecordbyRoutedPartRequest)
                Response = New GetPaintRecordbyRoutedPartResponse() With {.GetPaintRecordbyRoutedPartResult = PaintRecords("PartNbrRouting = @A AND ColorCode = @B", R.PartNbrRouting, R.ColorCode).FirstOrDefault()}
            Case "GetPaintRecordbyPaintedPartColorCode"
                Dim R As GetPaintRecordbyPaintedPartColorCodeRequest = DirectCast(Request, GetPaintRecordbyPaintedPartColorCodeRequest)
                Response = New GetPaintRecordbyPaintedPartColorCodeResponse() With {.GetPaintRecordbyPaintedPartColorCodeResult = PaintRecords("PartNbrPainted = @A AND ColorCode = @B", R.PartNbrPainted, R.ColorCode).FirstOrDefault()}
            Case "GetPaintRecordbyPaintedPart"
                Dim R As GetPaintRecordbyPaintedPartRequest = DirectCast(Request, GetPaintRecordbyPaintedPartRequest)
                Response = New GetPaintRecordbyPaintedPartResponse() With {.GetPaintRecordbyPaintedPartResult = PaintRecords("PartNbrPainted = @A", R.PartNbrPainted, 0).FirstOrDefault()}
            Case "GetPaintTable"
                Response = New GetPaintTableResponse() With {.GetPaintTableResult = PaintRecords("1 = 1", 0, 0).ToArray()}
            Case "GetColorsRecord"
                Response = New GetColorsRecordResponse() With {.GetColorsRecordResult = ColorRecords("ColorCode = @A", DirectCast(Request, GetColorsRecordRequest).ColorCode).FirstOrDefault()}
            Case "GetColorsTable"
                Response = New GetColorsTableResponse() With {.GetColorsTableResult = ColorRecords("1 = 1", 0).ToArray()}
            Case Else
                Throw New InvalidOperationException("Unknown action: " & Operation)
        End Select
        Dim Xml As New StringBuilder()
        Using Writer As XmlWriter = XmlWriter.Create(Xml, New XmlWriterSettings() With {.OmitXmlDeclaration = True})
            Dim Names As New XmlSerializerNamespaces()
            Names.Add("", "http://tempuri.org/")
            Call New XmlSerializer(Response.GetType(), {GetType(HostMessage)}).Serialize(Writer, Response, Names)
        End Using
        Return Xml.ToString()
    End Function

    ''' <summary>Logs the station's message and answers it with the host's clock.</summary>
    Private Function Reply(ByVal Operation As String, ByVal LogLine As String) As Object
        SyncLock mLog
            mLog.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1}", Date.Now, LogLine)
            mLog.Flush()
        End SyncLock
        Dim Station As New StationReply() With {.CurrentTime = Date.Now, .CurrentTimeSpecified = True, .IsError = False}
        Dim Response As Object = Activator.CreateInstance(GetType(HostMessage).Assembly.GetType("RenleTro.GalaxyTRACK.AIM." & Operation & "Response"))
        Response.GetType().GetField(Operation & "Result").SetValue(Response, Station)
        Return Response
    End Function

    Private Function Query(ByVal Sql As String, ByVal A As Integer, ByVal B As Integer) As List(Of Object())
        Dim Rows As New List(Of Object())
        Using Db As New SqliteConnection(mConnectionString), Cmd As New SqliteCommand(Sql, Db)
            Db.Open()
            Cmd.Parameters.Add(New SqliteParameter("@A", A))
            Cmd.Parameters.Add(New SqliteParameter("@B", B))
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Dim Values(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Values)
                    Rows.Add(Values)
                End While
            End Using
        End Using
        Return Rows
    End Function

    Private Function PaintRecords(ByVal Where As String, ByVal A As Integer, ByVal B As Integer) As List(Of PaintedMasterRecord)
        Return Query("SELECT ColorCode, PartNbrPainted, PartNbrRouting, RecordId, Status FROM PaintedMaster WHERE " & Where, A, B).Select(
            Function(r) New PaintedMasterRecord() With {.ColorCode = CInt(r(0)), .ColorCodeSpecified = True, .PartNbrPainted = CInt(r(1)), .PartNbrPaintedSpecified = True,
                .PartNbrRouting = CInt(r(2)), .PartNbrRoutingSpecified = True, .RecordId = CInt(r(3)), .RecordIdSpecified = True, .Status = CInt(r(4)), .StatusSpecified = True}).ToList()
    End Function

    Private Function ColorRecords(ByVal Where As String, ByVal A As Integer) As List(Of ColorsRecord)
        Return Query("SELECT ColorCode, ColorDesc, ColorShortDesc FROM Colors WHERE " & Where, A, 0).Select(
            Function(r) New ColorsRecord() With {.ColorCode = CInt(r(0)), .ColorDesc = TryCast(r(1), String), .ColorShortDesc = TryCast(r(2), String)}).ToList()
    End Function
End Class

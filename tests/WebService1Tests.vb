' The service's jobs: the web methods called over HTTP with SOAP 1.1 as the meters call them, on the
' service that run.sh starts, and the demand-response lookup inside an ASP.NET application for src.
Public Class WebService1Tests

    Const ServiceUrl As String = "http://127.0.0.1:8080/WEBSERVICE.asmx"
    ''' <summary>
    ''' The log path is absolute from the file system root, so the tests read the same file the
    ''' running service writes, wherever the test binaries are.
    ''' </summary>
    Const LogFile As String = "/Log_Details/XMLLogFile.txt"
    ReadOnly Service As XNamespace = "http://www.meterservice.example/"
    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    Private Function CallService(ByVal method As String, ByVal ParamArray arguments As XElement()) As String
        Dim envelope As New XElement(Soap + "Envelope", New XElement(Soap + "Body", New XElement(Service + method, arguments)))
        Using client As New WebClient
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            client.Headers("SOAPAction") = """" & Service.NamespaceName & method & """"
            ' Single throws unless the reply holds exactly one <method>Result element, so a SOAP
            ' fault or an unexpected reply fails the test instead of returning an empty answer.
            Return XElement.Parse(client.UploadString(ServiceUrl, envelope.ToString())).Descendants(Service + (method & "Result")).Single().Value
        End Using
    End Function

    Private Function ReportData(ByVal report As String) As String
        Return CallService("ReportData", New XElement(Service + "strReport", report))
    End Function

    ' Runs a job and returns what it added to the service's log.
    Private Function LogOf(ByVal job As Action) As String
        ' The folder is created so the length check works on a fresh machine; if the file is
        ' missing, start is 0 and the whole file is read afterwards.
        Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
        Dim start As Long = If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0)
        job()
        ' FileShare.ReadWrite lets the service keep the log open for writing. For example, if the
        ' log was 1200 bytes before the job and the job appended 300, only those 300 bytes are
        ' returned.
        Using log As New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            log.Position = start
            Return New StreamReader(log).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub HelloWorldAnswers()
        Assert.Equal("Hello There!!!", CallService("HelloWorld"))
    End Sub

    <Fact>
    Public Sub Hello1Answers()
        Assert.Equal("Hello 1 !!!", CallService("Hello1"))
    End Sub

    <Fact>
    Public Sub ReportDataLogsReportsAndAnswersRelayCommands()
        Dim answer As String = Nothing
        ' The two empty REC elements are what the expected LP_RECS: 2 counts; this report uses ID
        ' rather than METER_ID.
        Dim log As String = LogOf(Sub() answer = ReportData(<REPORT><DATA><ID>M-17</ID><MODEL>MCMP</MODEL><MAC>00:0A:01</MAC><IP>192.0.2.7</IP><VER>3</VER><REC/><REC/></DATA></REPORT>.ToString()))
        Assert.Equal("<DS>01</DS>", answer)
        Assert.Contains("Rx_Hello: <REPORT>", log)
        Assert.Contains(" SUCCESS: MeterID: M-17 | MODEL: MCMP | MAC: 00:0A:01 | IP: 192.0.2.7 | VER: 3 | LP_RECS: 2", log)

        ' Both R1 values are sent for the same meter: 2 must give relay command 33 and a DR START
        ' line, and 1 must give 01 and a DR END line.
        For Each relay In {"2", "1"}
            log = LogOf(Sub() answer = ReportData(<REPORT><DATA><METER_ID>W-5</METER_ID><MODEL>WEM-IO</MODEL><MAC>00:0A:02</MAC><IP>192.0.2.8</IP><VER>1</VER><R1><%= relay %></R1><ZONE_ID>Z-9</ZONE_ID><REC/></DATA></REPORT>.ToString()))
            If relay = "2" Then
                Assert.Equal("<RC>33</RC><DS>01</DS>", answer)
                Assert.Contains("DR Event START! Turning ON Relay(s) in ZONE ID: Z-9 For MAC: 00:0A:02", log)
            Else
                Assert.Equal("<RC>01</RC><DS>01</DS>", answer)
                Assert.Contains("DR Event END! Turning OFF Relay(s) in ZONE ID: Z-9 For MAC: 00:0A:02", log)
            End If
        Next
    End Sub

    <Fact>
    Public Sub ReportDataRefusesEmptyReportsAndLogsFaultyOnes()
        ' An empty report is refused outright, and its log is not checked.
        Assert.Equal("Data NOT saved.", ReportData(""))

        ' This report has neither MI nor REC and must be logged as MI = 0; the next one adds an
        ' empty MI, which moves the failure to RECS = 0.
        Dim log As String = LogOf(Sub() ReportData(<REPORT><DATA><METER_ID>W-6</METER_ID><MODEL>WEM-IO</MODEL><MAC>00:0A:03</MAC><IP>192.0.2.9</IP></DATA></REPORT>.ToString()))
        Assert.Contains(" FAIL: MI = 0 WEM-IO | MAC: 00:0A:03 | IP: 192.0.2.9", log)
        log = LogOf(Sub() ReportData(<REPORT><DATA><MODEL>WEM-IO</MODEL><MAC>00:0A:03</MAC><IP>192.0.2.9</IP><MI/></DATA></REPORT>.ToString()))
        Assert.Contains(" FAIL: RECS = 0 WEM-IO", log)

        Dim answer As String = Nothing
        ' Text that is not XML is still answered with the normal reply, and the log records the
        ' raw text after the parse error.
        log = LogOf(Sub() answer = ReportData("not a report"))
        Assert.Equal("<DS>01</DS>", answer)
        Assert.Contains(" ERROR Parsing XML: not a report", log)
    End Sub

    <Fact>
    Public Sub CatchDateParsesDatesAndFallsBackTo1900()
        ' catchDate is called on a plain instance without HTTP; the first case checks that
        ' surrounding spaces are accepted, the second that unparsable text gives 1 January 1900.
        Dim service As New WebService1
        Assert.Equal(New DateTime(2026, 12, 15, 8, 30, 0), service.catchDate(" 2026-12-15 08:30 "))
        Assert.Equal(New DateTime(1900, 1, 1), service.catchDate("not a date"))
    End Sub

    ' Runs in the ASP.NET application domain for src, which loads it from src/bin.
    Public Class ApplicationForSrc
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Because this runs inside the application domain for src, ConfigurationManager reads that
        ''' application's configuration rather than the test runner's.
        ''' </summary>
        Public Function ConnectionString() As String
            Return Configuration.ConfigurationManager.ConnectionStrings("DRConnectionString").ConnectionString
        End Function

        Public Function ProcessDemandResponse(ByVal report As String) As String
            ' This gives the web method a current HttpContext, as it would have during a real
            ' request; the StringWriter collects any response output, which is never read.
            HttpContext.Current = New HttpContext(New SimpleWorkerRequest("WEBSERVICE.asmx", "", New StringWriter))
            Return New WebService1().fnc_Process_SOAP_DR_ONLY(report)
        End Function
    End Class

    <Fact>
    Public Sub DemandResponseLookupEngagesRelaysOfEnrolledMetersInTheirZonesEvents()
        ' src is taken to be four folders above the test binaries' folder.
        Dim src As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src"))
        Dim testAssembly As String = GetType(ApplicationForSrc).Assembly.Location
        ' The application domain loads ApplicationForSrc from src/bin, so the test assembly is
        ' copied there first; True overwrites a copy from an earlier run.
        File.Copy(testAssembly, Path.Combine(src, "bin", Path.GetFileName(testAssembly)), True)
        ' The result is a proxy into the other application domain, which is why ApplicationForSrc
        ' inherits MarshalByRefObject.
        Dim app = CType(ApplicationHost.CreateApplicationHost(GetType(ApplicationForSrc), "/", src), ApplicationForSrc)

        ' Eight hex characters of a new GUID make the MACs and the zone unique to this run, so
        ' rows left in the database by earlier runs cannot match.
        Dim run As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using connection As New SqlConnection(app.ConnectionString())
            connection.Open()
            ' The three meters are enrolled with relay 1 set, enrolled with relay 1 clear, and not
            ' enrolled; relay 2 is stored as True for all of them.
            For Each meter In {({"on-" & run, True, True}), ({"off-" & run, True, False}), ({"out-" & run, False, True})}
                Dim insert As New SqlCommand("INSERT INTO tbMeters (MAC, IsDR_Enrolled, DR_EngagementRelay1Setting, DR_EngagementRelay2Setting) VALUES (@MAC, @Enrolled, @Relay1, @Relay2)", connection)
                insert.Parameters.AddWithValue("@MAC", meter(0))
                insert.Parameters.AddWithValue("@Enrolled", meter(1))
                insert.Parameters.AddWithValue("@Relay1", meter(2))
                insert.Parameters.AddWithValue("@Relay2", True)
                insert.ExecuteNonQuery()
            Next
            ' The event runs from an hour before to an hour after now, so it is active when the
            ' reports below are processed.
            Dim insertEvent As New SqlCommand("INSERT INTO tbDREvents (Zone_ID, DR_Start_DateTime, DR_End_DateTime, ComeBackTime, ReportingTimeOut, ModuleEngagement) VALUES (@Zone_ID, @Start, @End, 5, 10, 1)", connection)
            insertEvent.Parameters.AddWithValue("@Zone_ID", "zone-" & run)
            insertEvent.Parameters.AddWithValue("@Start", DateTime.Now.AddHours(-1))
            insertEvent.Parameters.AddWithValue("@End", DateTime.Now.AddHours(1))
            insertEvent.ExecuteNonQuery()
        End Using

        Dim answer As String = Nothing
        ' The enrolled meter with both relays set, reporting in the event's zone, must log engage
        ' value 8 and a DR START line for that zone.
        Dim log As String = LogOf(Sub() answer = app.ProcessDemandResponse(<REPORT><DATA><METER_ID>W-7</METER_ID><MODEL>WEM-IO</MODEL><MAC><%= "on-" & run %></MAC><IP>192.0.2.10</IP><VER>1</VER><R1>2</R1><R2>2</R2><ZONE_ID><%= "zone-" & run %></ZONE_ID><REC/></DATA></REPORT>.ToString()))
        Assert.StartsWith(" SUCCESS: MeterID: W-7 | MODEL: WEM-IO", answer)
        Assert.Contains("Engage Relay Val: 8", log)
        Assert.Contains("DR Event START! Turning ON Relay(s) in ZONE ID: zone-" & run, log)

        ' A zone with no event must log the DR OVER line that turns the relays off.
        log = LogOf(Sub() app.ProcessDemandResponse(<REPORT><DATA><METER_ID>W-8</METER_ID><MODEL>WEM-IO</MODEL><MAC><%= "off-" & run %></MAC><IP>192.0.2.11</IP><VER>1</VER><R1>1</R1><R2>2</R2><ZONE_ID>quiet-zone</ZONE_ID><REC/></DATA></REPORT>.ToString()))
        Assert.Contains("DR Event OVER! Turning OFF Relays in ZONE ID: quiet-zone", log)

        log = LogOf(Sub() answer = app.ProcessDemandResponse(<REPORT><DATA><METER_ID>W-9</METER_ID><MODEL>WEM-IO</MODEL><MAC><%= "out-" & run %></MAC><IP>192.0.2.12</IP><VER>1</VER><R1>2</R1><R2>2</R2><ZONE_ID><%= "zone-" & run %></ZONE_ID><REC/></DATA></REPORT>.ToString()))
        Assert.StartsWith(" SUCCESS: MeterID: W-9", answer)
        ' For the meter that is not enrolled, no Found: line may appear in the log.
        Assert.DoesNotContain("Found:", log)

        ' While another request holds both log files, the lines are lost but the report is still processed.
        Using held As New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.None), heldErrors As New FileStream("/Log_Details/ErrorLogFile.txt", FileMode.OpenOrCreate, FileAccess.Read, FileShare.None)
            answer = app.ProcessDemandResponse(<REPORT><DATA><METER_ID>W-10</METER_ID><MODEL>WEM-IO</MODEL><MAC><%= "on-" & run %></MAC><IP>192.0.2.13</IP><VER>1</VER><R1>2</R1><R2>2</R2><ZONE_ID><%= "zone-" & run %></ZONE_ID><REC/></DATA></REPORT>.ToString())
        End Using
        Assert.StartsWith(" SUCCESS: MeterID: W-10", answer)
    End Sub

End Class

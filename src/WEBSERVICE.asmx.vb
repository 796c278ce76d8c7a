Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Threading
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' An ASMX SOAP service that takes an XML report string from a device, writes each step to a text
''' log under ~/Log_Details, and answers with a short tag string. ReportData validates and logs the
''' request, then calls fnc_Process_SOAP, which parses the DATA element, builds a status message
''' and, for the WEM-IO model, appends a relay code to the instance field _wio_DR_Response.
''' ReportData must read that field only after the parse call has run, and then adds the DS tag.
''' fnc_Process_SOAP_DR_ONLY fills the same field from database enrollment and event rows, and every
''' logging path goes through WriteLog.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://www.meterservice.example/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class WebService1
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Instance state written by fnc_Process_SOAP_DR_ONLY: _cb and _to hold the CB and TO values
    ''' taken from the XML, and _wio is set True when the WEM-IO branch runs.
    ''' </summary>
    Dim _cb As Integer = 0
    Dim _to As Integer = 0
    Dim _wio As Boolean = False
    ''' <summary>
    ''' Reply fragment built up by the processing functions, which only append to it. ReportData
    ''' reads it after processing, so its starting value of "" is what an unmatched model returns
    ''' before the DS tag.
    ''' </summary>
    Dim _wio_DR_Response As String = ""

    ''' <summary>
    ''' Must run before any WriteLog call, because File.AppendText and CreateText do not create
    ''' missing folders.
    ''' </summary>
    Private Sub sub_Directory_Check_And_Create()
        If System.IO.Directory.Exists(Server.MapPath("~\Log_Details")) = False Then
            Directory.CreateDirectory(Server.MapPath("~\Log_Details"))
        End If
    End Sub

    ''' <summary>
    ''' Logs the target server and database, opens a connection from the DRConnectionString setting,
    ''' and returns True after closing it if the state is Open.
    ''' </summary>
    Private Function fnc_CheckDB_Connection() As Boolean

        Dim Conn_Str As String = fnc_Get_DemandResponse_DBConnectionString("DRConnectionString")
        Dim SQLConn = New SqlConnection(Conn_Str)
        WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Conn str: " & SQLConn.DataSource & "/" & SQLConn.Database)

        SQLConn.Open()

        If SQLConn.State = ConnectionState.Open Then
            SQLConn.Close()
            Return True
        Else
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Conn Open Failed! " & Str(SQLConn.State))

            Return False
        End If


    End Function

    ''' <summary>
    ''' Looks up a named entry in the configuration connectionStrings section. An unknown name gives
    ''' Nothing from the collection, so reading ConnectionString then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private Function fnc_Get_DemandResponse_DBConnectionString(ByVal DBConnectionString As String) As String
        Return System.Configuration.ConfigurationManager.ConnectionStrings(DBConnectionString).ConnectionString
    End Function

    ''' <summary>
    ''' Runs sqlString through a data adapter and returns the filled table. A SqlException is logged
    ''' with its message and rethrown to the caller.
    ''' </summary>
    Private Function fnc_Get_DR_DataTable(ByVal sqlString As String) As DataTable
        Dim dt As New DataTable
        Dim Conn_Str As String = fnc_Get_DemandResponse_DBConnectionString("DRConnectionString")
        Dim SQLConn = New SqlConnection(Conn_Str)
        Dim DA As New SqlDataAdapter(sqlString, SQLConn)
        Try

            DA.Fill(dt)
        Catch ex As SqlException
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "SQL Error!!! " & ex.Message)
            Throw
        Finally
            SQLConn.Close()
        End Try


        Return dt
    End Function

    <WebMethod()>
    Public Function HelloWorld() As String
        Return "Hello There!!!"
    End Function

    <WebMethod()>
    Public Function Hello1() As String
        Return "Hello 1 !!!"
    End Function

    <WebMethod()> _
    Public Function ReportData(ByVal strReport As String) As String

        sub_Directory_Check_And_Create()

        ' The caller's address, host name and request URL are logged with the receive time so each
        ' report can be traced to its sender.
        Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
        Dim ipHostName As String = HttpContext.Current.Request.UserHostName
        Dim ipHostURL As String = HttpContext.Current.Request.Url.AbsoluteUri

        WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Rx_Time: " & DateTime.Now & " | Host IP: " & ipAddress & " | Host Name: " & ipHostName & " | Host Url: " & ipHostURL)


        ' Len returns 0 for both Nothing and "", so a missing or empty report gets the not-saved
        ' reply and no parsing is attempted.
        If Len(strReport) = 0 Then
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Log: strReport is BLANK!!!")
            Return "Data NOT saved."
        Else
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Rx_Hello: " & strReport)
            ' The processing call sits inside this log argument, so it runs here and fills
            ' _wio_DR_Response before the next line reads it.
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Log Check: " & fnc_Process_SOAP(strReport))

            ' For example, a WEM-IO report with R1 = 2 produces "<RC>33</RC><DS>01</DS>", while
            ' other models reply with only "<DS>01</DS>".
            Dim wio_DR_Response_full As String = _wio_DR_Response & "<DS>01</DS>"


            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "SENT: " & DateTime.Now & " | " & wio_DR_Response_full)
            Return wio_DR_Response_full
        End If


    End Function

    ''' <summary>
    ''' Appends a block made of a dashed separator, a timestamp, the message and a blank line,
    ''' creating the file when it does not exist. The text is also echoed to the console.
    ''' </summary>
    Private Sub WriteLog(ByVal filename As String, ByVal message As String)
        Dim sw As StreamWriter

        Try
            If (System.IO.File.Exists(filename)) Then
                sw = System.IO.File.AppendText(filename)
                sw.WriteLine("-------------------")
                sw.WriteLine("Date :" & DateTime.Now)
                sw.WriteLine(message)
                sw.WriteLine()
            Else
                sw = System.IO.File.CreateText(filename)
                sw.WriteLine("-------------------")
                sw.WriteLine("Date :" & DateTime.Now)
                sw.WriteLine(message)
                sw.WriteLine()
            End If
            Console.WriteLine(message)
            sw.Close()
        Catch ex As Exception
            ' On any write failure the error goes to ErrorLogFile.txt. The filename check stops
            ' recursion if writing the error log itself fails.
            If filename <> Server.MapPath("~\Log_Details\ErrorLogFile.txt") Then
                WriteLog(Server.MapPath("~\Log_Details\ErrorLogFile.txt"), "Error Log: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Trims and parses the text as a date. Any failure, including Nothing input where Trim throws,
    ''' returns midnight on 1 January 1900 as a sentinel.
    ''' </summary>
    Public Function catchDate(ByVal dateVal As String) As DateTime
        Try
            Return DateTime.Parse(dateVal.Trim)
        Catch ex As Exception
            Return DateTime.Parse("1/1/1900 00:00")
        End Try
    End Function

    ''' <summary>
    ''' Parses the report and returns a one-line status text for the log; it does not write to the
    ''' database.
    ''' </summary>
    Public Function fnc_Process_SOAP(ByVal xmldatastring As String) As String

        Dim X_DATA As XElement
        Dim Err_Msg As String
        Dim LP_CNT As Integer
        Dim MI_CNT As Integer
        Dim x As XElement

        Try
            ' On malformed XML the raw input is logged, the thread waits one second, and control
            ' jumps to the label that returns the parse-error message.
            x = XElement.Parse(xmldatastring)
        Catch ex As Exception
            Err_Msg = " ERROR! in XML Parse: "
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), " ERROR Parsing XML: " & xmldatastring)
            System.Threading.Thread.Sleep(1000)
            GoTo Skip_fnc_Process_SOAP
        End Try

        ' A report without a DATA child leaves X_DATA as Nothing, and the next line then throws a
        ' NullReferenceException to the caller.
        X_DATA = x.Element("DATA")
        LP_CNT = X_DATA.Elements("REC").Count
        MI_CNT = X_DATA.Elements("MI").Count

        WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Rec Count: " & LP_CNT)

        ' With no REC elements the result is a FAIL message, and it states whether MI elements
        ' were missing as well.
        If LP_CNT = 0 Then
            If MI_CNT = 0 Then
                Err_Msg = " FAIL: MI = 0 " & X_DATA.Element("MODEL").Value & " | MAC: " & X_DATA.Element("MAC").Value & " | IP: " & X_DATA.Element("IP").Value
            Else
                Err_Msg = " FAIL: RECS = 0 " & X_DATA.Element("MODEL").Value & " | MAC: " & X_DATA.Element("MAC").Value & " | IP: " & X_DATA.Element("IP").Value
            End If
        Else
            ' The MCMP model reports its identifier in ID, while the other models use METER_ID.
            If X_DATA.Element("MODEL").Value = "MCMP" Then

                Err_Msg = " SUCCESS: MeterID: " & X_DATA.Element("ID").Value & " | MODEL: " & X_DATA.Element("MODEL").Value & " | MAC: " & X_DATA.Element("MAC").Value & " | IP: " & X_DATA.Element("IP").Value & " | VER: " & X_DATA.Element("VER").Value & " | LP_RECS: " & Convert.ToString(LP_CNT)
            ElseIf X_DATA.Element("MODEL").Value = "WEM-IO" Then

                ' The element text is compared numerically with 2 under late conversion. A value
                ' of 2 appends RC 33, and any other number appends RC 01.
                If X_DATA.Element("R1").Value = 2 Then
                    _wio_DR_Response = _wio_DR_Response + "<RC>33</RC>"


                    WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "DR Event START! Turning ON Relay(s) in ZONE ID: " & X_DATA.<ZONE_ID>.Value & " For MAC: " & X_DATA.Element("MAC").Value)
                Else
                    _wio_DR_Response = _wio_DR_Response + "<RC>01</RC>"


                    WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "DR Event END! Turning OFF Relay(s) in ZONE ID: " & X_DATA.<ZONE_ID>.Value & " For MAC: " & X_DATA.Element("MAC").Value)
                End If

                Err_Msg = " SUCCESS: MeterID: " & X_DATA.Element("METER_ID").Value & " | MODEL: " & X_DATA.Element("MODEL").Value & " | MAC: " & X_DATA.Element("MAC").Value & " | IP: " & X_DATA.Element("IP").Value & " | VER: " & X_DATA.Element("VER").Value & " | LP_RECS: " & Convert.ToString(LP_CNT)

            Else
                Err_Msg = " SUCCESS: MeterID: " & X_DATA.Element("METER_ID").Value & " | MODEL: " & X_DATA.Element("MODEL").Value & " | MAC: " & X_DATA.Element("MAC").Value & " | IP: " & X_DATA.Element("IP").Value & " | VER: " & X_DATA.Element("VER").Value & " | LP_RECS: " & Convert.ToString(LP_CNT)
            End If
        End If

' Reached either normally or from the parse-failure jump; in both cases Err_Msg has been set.
Skip_fnc_Process_SOAP:
        Return (Err_Msg)

    End Function

    ''' <summary>
    ''' Parses the report and, for WEM-IO devices, builds relay instructions from the MAC's
    ''' enrollment row and the zone's demand-response event rows, appending RC, CB, TO and ME tags
    ''' to _wio_DR_Response.
    ''' </summary>
    Public Function fnc_Process_SOAP_DR_ONLY(ByVal xmldatastring As String) As String


        Dim X_DATA As XElement
        Dim Err_Msg As String
        Dim LP_CNT As Integer
        Dim x As XElement

        Try
            x = XElement.Parse(xmldatastring)
        Catch ex As Exception
            Err_Msg = " ERROR! in XML Parse: "
            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), " ERROR Parsing XML: " & xmldatastring)
            System.Threading.Thread.Sleep(1000)
            GoTo Skip_fnc_Process_SOAP_DR_ONLY
        End Try

        X_DATA = x.Element("DATA")
        LP_CNT = X_DATA.Elements("REC").Count


        ' Other models skip every database step but still get the success message built from the
        ' XML fields.
        If X_DATA.<MODEL>.Value = "WEM-IO" Then

            _wio = True


            ' The CB and TO element strings are converted to Integer on assignment, so non-numeric
            ' text throws.
            _cb = X_DATA.<CB>.Value
            _to = X_DATA.<TO>.Value
            Dim Zone_ID_String As String = X_DATA.<ZONE_ID>.Value


            Dim Conn_Str As String = fnc_Get_DemandResponse_DBConnectionString("DRConnectionString")
            Dim SQLConn = New SqlConnection(Conn_Str)

            Dim ReadCheckDREnrollCmd As System.Data.SqlClient.SqlCommand
            ReadCheckDREnrollCmd = New SqlCommand("SELECT * from tbMeters where MAC=@MAC", SQLConn)
            ReadCheckDREnrollCmd.Parameters.AddWithValue("@MAC", X_DATA.Element("MAC").Value)

            Dim ReadDRCmd As System.Data.SqlClient.SqlCommand
            Dim ReadCheckDREnrollDR As SqlDataReader = Nothing
            Dim ReadDREventDR As SqlDataReader = Nothing

            Dim DR_Engage_Relay1_Val As Boolean = False
            Dim DR_Engage_Relay2_Val As Boolean = False
            Dim ISDR_Enrollment_Val As Boolean = False

            ' A single connection serves both the enrollment reader and the event reader. The
            ' first reader is closed in its Finally block before the second command runs.
            SQLConn.Open()

            Try

                ReadCheckDREnrollDR = ReadCheckDREnrollCmd.ExecuteReader()

                ' Each row matching the MAC overwrites the flags, so with duplicate rows the last
                ' row read decides. A null IsDR_Enrolled keeps the previous value, which starts as
                ' False.
                While (ReadCheckDREnrollDR.Read())

                    If Not ReadCheckDREnrollDR.Item("IsDR_Enrolled").Equals(DBNull.Value) Then
                        ISDR_Enrollment_Val = ReadCheckDREnrollDR.Item("IsDR_Enrolled")
                    End If

                    If ISDR_Enrollment_Val = True Then

                        If Not ReadCheckDREnrollDR.Item("DR_EngagementRelay1Setting").Equals(DBNull.Value) Then
                            DR_Engage_Relay1_Val = ReadCheckDREnrollDR.Item("DR_EngagementRelay1Setting")
                        Else
                            DR_Engage_Relay1_Val = False
                        End If

                        If Not ReadCheckDREnrollDR.Item("DR_EngagementRelay2Setting").Equals(DBNull.Value) Then
                            DR_Engage_Relay2_Val = ReadCheckDREnrollDR.Item("DR_EngagementRelay2Setting")
                        Else
                            DR_Engage_Relay2_Val = False
                        End If
                    End If

                End While

            Catch ex As Exception
                ' A failure is rethrown with the MAC added in front of the message, after the
                ' connection is closed.
                SQLConn.Close()
                Throw New Exception("IsDREnrolledLookUp: " + X_DATA.Element("MAC").Value + " : " + ex.Message)
            Finally
                If Not ReadCheckDREnrollDR Is Nothing Then
                    ReadCheckDREnrollDR.Close()
                End If
            End Try


            ' A device that is not enrolled gets the all-zero block RC/CB/TO/ME from the Else
            ' branch and no event lookup.
            If ISDR_Enrollment_Val = True Then

                Dim relay1State As Boolean = False
                Dim relay2State As Boolean = False
                Dim openRelay_Count As Integer = 0
                Dim relay_Val As Integer = 0
                Dim comebacktimeVal As Integer = 0
                Dim modeengageVal As Integer = 0
                Dim toVal As Integer = 0

                ' The device reports 2 for an off relay, so relayNState is True for any other
                ' value.
                If X_DATA.Element("R1").Value = 2 Then
                    relay1State = False
                Else
                    relay1State = True
                End If

                If X_DATA.Element("R2").Value = 2 Then
                    relay2State = False
                Else
                    relay2State = True
                End If

                WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "Found: R1 State: " & relay1State.ToString & " | R2 State: " & relay2State.ToString)

                ReadDRCmd = New SqlCommand("SELECT * FROM tbDREvents WHERE Zone_ID =@Zone_ID", SQLConn)
                ReadDRCmd.Parameters.AddWithValue("@Zone_ID", Zone_ID_String)

                WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "SQL: SELECT * FROM tbDREvents WHERE Zone_ID ='" & Zone_ID_String & "' (NOTE: ZONE_ID Received from WEM-IO)")

                Try

                    ReadDREventDR = ReadDRCmd.ExecuteReader()

                    While (ReadDREventDR.Read())
                        ' Rows that lack a start or end time are logged as not in progress and
                        ' otherwise ignored.
                        If Not ReadDREventDR.Item("DR_Start_DateTime").Equals(DBNull.Value) And Not ReadDREventDR.Item("DR_End_DateTime").Equals(DBNull.Value) Then

                            ' The window is inclusive at both ends. Each in-window row adds a full
                            ' RC/CB/TO/ME group, so overlapping events yield several groups.
                            If DateTime.Now >= ReadDREventDR.Item("DR_Start_DateTime") And DateTime.Now <= ReadDREventDR.Item("DR_End_DateTime") Then

                                openRelay_Count = openRelay_Count + 1

                                ' The two engagement flags map to 1, 6, 7 or 8. For example, relay
                                ' 1 engaged and relay 2 not gives 6, which the Select turns into
                                ' "<RC>30</RC>".
                                If DR_Engage_Relay1_Val = False And DR_Engage_Relay2_Val = False Then
                                    relay_Val = 1
                                ElseIf DR_Engage_Relay1_Val = True And DR_Engage_Relay2_Val = False Then
                                    relay_Val = 6
                                ElseIf DR_Engage_Relay1_Val = False And DR_Engage_Relay2_Val = True Then
                                    relay_Val = 7
                                ElseIf DR_Engage_Relay1_Val = True And DR_Engage_Relay2_Val = True Then
                                    relay_Val = 8
                                End If

                                WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "DR Event IN Progress From: " & ReadDREventDR.Item("DR_Start_DateTime") & " To: " & ReadDREventDR.Item("DR_End_DateTime") & " | Engage Relay Val: " & relay_Val.ToString)

                                ' The turn-on notice is logged only when some relay is engaged and
                                ' at least one relay currently reports off.
                                If relay_Val >= 6 And relay_Val <= 8 Then
                                    If relay1State = False Or relay2State = False Then
                                        'Turn ON Relay(s)
                                        WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "DR Event START! Turning ON Relay(s) in ZONE ID: " & Zone_ID_String & " For MAC: " & X_DATA.Element("MAC").Value)
                                    End If
                                End If

                                Select Case relay_Val
                                    Case 0
                                        _wio_DR_Response = _wio_DR_Response & "<RC>00</RC>"
                                    Case 1
                                        _wio_DR_Response = _wio_DR_Response & "<RC>01</RC>"
                                    Case 2
                                        _wio_DR_Response = _wio_DR_Response & "<RC>10</RC>"
                                    Case 3
                                        _wio_DR_Response = _wio_DR_Response & "<RC>11</RC>"
                                    Case 4
                                        _wio_DR_Response = _wio_DR_Response & "<RC>20</RC>"
                                    Case 5
                                        _wio_DR_Response = _wio_DR_Response & "<RC>21</RC>"
                                    Case 6
                                        _wio_DR_Response = _wio_DR_Response & "<RC>30</RC>"
                                    Case 7
                                        _wio_DR_Response = _wio_DR_Response & "<RC>31</RC>"
                                    Case 8
                                        _wio_DR_Response = _wio_DR_Response & "<RC>33</RC>"
                                    Case Else
                                        _wio_DR_Response = _wio_DR_Response & "<RC>01</RC>"
                                End Select

                                ' A positive ComeBackTime is sent one higher, so 5 becomes
                                ' "<CB>6</CB>", while 0 stays "<CB>0</CB>".
                                comebacktimeVal = ReadDREventDR.Item("ComeBackTime")
                                If comebacktimeVal > 0 Then comebacktimeVal = comebacktimeVal + 1

                                _wio_DR_Response = _wio_DR_Response & "<CB>" & comebacktimeVal.ToString() & "</CB>"

                                toVal = ReadDREventDR.Item("ReportingTimeOut")
                                _wio_DR_Response = _wio_DR_Response & "<TO>" & toVal.ToString() & "</TO>"

                                modeengageVal = ReadDREventDR.Item("ModuleEngagement")
                                _wio_DR_Response = _wio_DR_Response & "<ME>" & modeengageVal.ToString() & "</ME>"

                            End If
                        Else
                            WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "DR Event NOT IN Progress! ZONE ID: " & Zone_ID_String)

                        End If

                    End While

                    ' With no event in its window, a device reporting either relay on is told RC
                    ' 01. When both already report off, the case is only logged.
                    If openRelay_Count = 0 And (relay1State = True Or relay2State = True) Then
                        'Turn OFF Relay(s)
                        WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "DR Event OVER! Turning OFF Relays in ZONE ID: " & Zone_ID_String & " For MAC: " & X_DATA.Element("MAC").Value)

                        _wio_DR_Response = _wio_DR_Response & "<RC>01</RC>"
                    ElseIf openRelay_Count = 0 And (relay1State = False And relay2State = False) Then
                        WriteLog(Server.MapPath("~\Log_Details\XMLLogFile.txt"), "NO DR Event IN Progress for ZONE ID: " & Zone_ID_String)
                    End If

                Catch ex As Exception
                    SQLConn.Close()
                    Throw New Exception("DR_Start_DateTime LookUp: " + X_DATA.Element("MAC").Value + " : " + ex.Message)
                Finally
                    If Not ReadDREventDR Is Nothing Then
                        ReadDREventDR.Close()
                    End If
                End Try

            Else
                _wio_DR_Response = _wio_DR_Response & "<RC>00</RC>" _
                     & "<CB>00</CB>" _
                     & "<TO>00</TO>" _
                     & "<ME>00</ME>"
            End If

            ' Reached only for WEM-IO reports, after both readers have been closed.
            SQLConn.Close()

        End If

        ' The message requires METER_ID, MODEL, MAC, IP and VER elements; a missing one throws a
        ' NullReferenceException here.
        Err_Msg = " SUCCESS: MeterID: " & X_DATA.Element("METER_ID").Value & " | MODEL: " & X_DATA.Element("MODEL").Value & " | MAC: " & X_DATA.Element("MAC").Value & " | IP: " & X_DATA.Element("IP").Value & " | VER: " & X_DATA.Element("VER").Value & " | LP_RECS: " & Convert.ToString(LP_CNT)

Skip_fnc_Process_SOAP_DR_ONLY:

        Return (Err_Msg)

    End Function


End Class

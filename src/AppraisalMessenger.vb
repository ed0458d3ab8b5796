' Runs as a Windows service that, on a repeating timer, finds transactions still waiting for an
' appraisal e-mail, builds an HTML certificate for each one and sends it. OnStart waits, loads the
' polling interval and connection string through SetServiceParams, then starts the timer. Each
' Elapsed tick turns the timer off, reloads those settings, runs sub_ProcessAppraisals and turns
' the timer back on. sub_ProcessAppraisals reads the pending rows and calls fnc_GenerateAppraisal
' for each one. That function fills a page template by replacing placeholders, may add a
' promotion, mails the result and marks the transaction. The class-level ReadConnStr, set in
' SetServiceParams, is the connection string every query uses, and EvLog receives the progress and
' error entries.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Configuration
Imports AppraisalMessenger.Library
Imports System.Threading
Imports System.ComponentModel
Imports System.Diagnostics

''' <summary>
''' Hosted by the service control manager; all work happens on Timer ticks, not in OnStart.
''' </summary>
Public Class AppraisalMessenger
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    ''' <summary>
    ''' Builds EvLog and Timer through InitializeComponent. The timer gets no interval here, so
    ''' SetServiceParams must run before Timer.Start.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Service overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only a managed dispose (disposing = True) releases the designer component container; the
        ' base class is disposed in both cases.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        ' Process entry point. ServiceBase.Run blocks and hands control to the service control
        ' manager, which then calls OnStart and OnStop.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AppraisalMessenger}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    Friend WithEvents Timer As System.Timers.Timer

    ''' <summary>
    ''' The writer for this service's own event log. Log and Source are both set to
    ''' "AppraisalMessenger" in InitializeComponent below, so entries written through it go to that
    ''' log.
    ''' </summary>
    Public WithEvents EvLog As System.Diagnostics.EventLog
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.EvLog = New System.Diagnostics.EventLog
        Me.Timer = New System.Timers.Timer

        CType(Me.EvLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EvLog
        '
        Me.EvLog.Log = "AppraisalMessenger"
        Me.EvLog.EnableRaisingEvents = True
        Me.EvLog.Source = "AppraisalMessenger"
        CType(Me.EvLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region
    ''' <summary>
    ''' The 10-second sleep runs before any setup, and it counts against the time the service
    ''' control manager allows OnStart to finish.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' This method is called when the service is started.

        Threading.Thread.Sleep(10000)
        ' On a failure here the timer is never started, so the service stays running but does no
        ' polling until it is restarted.
        Try

            ' This must come before Timer.Start, because it sets Timer.Interval and the connection
            ' string the first tick will use.
            SetServiceParams()
            Timer.Start()

            EvLog.WriteEntry("Service Started")
        Catch ex As TypeInitializationException
            ' These two catches call the shared EventLog.WriteEntry overload, whose first argument
            ' is taken as the event source name, not as the message; the exception text is the
            ' message.
            EventLog.WriteEntry("AppraisalMessenger OnStart(): Init-Exception", ex.Message, EventLogEntryType.Error)

        Catch ex As Exception
            EventLog.WriteEntry("AppraisalMessenger OnStart(): ", ex.Message, EventLogEntryType.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Stopping the timer prevents new ticks, but a tick already running sub_ProcessAppraisals is
    ''' not interrupted.
    ''' </summary>
    Protected Overrides Sub OnStop()

        EvLog.WriteEntry("Service Stopped")
        Timer.Stop()

    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. Turning Enabled off first keeps
    ''' a slow pass from overlapping the next tick. With a 30-second interval and a 50-second pass,
    ''' the next pass starts 30 seconds after the first one ends.
    ''' </summary>
    Private Sub Timer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer.Elapsed
        Timer.Enabled = False
        ' Reloading the settings each pass lets a changed frequency or connection string take
        ' effect without a restart. The interval is set while the timer is disabled.
        SetServiceParams()

        sub_ProcessAppraisals()

        ' Both calls above catch their own exceptions, so this line is reached after every pass
        ' and polling resumes.
        Timer.Enabled = True

    End Sub

    ''' <summary>
    ''' Reads the polling frequency in seconds and the connection string from application settings.
    ''' Both are kept in class-level state that the other methods read.
    ''' </summary>
    Public Sub SetServiceParams(Optional ByVal IsDemo As Boolean = False)

        Try
            ' A missing or non-numeric TimeFrequency makes CInt throw. The catch then falls back
            ' to 30 seconds and logs a warning.
            iTimerSeconds = CInt(My.Settings.TimeFrequency)
        Catch ex As Exception
            iTimerSeconds = 30
            EvLog.WriteEntry("Error setting Timer frequency.  Frequency has been set to " & iTimerSeconds.ToString.Trim & " sec.", EventLogEntryType.Warning)
        End Try

        ' Converts seconds to the milliseconds Timer.Interval expects: 30 becomes 30000.
        ' System.Timers.Timer rejects an interval of zero or less, so the setting must be a
        ' positive number of seconds.
        Timer.Interval = iTimerSeconds * 1000
        Try
            ' If reading ConnStr fails, ReadConnStr keeps whatever value it had before, and the
            ' failure is only logged.
            ReadConnStr = My.Settings.ConnStr
        Catch ex As Exception
            EvLog.WriteEntry("An Exception has occurred while setting SQLConnection String.  Connection String has NOT been set", EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Runs one polling pass. It fetches candidate rows, decides per row whether to send now, calls
    ''' fnc_GenerateAppraisal, updates lead status where needed and writes one summary entry listing
    ''' the transactions that were sent.
    ''' </summary>
    Public Sub sub_ProcessAppraisals()
        Dim oConn As New _Sql
        Dim ds As New DataSet
        Dim DealerID As String = ""
        Dim OrigDealerCode As String = ""
        Dim Transid As String = ""
        Dim str_ErrMsg As String = ""
        Dim str_Success As String = ""
        Dim createddate As Date
        Dim checkemail As String = ""
        Dim sqlstr As String
        Dim invstatus As Integer
        Dim dtr As DataRow
        Dim sresults As Boolean = True

        Try
            ' The stored procedure is called with the fixed argument 4. Every query in this class
            ' passes 2 * 60 as the third argument to ReturnDataset.
            sqlstr = "stp_Appr_FindRecsForAppraisals 4 "

            ds = oConn.ReturnDataset(sqlstr, ReadConnStr, 2 * 60)

            ' Any conversion failure on a row, such as a null createddate or a non-numeric
            ' invalidstatus, jumps to the outer Catch. The remaining rows of this pass are then
            ' skipped until the next tick.
            For Each dtr In ds.Tables(0).Rows

                ' The per-row flags are reset, so a row that is held back below counts as not
                ' sent.
                invstatus = 0
                sresults = False
                str_ErrMsg = ""

                DealerID = dtr("dealercode").ToString.Trim
                OrigDealerCode = dtr("origdealercode").ToString.Trim
                Transid = dtr("Transid").ToString.Trim
                ' Assigning the field straight to a Date requires createddate to hold a date
                ' value, not DBNull.
                createddate = dtr("createddate")
                checkemail = dtr("checkemail").ToString.Trim
                invstatus = CInt(dtr("invalidstatus"))


                ' InStr does a substring test, so a code is treated as listed when it appears
                ' anywhere in GMDealerSelection. An empty OrigDealerCode also counts as listed, since
                ' InStr returns 1 for an empty search string.
                If InStr(My.Settings.GMDealerSelection, OrigDealerCode) <> 0 Then

                    ' DateDiff in minutes counts minute boundaries crossed. With
                    ' GMDealerSelectionTimeMinutes = 15, a row created at 10:00 is held back at
                    ' 10:10 (10) and sent at 10:20 (20 > 15). Until then sresults stays False and
                    ' the row is simply retried on later ticks.
                    If DateDiff(DateInterval.Minute, createddate, Now) > CInt(My.Settings.GMDealerSelectionTimeMinutes) Then
                        ' Only listed dealers are delayed; the optional origDealerCode is passed
                        ' in both branches for use in the promotion lookup.
                        sresults = fnc_GenerateAppraisal(DealerID, Transid, OrigDealerCode)
                    End If

                Else
                    sresults = fnc_GenerateAppraisal(DealerID, Transid, OrigDealerCode)
                End If

                ' The lead-status update runs only after a successful send and only for rows whose
                ' invalidstatus is non-zero.
                If (sresults And invstatus <> 0) Then
                    sub_UpdateTransLeadStatus(Transid, DealerID)
                End If

                If Not sresults Then
                    If str_ErrMsg <> "" Then

                        EvLog.WriteEntry(str_ErrMsg, EventLogEntryType.Error)
                    End If
                Else
                    ' Collects the IDs as a dash-separated list: transactions T1 and T2 give
                    ' "-T1-T2".
                    str_Success = str_Success & "-" & Transid
                End If

            Next

            ' A single information entry per pass, written only when at least one transaction was
            ' sent.
            If str_Success <> "" Then
                EvLog.WriteEntry("Appraisal for these transactions have been emailed:" & vbCr & str_Success)
            End If

            ' After the loop, sresults and str_ErrMsg hold the values from the last row processed.
            If sresults = False And str_ErrMsg <> "" Then
                EvLog.WriteEntry("sub_ProcessAppraisals():" & str_ErrMsg, EventLogEntryType.Warning)
            End If

            str_ErrMsg = ""

        Catch ex As Exception
            ' Catches failures of the candidate query itself and any row conversion error above;
            ' one entry per pass.
            EvLog.WriteEntry("sub_ProcessAppraisals() Error: " & ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps a value in single quotes and doubles any embedded quote, so O'Neil becomes 'O''Neil'.
    ''' Every stored-procedure call in this class builds its text argument this way.
    ''' </summary>
    Private Function fnc_SqlQuote(ByVal sValue As String) As String
        Return "'" & Replace(sValue, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' HTML-encodes text, for example &amp; to &amp;amp; and &lt; to &amp;lt;, before it is placed
    ''' into the HTML e-mail body.
    ''' </summary>
    Private Function HtmlText(ByVal sValue As String) As String
        Return System.Net.WebUtility.HtmlEncode(sValue)
    End Function

    ''' <summary>
    ''' Builds and sends the certificate e-mail for one transaction. It returns True only when every
    ''' step has succeeded, including the final flag update. A failure anywhere raises or throws
    ''' into the single Catch, which logs it and leaves the result False.
    ''' </summary>
    Public Function fnc_GenerateAppraisal(ByVal pcDealerCode As String, ByVal str_Transid As String, Optional ByVal origDealerCode As String = "") As Boolean
        Dim strSQL As String = ""
        Dim sDealerName As String = ""
        Dim sDealerLogo As String = ""
        Dim sDealerAddress1 As String = ""
        Dim sDealerCity As String = ""
        Dim sDealerState As String = ""
        Dim sDealerZip As String = ""
        Dim sDealerPhone As String = ""
        Dim sDealerEndOKLink As String = ""
        Dim sDealerSalesContact1 As String = ""
        Dim sDealerSalesContact2 As String = ""
        Dim sDealerSalesContact3 As String = ""
        Dim sDealerSalesContact4 As String = ""
        Dim sDealerSalesContact5 As String = ""
        Dim sDealerSalesContact6 As String = ""
        Dim spname1 As String = ""
        Dim spname2 As String = ""
        Dim spphone1 As String = ""
        Dim spphone2 As String = ""
        Dim sAddress As String = ""
        Dim sEmail As String = ""
        Dim cartype As String = ""
        Dim mailsent As Boolean = False
        Dim str_FailureMsg As String = ""

        Dim traderec As New DataSet

        Dim sVIN As String = ""
        Dim sEngine As String = ""
        Dim sSeries As String = ""

        Dim str_certifno As String = ""
        Dim str_year As String = ""
        Dim str_make As String = ""
        Dim str_Model As String = ""
        Dim str_style As String = ""
        Dim str_color As String = ""
        Dim str_newyear As String = ""
        Dim str_newmake As String = ""
        Dim str_newmodel As String = ""
        Dim str_newstyle As String = ""
        Dim str_newcolor As String = ""
        Dim str_miles As String = ""
        Dim str_equip As String = ""
        Dim str_condrep As String = ""
        Dim str_createddate As String = ""
        Dim str_expirationdate As String = ""
        Dim str_price As String = ""
        Dim str_higherprice As String = ""
        Dim str_kickout2 As String = ""
        Dim str_bbgroup As String = ""
        Dim ZipCode As String = ""

        Dim sTradeYear As String = ""
        Dim sTradeMake As String = ""
        Dim sTradeModel As String = ""
        Dim sTradeStyle As String = ""
        Dim sTradeSeries As String = ""
        Dim sNewYear As String = ""
        Dim sNewMake As String = ""
        Dim sNewModel As String = ""
        Dim sNewStyle As String = ""

        Dim oConn As New _Sql
        Dim dtr As DataRow

        Dim kickedmsg As String = ""
        Dim invalidmsg As String = ""
        Dim bspanish As Boolean

        ' 1/1/1900 is treated as "no date". Matching created or expiry values are shown as "N/A"
        ' instead of a formatted date.
        Const EmptySqlDate As Date = #1/1/1900#

        Dim isAppt As Boolean = False

        Dim oSession As New _Sql

        Dim ds As New DataSet

        Dim msg As System.Net.Mail.MailMessage = Nothing
        Dim client As System.Net.Mail.SmtpClient = Nothing

        ' The code uses both Exit Try and Err.Raise, and all failure paths converge on the Catch
        ' below or on returning the unchanged False.
        Try

            strSQL = "stp_ldas_GetTradeRecord " & fnc_SqlQuote(str_Transid)
            traderec = oConn.ReturnDataset(strSQL, ReadConnStr, 2 * 60)

            ' With no trade record there is nothing to send. Exit Try skips to Finally, and the
            ' method returns False without writing a log entry.
            If traderec.Tables(0).Rows.Count < 1 Then
                Exit Try
            End If


            ' Each column is copied into locals. If the procedure returned several rows, the last
            ' row's values are the ones used, but ProcessEquip and ProcessCondRep run once per
            ' row.
            For Each dtr In traderec.Tables(0).Rows
                cartype = dtr("cartype").ToString.Trim
                str_kickout2 = dtr("kickout2").ToString.Trim
                kickedmsg = dtr("kickmsg").ToString.Trim.ToLower

                invalidmsg = dtr("invalidmsg").ToString.Trim.ToLower
                ZipCode = dtr("zip").ToString.Trim
                ' Vehicle fields are padded with GetSpaces(14) after encoding, so every vehicle
                ' placeholder receives the same trailing padding.
                sVIN = "N/A" & GetSpaces(14)
                ' CDbl throws on an empty or non-numeric price, which aborts the send. A value of
                ' 12345.6 formats as "$12,346", and 0 formats as "$0".
                str_price = Format(CDbl(dtr("price").ToString.Trim), "$###,##0")
                spname1 = dtr("name").ToString.Trim
                spname2 = dtr("lastname").ToString.Trim
                sAddress = dtr("staddress").ToString.Trim
                ' An extension is appended only when both the formatted number and the extension
                ' are non-blank, giving for example "(555) 555-0100 Ext.12".
                spphone1 = FormatPhone(dtr("phone").ToString.Trim)
                If Trim(dtr("phoneext").ToString) <> "" And spphone1 <> "" Then
                    spphone1 = spphone1 & " Ext." & dtr("phoneext").ToString.Trim
                End If

                spphone2 = FormatPhone(dtr("phone1").ToString.Trim)
                If Trim(dtr("phone1ext").ToString) <> "" And spphone2 <> "" Then
                    spphone2 = spphone2 & " Ext." & dtr("phone1ext").ToString.Trim
                End If

                sEmail = dtr("email").ToString.Trim

                ' Trade and new vehicle text is HTML-encoded here. These values therefore go into
                ' the body as-is later, while the customer fields are encoded at replacement time.
                str_year = HtmlText(dtr("year").ToString.Trim) & GetSpaces(14)
                str_make = HtmlText(dtr("make").ToString.Trim) & GetSpaces(14)
                str_Model = HtmlText(dtr("model").ToString.Trim) & GetSpaces(14)

                str_style = HtmlText(dtr("style").ToString.Trim) & GetSpaces(14)
                str_color = HtmlText(dtr("color").ToString.Trim.ToUpper) & GetSpaces(14)

                str_miles = dtr("miles").ToString.Trim
                str_newyear = HtmlText(dtr("newyear").ToString.Trim) & GetSpaces(14)
                str_newmake = HtmlText(dtr("newmake").ToString.Trim) & GetSpaces(14)
                str_newmodel = HtmlText(dtr("newmodel").ToString.Trim) & GetSpaces(14)
                str_newstyle = HtmlText(dtr("newstyle").ToString.Trim) & GetSpaces(14)
                ' Unlike the other vehicle fields, the new color is neither trimmed nor padded; it
                ' is encoded when it is placed into the body.
                str_newcolor = dtr("newcolor").ToString.ToUpper
                str_bbgroup = dtr("bbgroup").ToString.Trim

                ' Blank engine or series values become "N/A" with the same padding, so those
                ' placeholders never end up empty.
                sEngine = IIf(dtr("engine").ToString.Trim = "", "N/A" & GetSpaces(14), HtmlText(dtr("engine").ToString.Trim) & GetSpaces(14))
                sSeries = IIf(dtr("series").ToString.Trim = "", "N/A" & GetSpaces(14), HtmlText(dtr("series").ToString.Trim) & GetSpaces(14))


                ' This value is compared numerically with the price further down, and CDbl throws
                ' here if the column is empty.
                str_higherprice = Format(CDbl(dtr("higherprice").ToString()), "$###,##0")

                str_certifno = dtr("certifno").ToString.Trim

                sTradeYear = dtr("year").ToString.Trim
                sTradeMake = dtr("make").ToString.Trim
                sTradeModel = dtr("model").ToString.Trim
                sTradeStyle = dtr("style").ToString.Trim
                sTradeSeries = dtr("series").ToString.Trim
                sNewYear = dtr("newyear").ToString.Trim
                sNewMake = dtr("newmake").ToString.Trim
                sNewModel = dtr("newmodel").ToString.Trim
                sNewStyle = dtr("newstyle").ToString.Trim

                ' The Spanish flag selects the language of the page template, the price wording
                ' and the optional Spanish sender and subject. CBool fails on DBNull.
                bspanish = CBool(dtr("spanish"))

                'lets get the dealer information
                sDealerName = dtr("dname").ToString.Trim
                ' The dealer columns come from the same trade-record row, so no separate dealer
                ' query is needed.
                sDealerLogo = dtr("dcertificatelogo").ToString.Trim
                sDealerAddress1 = dtr("daddress1").ToString.Trim
                sDealerCity = dtr("dcity").ToString.Trim
                sDealerState = dtr("dstate").ToString.Trim
                sDealerZip = dtr("dzip").ToString.Trim
                sDealerPhone = dtr("dphone").ToString.Trim
                sDealerEndOKLink = dtr("dendoklink").ToString.Trim
                sDealerSalesContact1 = dtr("dsalescontact1").ToString.Trim
                sDealerSalesContact2 = dtr("dsalescontact2").ToString.Trim
                sDealerSalesContact3 = dtr("dsalescontact3").ToString.Trim
                sDealerSalesContact4 = dtr("dsalescontact4").ToString.Trim
                sDealerSalesContact5 = dtr("dsalescontact5").ToString.Trim
                sDealerSalesContact6 = dtr("dsalescontact6").ToString.Trim

                'now for equipment
                str_equip = ProcessEquip(str_Transid, str_FailureMsg, bspanish, pcDealerCode, sTradeYear, str_bbgroup)
                ' A non-blank failure message from ProcessEquip is turned into error 101. That
                ' sends control to the Catch, and no mail is sent.
                If str_FailureMsg <> "" Then


                    Err.Raise(101, , "fnc_GenerateAppraisal/ProcessEquip Transid: " & str_Transid & str_FailureMsg)
                End If

                ' The same str_FailureMsg variable is checked again right after ProcessCondRep.
                str_condrep = ProcessCondRep(str_Transid, str_FailureMsg, bspanish)
                If str_FailureMsg <> "" Then


                    Err.Raise(101, , "fnc_GenerateAppraisal/ProcessEquip Transid: " & str_Transid & str_FailureMsg)
                End If

                ' The value is round-tripped through ToString and CDate, so a null createddate
                ' makes CDate("") throw and aborts the send. Real dates print with the full month
                ' name, a two-digit day and a four-digit year.
                If CDate(dtr("createddate").ToString) = EmptySqlDate Then
                    str_createddate = "N/A"
                Else
                    str_createddate = Trim(Format(CDate(dtr("createddate").ToString), "MMMM dd, yyyy"))

                End If

                If CDate(dtr("expires").ToString) = EmptySqlDate Then
                    str_expirationdate = "N/A"
                Else
                    str_expirationdate = Trim(Format(CDate(dtr("expires").ToString), "MMMM dd, yyyy"))

                End If


            Next

            Dim sSalesLeadFromAddress As String = ""
            Dim sSalesLeadSubject As String = ""
            Dim sSalesLeadAssignFromAddress As String = ""
            Dim sSalesLeadAssignSubject As String = ""
            ' The Spanish profile is read only for Spanish transactions. Its values override the
            ' sender and subject near the end, and only where they are non-blank.
            If bspanish Then
                Dim spanishProfile As New DataSet
                strSQL = "stp_appr_ReadSpanishProfile " & fnc_SqlQuote(str_Transid)
                spanishProfile = oConn.ReturnDataset(strSQL, ReadConnStr, 2 * 60)
                For Each dr As DataRow In spanishProfile.Tables(0).Rows
                    sSalesLeadFromAddress = dr("leadfromaddress").ToString.Trim
                    sSalesLeadSubject = dr("leadsubject").ToString.Trim
                    sSalesLeadAssignFromAddress = dr("appraisalfromaddress").ToString.Trim
                    sSalesLeadAssignSubject = dr("appraisalsubject").ToString.Trim
                Next
            End If

            '-----------------------------------------------------------'
            'WORKFLOW BLACK GOLD
            '-----------------------------------------------------------'
            strSQL = "stp_appr_CheckDealerUsesBlackGold " & fnc_SqlQuote(pcDealerCode) & ", " & fnc_SqlQuote(str_Transid)
            ' The check procedure must return at least one row, because Rows(0) is read
            ' unconditionally; an empty result throws and aborts the send.
            Dim bgChk As New DataSet
            bgChk = oConn.ReturnDataset(strSQL, ReadConnStr, 2 * 60)


            If bgChk.Tables(0).Rows(0).Item("BlackGold") = 1 Then
                ' Dealers flagged with BlackGold = 1 use per-dealer page controls: the DealerID
                ' from the check row, page 'APPRAISAL', and language 2 for Spanish or 1 otherwise.
                strSQL = "stp_etradein_getPageUIControls " & fnc_SqlQuote(bgChk.Tables(0).Rows(0).Item("DealerID").ToString) & ", 'APPRAISAL', " & CStr(IIf(bspanish, "2", "1"))


            Else
                ' All other dealers get the 'CERTIFICATE' page configuration for this transaction.
                strSQL = "stp_appr_ReadPageconfig " & fnc_SqlQuote(str_Transid) & ", 'CERTIFICATE'"

            End If

            ' Either query returns the template as rows of HTML fragments in the caption column.
            ds = oConn.ReturnDataset(strSQL, ReadConnStr, 2 * 60)

            Dim str_body As String = ""


            ' The fragments are concatenated in the order they were returned to form the full HTML
            ' template; no separator is added.
            For Each dtr In ds.Tables(0).Rows
                str_body = str_body & dtr("caption").ToString

            Next


            ' isAppt, passed here, later decides whether the appointment subject replaces the
            ' configured one.
            sub_CheckForAppointment(str_body, str_Transid, pcDealerCode, bspanish, isAppt)

            If str_kickout2 = "2" Then
                ' This has to run before {#LCDEALERNAME#} is replaced below, because the sentence
                ' being searched for contains that placeholder literally.
                str_body = Replace(str_body, "*** This estimate is good only at the Internet Department of {#LCDEALERNAME#} ***", "Take this report with you when you visit the dealership. Ask to speak with the Internet Sales Manager")

            End If

            ' The following lines fill placeholders by plain string replacement. A placeholder
            ' missing from the template is simply left alone.
            str_body = Replace(str_body, "{#LCIMGSRC#}", sDealerLogo)


            str_body = Replace(str_body, "{#LCIMGINTELLIPRICE#}", "http://www.appraisal-images.example/images/Logo_Intelliprice.gif")

            str_body = Replace(str_body, "{#LCDEALERNAME#}", sDealerName)

            ' With an address the parts get their separators, giving "address - city, state  zip".
            ' Without one, each placeholder becomes a single space so no raw token remains in the
            ' HTML.
            If sDealerAddress1 <> "" Then
                str_body = Replace(str_body, "{#LCDEALERADDRESS#}", sDealerAddress1)


                str_body = Replace(str_body, "{#LCDEALERCITY#}", " - " & sDealerCity)

                str_body = Replace(str_body, "{#LCDEALERSTATE#}", ", " & sDealerState)


                str_body = Replace(str_body, "{#LCDEALERZIP#}", "  " & sDealerZip)


            Else
                str_body = Replace(str_body, "{#LCDEALERADDRESS#}", " ")
                str_body = Replace(str_body, "{#LCDEALERCITY#}", " ")

                str_body = Replace(str_body, "{#LCDEALERSTATE#}", " ")

                str_body = Replace(str_body, "{#LCDEALERZIP#}", " ")

            End If

            If sDealerPhone <> "" Then
                str_body = Replace(str_body, "{#LCDEALERPHONE#}", "Phone: " & sDealerPhone)

            Else
                str_body = Replace(str_body, "{#LCDEALERPHONE#}", " ")

            End If

            ' Contacts are joined only when the first one is set. Later blanks are skipped, so
            ' contacts 1 and 3 give "Contact: A - C".
            If sDealerSalesContact1 <> "" Then
                Dim allContacts As String
                allContacts = "Contact: " & sDealerSalesContact1

                If sDealerSalesContact2 <> "" Then
                    allContacts = allContacts & " - " & sDealerSalesContact2
                End If

                If sDealerSalesContact3 <> "" Then
                    allContacts = allContacts & " - " & sDealerSalesContact3
                End If

                If sDealerSalesContact4 <> "" Then
                    allContacts = allContacts & " - " & sDealerSalesContact4
                End If

                If sDealerSalesContact5 <> "" Then
                    allContacts = allContacts & " - " & sDealerSalesContact5
                End If

                If sDealerSalesContact6 <> "" Then
                    allContacts = allContacts & " - " & sDealerSalesContact6
                End If

                str_body = Replace(str_body, "{#LCDEALERSALESCONTACT#}", allContacts)
            Else
                str_body = Replace(str_body, "{#LCDEALERSALESCONTACT#}", " ")

            End If


            str_body = Replace(str_body, "{#LCTRANSID#}", str_Transid)


            str_body = Replace(str_body, "{#LCVIN#}", sVIN)


            'replace price
            If str_kickout2 = "2" Then
                ' Kickout 2 overrides any price; the wording follows the Spanish flag.
                str_body = Replace(str_body, "{#LCPRICE#}", IIf(bspanish, "Su agencia lo proveerá", "Dealer Provided"))
                str_body = Replace(str_body, "{#LCHIGHERPRICE#}", " ")
            ElseIf CDbl(str_price) > 0 And CDbl(str_higherprice) > 0 Then
                str_body = Replace(str_body, "{#LCPRICE#}", str_price)
                str_body = Replace(str_body, "{#LCHIGHERPRICE#}", str_higherprice)
            Else
                str_body = Replace(str_body, "{#LCPRICE#}", IIf(bspanish, "Precio no disponible", "Not Priced"))
                str_body = Replace(str_body, "{#LCHIGHERPRICE#}", " ")
            End If


            ' Customer-entered fields are HTML-encoded at this point, right before they go into
            ' the HTML body.
            str_body = Replace(str_body, "{#LCNAME1#}", HtmlText(spname1))

            str_body = Replace(str_body, "{#LCNAME2#}", HtmlText(spname2))


            str_body = Replace(str_body, "{#LCADDRESS#}", HtmlText(sAddress))


            str_body = Replace(str_body, "{#LCPHONE1#}", HtmlText(spphone1))
            str_body = Replace(str_body, "{#LCPHONE2#}", HtmlText(spphone2))

            str_body = Replace(str_body, "{#LCEMAIL#}", HtmlText(sEmail))

            ' These year, make, model, style and color values were already encoded and padded in
            ' the row loop.
            str_body = Replace(str_body, "{#LCYEAR#}", str_year)
            str_body = Replace(str_body, "{#LCNEWYEAR#}", str_newyear)

            str_body = Replace(str_body, "{#LCMAKE#}", str_make)
            str_body = Replace(str_body, "{#LCNEWMAKE#}", str_newmake)

            str_body = Replace(str_body, "{#LCMODEL#}", str_Model)
            str_body = Replace(str_body, "{#LCNEWMODEL#}", str_newmodel)

            str_body = Replace(str_body, "{#LCSTYLE#}", str_style)
            str_body = Replace(str_body, "{#LCCOLOR#}", str_color)

            str_body = Replace(str_body, "{#LCNEWSTYLE#}", str_newstyle)

            ' Miles and new color are encoded here because they were copied raw in the row loop.
            str_body = Replace(str_body, "{#LCMILES#}", HtmlText(str_miles))

            str_body = Replace(str_body, "{#LCNEWCOLOR#}", HtmlText(str_newcolor))

            str_body = Replace(str_body, "{#LCEQUIP#}", str_equip)
            str_body = Replace(str_body, "{#LCCONDREP#}", str_condrep)

            ' The inventory and credit application links come from fnc_GetDealerLinks with link
            ' types 1 and 3 respectively.
            str_body = Replace(str_body, "{#URLSEARCHINVENTORY#}", fnc_GetDealerLinks(str_Transid, pcDealerCode, 1, cartype))

            str_body = Replace(str_body, "{#URLCREDITAPPLICATION#}", fnc_GetDealerLinks(str_Transid, pcDealerCode, 3, cartype))

            str_body = Replace(str_body, "{#URLBACKHOME#}", sDealerEndOKLink)

            str_body = Replace(str_body, "{#NEWMODEL#}", HtmlText(sNewModel.TrimEnd.ToUpper))

            'lets get the vehicle information
            str_body = Replace(str_body, "{#LCCERTIFNO#}", str_certifno)
            ' The two server placeholders come straight from settings and are not encoded.
            str_body = Replace(str_body, "{#LCCREATEDATE#}", str_createddate)
            str_body = Replace(str_body, "{#SERVER#}", My.Settings.UnsubscribeServer)
            str_body = Replace(str_body, "{#SERVERBBO#}", My.Settings.BBOUnsubscribeServer)

            str_body = Replace(str_body, "{#TRANSID#}", str_Transid)

            str_body = Replace(str_body, "{#LCSERIES#}", sSeries)
            str_body = Replace(str_body, "{#LCENGINE#}", sEngine)

            ' Expiry follows the same three-way choice as the price, so a date shows only
            ' alongside a real price.
            If str_kickout2 = "2" Then
                str_body = Replace(str_body, "{#LCOFFEREXPIRES#}", "N/A")
            ElseIf CDbl(str_price) > 0 And CDbl(str_higherprice) > 0 Then
                str_body = Replace(str_body, "{#LCOFFEREXPIRES#}", str_expirationdate)
            Else
                str_body = Replace(str_body, "{#LCOFFEREXPIRES#}", "N/A")
            End If

            '----------------------------------------------------
            'Promotional Messages
            '---------------------------------------------
            Dim bPromotionsMatched As Boolean = False

            ' Promotions are tried only when the new-vehicle year is numeric. Otherwise the promo
            ' placeholder is cleared further down.
            If IsNumeric(sNewYear) Then

                Dim sofferTxt As String = ""
                Dim oOffer As New OfferManager.Offer
                Dim offerMgr As New OfferManager.OfferManager
                Dim oProfile As New OfferManager.OfferProfile

                With oProfile
                    ' Dealer codes starting with "985" are looked up under origDealerCode instead,
                    ' so the offer profile uses the original dealer.
                    .DealerID = IIf(pcDealerCode.StartsWith("985"), origDealerCode, pcDealerCode)
                    .OfferType = 1
                    .ProductID = 1
                    With oOffer
                        ' CInt on the car type and Convert.ToInt16 on the two years throw on blank
                        ' or non-numeric values. That aborts the whole send, not just the
                        ' promotion.
                        .LeadCarType = CInt(cartype)
                        .TradeYear = Convert.ToInt16(sTradeYear)
                        .TradeMake = sTradeMake.Trim
                        .TradeModel = sTradeModel.Trim
                        .TradeStyle = sTradeStyle.Trim
                        .TradeSeries = sTradeSeries
                        .LeadYear = Convert.ToInt16(sNewYear)
                        .LeadMake = sNewMake.Trim
                        .LeadModel = sNewModel.Trim
                        .LeadStyle = sNewStyle.Trim
                    End With
                    .oOffer = oOffer
                End With

                sofferTxt = offerMgr.GetOfferByDealerkeyID(oProfile)

                ' A non-empty offer text is used as-is, after its markers and placeholders are
                ' replaced, and it takes precedence over the dealer promos below.
                If Not String.IsNullOrEmpty(sofferTxt) Then

                    Dim encLeadId As String = String.Empty
                    Dim encDealerId As String = String.Empty
                    Dim encOrigDealerCode As String = String.Empty

                    If sofferTxt.IndexOf("{Start") > -1 Then

                        ' "{Start}" is 7 characters long, so the marked value begins at i + 7. For
                        ' "x{Start}123{End}y", i = 1 and "{End" is at 11, giving Substring(8, 3) =
                        ' "123".
                        Dim i As Integer = sofferTxt.IndexOf("{Start}")
                        Dim origDealerStr As String = sofferTxt.Substring(i + 7, sofferTxt.IndexOf("{End") - i - 7)

                        ' The marked value is replaced by its encrypted form. Every '+' in the
                        ' result is swapped for StringToAppend, so the embedded value carries no
                        ' '+' character.
                        encOrigDealerCode = Utility.Encrypt(origDealerStr, My.Settings.PassPhrase, My.Settings.SaltValue, My.Settings.HashAlgorithm, CInt(My.Settings.PasswordIterations), My.Settings.InitVector, CInt(My.Settings.KeySize))

                        If (encOrigDealerCode.IndexOf("+") > -1) Then
                            encOrigDealerCode = encOrigDealerCode.Replace("+", StringToAppend)
                        End If

                        sofferTxt = sofferTxt.Replace("{Start}", "")
                        sofferTxt = sofferTxt.Replace("{End}", "")
                        ' The markers are removed first; Replace then swaps every occurrence of
                        ' the plain value, not only the one that was marked.
                        sofferTxt = sofferTxt.Replace(origDealerStr, encOrigDealerCode)

                    End If

                    ' The lead ID and dealer code are encrypted with the same settings and get the
                    ' same '+' substitution before being placed into the offer.
                    encLeadId = Utility.Encrypt(str_Transid, My.Settings.PassPhrase, My.Settings.SaltValue, My.Settings.HashAlgorithm, CInt(My.Settings.PasswordIterations), My.Settings.InitVector, CInt(My.Settings.KeySize))

                    If encLeadId.IndexOf("+") > -1 Then
                        encLeadId = encLeadId.Replace("+", StringToAppend)
                    End If

                    encDealerId = Utility.Encrypt(pcDealerCode, My.Settings.PassPhrase, My.Settings.SaltValue, My.Settings.HashAlgorithm, CInt(My.Settings.PasswordIterations), My.Settings.InitVector, CInt(My.Settings.KeySize))

                    If encDealerId.IndexOf("+") > -1 Then
                        encDealerId = encDealerId.Replace("+", StringToAppend)
                    End If


                    sofferTxt = Replace(sofferTxt, "{leadid}", encLeadId)
                    sofferTxt = Replace(sofferTxt, "{serverid}", My.Settings.ServerId)
                    sofferTxt = Replace(sofferTxt, "{dealerid}", encDealerId)

                    ' Only the first {#PROMO_MESSAGE#} in the body needs to exist; Replace fills
                    ' every occurrence.
                    str_body = Replace(str_body, "{#PROMO_MESSAGE#}", sofferTxt)
                    bPromotionsMatched = True
                End If

                '---------------------------------------------
                'Promotional Messages Part II
                '---------------------------------------------

                If Not bPromotionsMatched Then

                    ' OEM promotional messages are checked first. The dealer promo list below is
                    ' read whatever this call does.
                    sub_CheckOEMPromotionalMessages(str_body, pcDealerCode, str_Transid, bPromotionsMatched)

                    Dim othDs As New DataSet, strSQL1 As String
                    Dim dtr1 As DataRow
                    ' Candidate promos for this dealer are evaluated in the order the procedure
                    ' returns them.
                    strSQL1 = "stp_appr_getPromoDealers " & fnc_SqlQuote(pcDealerCode)
                    othDs = oSession.ReturnDataset(strSQL1, ReadConnStr, 2 * 60)

                    For Each dtr1 In othDs.Tables(0).Rows
                        ' Null filter columns become "", which the test below treats as "matches
                        ' anything". Missing dates default to a range wide enough to be always
                        ' open.
                        Dim dealerpromoid As String = dtr1("promoid")
                        Dim tradeyear As String = IIf(IsDBNull(dtr1("TradeinYear")), "", dtr1("TradeinYear"))
                        Dim trademodel As String = IIf(IsDBNull(dtr1("TradeinModel")), "", dtr1("TradeinModel"))
                        Dim trademake As String = IIf(IsDBNull(dtr1("TradeinMake")), "", dtr1("TradeinMake"))
                        Dim newyear As String = IIf(IsDBNull(dtr1("NewYear")), "", dtr1("NewYear"))
                        Dim newmake As String = IIf(IsDBNull(dtr1("NewMake")), "", dtr1("NewMake"))
                        Dim newmodel As String = IIf(IsDBNull(dtr1("NewModel")), "", dtr1("NewModel"))
                        Dim messageHtml As String = IIf(IsDBNull(dtr1("promohtml")), "", dtr1("promohtml"))
                        Dim bActive As Boolean = dtr1("active")
                        Dim promoStartDate As String = IIf(IsDBNull(dtr1("promodatefrom")), "1/1/2005", dtr1("promodatefrom"))
                        Dim promoEndDate As String = IIf(IsDBNull(dtr1("promodateto")), "12/31/2050", dtr1("promodateto"))
                        Dim dynamicURLs As String = IIf(IsDBNull(dtr1("DynamicURLs")), "", dtr1("DynamicURLs"))

                        ' Only an active promo whose date range holds today applies, its last day
                        ' included. A promo filter that is empty matches anything. Otherwise the record's
                        ' value must appear inside the filter text, case-insensitively. A filter
                        ' of "2019,2020" therefore matches trade year "2020". An empty record
                        ' value also matches any filter, because InStr with an empty search string
                        ' returns 1.
                        If bActive And CDate(promoStartDate) <= Now And Today <= CDate(promoEndDate) And
                                (tradeyear = "" Or InStr(tradeyear.ToUpper, sTradeYear.ToUpper) <> 0) And
                                (trademake = "" Or InStr(trademake.ToUpper, sTradeMake.ToUpper) <> 0) And
                                (trademodel = "" Or InStr(trademodel.ToUpper, sTradeModel.ToUpper) <> 0) And
                                (newyear = "" Or InStr(newyear.ToUpper, sNewYear.ToUpper) <> 0) And
                                (newmake = "" Or InStr(newmake.ToUpper, sNewMake.ToUpper) <> 0) And
                                (newmodel = "" Or InStr(newmodel.ToUpper, sNewModel.ToUpper) <> 0) Then
                            ' A matching promo also has numbered sections, which are fetched only
                            ' after the match.
                            Dim promoSections As New DataSet
                            Dim strSQL1Section As String = "stp_appr_getPromoSections " & fnc_SqlQuote(dealerpromoid)
                            promoSections = oSession.ReturnDataset(strSQL1Section, ReadConnStr, 2 * 60)
                            ' The promo HTML takes the main message slot, and the match flag is
                            ' set before the sections and URL changes are applied.
                            str_body = Replace(str_body, "{#PROMO_MESSAGE#}", messageHtml)
                            bPromotionsMatched = True
                            Dim count As Int16 = 0
                            Dim messageSection As String = ""
                            For Each dtr2 As DataRow In promoSections.Tables(0).Rows
                                count = count + 1
                                messageSection = dtr2("sectionhtml")
                                ' Sections fill {#PROMO_SECTION_1#}, {#PROMO_SECTION_2#} and so on
                                ' in row order. A section with no placeholder in the template is
                                ' dropped.
                                str_body = Replace(str_body, "{#PROMO_SECTION_" & count & "#}", messageSection)
                            Next

                            If dynamicURLs <> "" Then

                                ' A non-blank DynamicURLs value must be numeric for CInt, and it
                                ' selects the URL rewriting applied to the body.
                                sub_ChangeURLs(CInt(dynamicURLs), str_body, pcDealerCode, bPromotionsMatched, sNewModel.ToUpper)

                            End If

                            ' The first matching promo wins; later rows are not examined.
                            Exit For

                        End If

                    Next

                End If

            End If

            str_body = Replace(str_body, "{#ZIPCODE#}", HtmlText(ZipCode))

            ' Without a matched promotion the message placeholder is removed, so no raw token
            ' reaches the recipient.
            If Not bPromotionsMatched Then
                str_body = Replace(str_body, "{#PROMO_MESSAGE#}", "")
            End If

            If bPromotionsMatched Then

                Dim sSQLPromo As String
                sSQLPromo = "stp_appr_UpdateTradePromotion " & fnc_SqlQuote(str_Transid)
                ' Records on the transaction that a promotion was included; this runs before the
                ' mail is sent.
                oConn.ExecuteSql(sSQLPromo, ReadConnStr, Nothing, CommandType.Text, 2 * 60)
            End If

            '----------------------------------------------------
            '-- Now read the email destination fields for the dealer
            '----------------------------------------------------

            ds = New DataSet
            ' The dealer's mail routing (To, From, BCC and subject templates) is stored per dealer
            ' code.
            strSQL = " stp_appr_GetEmailToFields " & fnc_SqlQuote(Trim(pcDealerCode))
            ds = oConn.ReturnDataset(strSQL, ReadConnStr, 2 * 60)

            If ds.Tables(0).Rows.Count < 1 Then

                ' Without routing rows no recipient can be set. Error 103 goes to the Catch and
                ' nothing is sent.
                Err.Raise(103, , "fnc_GenerateAppraisal() Transid: " & str_Transid & " Unable to read EMAILTO fields")
            End If

            Dim sEmailTo As String = ""
            Dim sEmailFrom As String = ""
            Dim sEmailBCC As String = ""
            Dim sEmailSubject As String = ""

            ' If several rows exist, the last one's values are the ones used.
            For Each dtr In ds.Tables(0).Rows

                sEmailTo = dtr("emailtocertificate").ToString.Trim
                sEmailFrom = dtr("emailfromcertificate").ToString.Trim
                sEmailBCC = dtr("emailbcccertificate").ToString.Trim
                sEmailSubject = dtr("emailcertificatesubject").ToString.Trim

                ' An appointment replaces the configured subject with a fixed confirmation text.
                If isAppt Then
                    sEmailSubject = "Vehicle Appraisal Appointment Confirmation."
                End If

                ' Any of the address templates may contain {#LCEMAIL#}, so the customer's own
                ' address can be used as recipient, sender or BCC.
                sEmailTo = Replace(sEmailTo, "{#LCEMAIL#}", sEmail)
                sEmailFrom = Replace(sEmailFrom, "{#LCEMAIL#}", sEmail)
                sEmailBCC = Replace(sEmailBCC, "{#LCEMAIL#}", sEmail)
            Next

            ' This comes after the appointment override, so a non-blank Spanish subject wins even
            ' for appointments.
            If bspanish Then
                If sSalesLeadAssignFromAddress <> "" Then
                    sEmailFrom = sSalesLeadAssignFromAddress
                End If

                If sSalesLeadAssignSubject <> "" Then
                    sEmailSubject = sSalesLeadAssignSubject
                End If
            End If

            'Create a new instance of the MailMessage object
            msg = New System.Net.Mail.MailMessage()

            'Create a new instance of the SmtpClient object
            client = New System.Net.Mail.SmtpClient

            'Add the recipient's email address
            msg.To.Add(sEmailTo.Replace(";", ","))

            ' The BCC copy is added only when CopyToRepository is "1" and the dealer has a BCC
            ' address. Semicolons are turned into commas because MailAddressCollection.Add parses
            ' comma-separated lists.
            If My.Settings.CopyToRepository.ToString() = "1" And Not String.IsNullOrEmpty(sEmailBCC) Then
                msg.Bcc.Add(sEmailBCC.Replace(";", ","))
            End If

            'Specify the body of the email
            msg.Body = str_body

            'Specify that the email contains HTML tags

            msg.IsBodyHtml = True

            'Specify the sender's email address. IT'S CRUCIAL! 
            'otherwise - your EMAIL GETS BOUNCED
            msg.From = New System.Net.Mail.MailAddress(sEmailFrom)

            'Specify the subject of the email

            msg.Subject = sEmailSubject & " [" & str_Transid & "]"


            'Specify the priority of the email
            msg.Priority = System.Net.Mail.MailPriority.High


            'Specify the SMTP that will send the email

            client.Host = My.Settings.EmailServer


            'Send the email
            client.Send(msg)

            ' The transaction is flagged only after client.Send returns. If this update fails, the
            ' mail has already gone out, yet the method returns False and the caller does not list
            ' it as emailed.
            strSQL = "stp_appr_UpdateAppraisalFlags " & fnc_SqlQuote(str_Transid) & ", 1 "
            oConn.ExecuteSql(strSQL, ReadConnStr, Nothing, CommandType.Text, 2 * 60)


            ' Reached only when every query, the send and the flag update have all succeeded.
            mailsent = True

        Catch ex As Exception
            ' All failures for this transaction end here, including the raised errors 101 and 103,
            ' and the function returns False.
            EvLog.WriteEntry("fnc_GenerateAppraisals() Transid: " & str_Transid & " " & ex.Message, EventLogEntryType.Error)

        Finally
            oConn = Nothing
            ' The message and SMTP client are disposed on every path, including Exit Try and
            ' exceptions. Both stay Nothing when the method fails before they are created.
            If msg IsNot Nothing Then msg.Dispose()
            If client IsNot Nothing Then client.Dispose()
        End Try


        Return mailsent

    End Function

End Class

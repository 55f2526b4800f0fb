#Region "IMPORTS"
Imports System.Web.UI
Imports CylazaFx
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Data
#End Region
''' <summary>
''' Answers lab-portal AJAX requests by building HTML table fragments of lab results and test
''' reports and writing them straight into the response. Page_Load first checks that the session
''' holds an LPUserCode, then routes on the ReqType request value to one of six builders. Each
''' builder asks LabPortalBLL for a DataTable, walks the rows in the order returned and appends
''' markup to a StringBuilder. Five builders call Response.Write themselves, while getLPLabResults
''' returns its string for Page_Load to write. Every shown Catch only logs through
''' GenFunction.AddToLogFile, so on failure the caller gets either no table or, for lab results,
''' whatever was built before the error.
''' </summary>
Public Class LP_LPAjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Field bound to the server form declared in the page markup.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Typed view of the request's profile, cast to the default profile class.
    ''' </summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the running application object as the site's global_asax class.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Returning False turns off wiring of Page_Xxx handlers by name, so Page_Load runs only
    ''' because of its Handles Me.Load clause; dropping that clause would stop every report from
    ''' being produced.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
        Get
            Return False
        End Get
    End Property

#Region "                                                   PROPERTY PROCEDURE                                        "

#Region "Page Load"
    ''' <summary>
    ''' Single entry point for all report requests. Parameters are read through Request, which looks
    ''' in the query string, form, cookies and server variables, so clients may send them by GET or
    ''' POST. A ReqType that matches no case gets nothing written by this handler.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objGenFunction As New GenFunction
        ' Len of a missing session value is 0, as is Len of an empty string, so both an expired
        ' session and a blank user code end here with plain text in place of a table fragment.
        If Len(Session("LPUserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Exit Sub
        End If
        Try
            ' Clients must send these labels as spelled, including 'Compleated' in the last one,
            ' so renaming a case breaks existing callers.
            Select Case Request("ReqType")
                ' The count-report cases pass RefHosp, FrmDate, Todate and type as raw strings;
                ' each builder parses the two dates itself.
                Case "LP_TestCountReport"
                    TestCountReport(Request("RefHosp"), Request("FrmDate"), Request("Todate"), Request("type"))
                ' Only this case writes a returned string. The two request strings are converted
                ' to Date at this call, so a value that cannot be converted throws here and is
                ' logged by the handler below.
                Case "LP_LabResult"
                    Response.Write(getLPLabResults(Request("FrmDate"), Request("Todate")))
                Case "LP_ProcedureWiseCountReport"
                    ProcedureWiseCount(Request("RefHosp"), Request("FrmDate"), Request("Todate"), Request("type"))
                Case "LP_CancelledTestCountReport"
                    CancelledTestCountReport(Request("RefHosp"), Request("FrmDate"), Request("Todate"), Request("type"))
                Case "LP_PendingTestCountReport"
                    PendingTestCountReport(Request("RefHosp"), Request("FrmDate"), Request("Todate"), Request("type"))
                Case "LP_CompleatedTestCountReport"
                    CompletedTestCountReport(Request("RefHosp"), Request("FrmDate"), Request("Todate"), Request("type"))
            End Select
        Catch ex As Exception
            ' Also catches exceptions from the date parsing the builders do before their own Try
            ' blocks. The entry carries the method name, message and raw URL; nothing further is
            ' written to the response.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the Lab Results table for the date range, one table row per data row with a running
    ''' serial number, and returns it instead of writing it. An exception is logged and the markup
    ''' built so far is still returned, so Page_Load writes it as is.
    ''' </summary>
    Private Function getLPLabResults(ByVal fromDate As Date, ByVal todate As Date) As String
        Dim objData As New Cylaza.Sysatro.CAS.Domain.LabPortalBLL
        Dim dtData As New DataTable, objGenFunction As New GenFunction
        Dim stHTML As New System.Text.StringBuilder
        Dim index As Integer = 0
        Try

            ' The rows must carry Patient#, PatientName, Procedure Name, Bill Date, Bill# and
            ' Result; a missing column makes the DataRow indexer throw ArgumentException inside
            ' the loop, which the Catch below logs.
            dtData = objData.GetLabResults(fromDate, todate)

            ' Every builder emits the same table id 'tblList' and CommonTable class, so the client
            ' finds the same element id whichever report it asked for.
            stHTML.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable dataTable'   id='tblList' style='border:none !important;'>")
            stHTML.AppendLine("    <thead>")
            stHTML.AppendLine("<tr>")
            stHTML.AppendLine("<td  colspan='10' style='text-align:center;height: 20px;font-size: 16px !important;font-weight: bold;background-color:#dddddd'> <b>Lab Results</b></td>")
            stHTML.AppendLine("</tr>")
            stHTML.AppendLine("    <tr style='border:none !important;'>")
            stHTML.AppendLine("    <th style='width:5%;'> Sl# </th>")
            stHTML.AppendLine("    <th style='width:10%;'> Patient ID </th>")
            stHTML.AppendLine("    <th style='width:20%;'> Patient Name</th>")
            stHTML.AppendLine("    <th style='width:20%;'> Procedure Name</th>")
            stHTML.AppendLine("    <th style='width:10%;text-align:left'>  Bill Date</th>")
            stHTML.AppendLine("    <th style='width:5%;text-align:left'>  Bill#</th>")
            stHTML.AppendLine("    <th style='width:30%;text-align:left'>  Result</th>")
            stHTML.AppendLine("   </tr>")
            stHTML.AppendLine("     </thead>")
            stHTML.AppendLine("     <tbody >")
            ' index starts at 0 and is raised before each row, so serial numbers run 1, 2, 3 in
            ' the order the business layer returned the rows; with no rows only the headings and
            ' an empty tbody are produced.
            For Each dr As DataRow In dtData.Rows
                index = index + 1
                stHTML.AppendLine("<tr>")
                stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                ' HtmlEncode on the raw field value turns DBNull into an empty string, so this
                ' cell needs no IsDBNull check.
                stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                ' The IsDBNull guard is needed because CStr on DBNull throws InvalidCastException;
                ' a null name gets an empty cell of the same width.
                If Not IsDBNull(dr("PatientName")) Then
                    stHTML.AppendLine("<td style='width:20%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                Else
                    stHTML.AppendLine("<td style='width:20% !important'></td>")
                End If
                ' ProperCase capitalises each word and lowers the rest, so LIVER FUNCTION TEST is
                ' shown as Liver Function Test.
                If Not IsDBNull(dr("Procedure Name")) Then
                    stHTML.AppendLine("<td style='width:20%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                Else
                    stHTML.AppendLine("<td style='width:20% !important'></td>")
                End If
                ' Bill Date is joined by VB string concatenation, so its text is VB's default
                ' conversion of the column value.
                stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                stHTML.AppendLine("<td style='width:30%;'>" & HttpUtility.HtmlEncode(dr("Result")) & "</td>")
                stHTML.AppendLine("</tr>")
            Next
            stHTML.AppendLine("  </tbody></table>")

        Catch ex As Exception
            ' The exception is swallowed here, so control falls through to the Return with the
            ' partial markup.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return stHTML.ToString()
    End Function
    ''' <summary>
    ''' Builds the Cancelled Tests table for a reference hospital, date range and type, and writes
    ''' it to the response itself. Rows keep the order returned by the business layer, one table row
    ''' per data row, numbered from 1.
    ''' </summary>
    Private Sub CancelledTestCountReport(ByVal refhosp As String, Optional ByVal frmdate As String = Nothing, Optional ByVal tdate As String = Nothing, Optional ByVal type As String = "")
        Dim objData As New Cylaza.Sysatro.CAS.Domain.LabPortalBLL
        Dim dtData As New DataTable, objGenFunction As GenFunction
        Dim stHTML As New System.Text.StringBuilder
        Dim ProcedureName As String, FromDate As DateTime
        Dim index As Integer = 0
        ProcedureName = ""
        Dim PrevProcedureName As String = ""
        ' Created before the Try so that it can both parse the dates and log failures in the
        ' Catch.
        objGenFunction = New GenFunction
        ' ConvertToDate is given the pattern dd/MM/yyyy (day, month, four-digit year). These calls
        ' sit outside the Try, so any exception they raise is logged by Page_Load rather than by
        ' this method.
        objGenFunction.ConvertToDate(frmdate, FromDate, "dd/MM/yyyy")
        Dim ToDate As DateTime
        objGenFunction.ConvertToDate(tdate, ToDate, "dd/MM/yyyy")
        Try

            ' The rows must supply Procedure Name, Patient#, PatientName, Bill Date and Bill#.
            dtData = objData.GetCancelTestcounts(refhosp, FromDate, ToDate, type)

            stHTML.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable dataTable'   id='tblList' style='border:none !important;'>")
            stHTML.AppendLine("    <thead>")
            stHTML.AppendLine("<tr>")
            stHTML.AppendLine("<td  colspan='10' style='text-align:center;height: 20px;font-size: 16px !important;font-weight: bold;background-color:#dddddd'> <b>Cancelled Tests</b></td>")
            stHTML.AppendLine("</tr>")
            stHTML.AppendLine("    <tr style='border:none !important;'>")
            stHTML.AppendLine("    <th style='width:5%;'> Sl# </th>")
            stHTML.AppendLine("    <th style='width:10%;'> Patient ID </th>")
            stHTML.AppendLine("    <th style='width:25%;'> Patient Name</th>")
            stHTML.AppendLine("    <th style='width:25%;'> Procedure Name</th>")
            stHTML.AppendLine("    <th style='width:10%;text-align:left'>  Bill Date</th>")
            stHTML.AppendLine("    <th style='width:5%;text-align:left'>  Bill#</th>")
            stHTML.AppendLine("   </tr>")
            stHTML.AppendLine("     </thead>")
            stHTML.AppendLine("     <tbody >")
            ' With no rows the loop is skipped, leaving the headings over an empty body.
            If dtData.Rows.Count > 0 Then
                For Each dr As DataRow In dtData.Rows
                    ' ToString turns a DBNull procedure name into an empty string, which equals
                    ' the starting PrevProcedureName, so a first row without a name takes the
                    ' second branch.
                    ProcedureName = dr("Procedure Name").ToString()
                    ' Splits a row that starts a new procedure name from one that repeats the name
                    ' of the row before. Here both branches write the same five cells after the
                    ' serial number, with the same widths, so the table looks the same either way.
                    ' In TestCountReport the two layouts differ.
                    If (PrevProcedureName <> ProcedureName) Then
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If
                        stHTML.AppendLine("</tr>")
                    Else
                        ' Row whose procedure name equals the previous row's; the serial number
                        ' still advances for it.
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If
                        stHTML.AppendLine("</tr>")
                    End If
                    ' Saving the name after each row lets the next row detect a change. Only
                    ' neighbours are compared, so a name that comes back after a different one
                    ' starts a new run.
                    PrevProcedureName = ProcedureName
                Next
            End If
            stHTML.AppendLine("  </tbody></table>")
            ' The fragment is written in one call only after the loop ends, so an exception part
            ' way through leaves the response without any of this table.
            Response.Write(stHTML.ToString())

        Catch ex As Exception
            ' Logged with this method's name; the client gets neither a table nor error text.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the Pending Results table in the same way as CancelledTestCountReport. Only the
    ''' business-layer call and the title differ, and the parameters, columns and row layout are the
    ''' same.
    ''' </summary>
    Private Sub PendingTestCountReport(ByVal refhosp As String, Optional ByVal frmdate As String = Nothing, Optional ByVal tdate As String = Nothing, Optional ByVal type As String = "")
        Dim objData As New Cylaza.Sysatro.CAS.Domain.LabPortalBLL
        Dim dtData As New DataTable, objGenFunction As GenFunction
        Dim stHTML As New System.Text.StringBuilder
        Dim ProcedureName As String, FromDate As DateTime
        Dim index As Integer = 0
        ProcedureName = ""
        Dim PrevProcedureName As String = ""
        ' Must exist before the date parsing below and stays in scope for the Catch.
        objGenFunction = New GenFunction
        objGenFunction.ConvertToDate(frmdate, FromDate, "dd/MM/yyyy")
        Dim ToDate As DateTime
        ' Same day-first pattern as the start date; an exception here is logged by Page_Load.
        objGenFunction.ConvertToDate(tdate, ToDate, "dd/MM/yyyy")
        Try

            ' GetPendingTestcounts takes the same four arguments as the cancelled query and must
            ' return the same columns.
            dtData = objData.GetPendingTestcounts(refhosp, FromDate, ToDate, type)

            stHTML.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable dataTable'   id='tblList' style='border:none !important;'>")
            stHTML.AppendLine("    <thead>")
            stHTML.AppendLine("<tr >")
            stHTML.AppendLine("<td  colspan='10' style='text-align:center;height: 20px;font-size: 16px !important;font-weight: bold;background-color:#dddddd'> <b>Pending Results</b></td>")
            stHTML.AppendLine("</tr>")
            stHTML.AppendLine("    <tr style='border:none !important;'>")
            stHTML.AppendLine("    <th style='width:5%;'> Sl# </th>")
            stHTML.AppendLine("    <th style='width:10%;'> Patient ID </th>")
            stHTML.AppendLine("    <th style='width:25%;'> Patient Name</th>")
            stHTML.AppendLine("    <th style='width:25%;'> Procedure Name</th>")
            stHTML.AppendLine("    <th style='width:10%;text-align:left'>  Bill Date</th>")
            stHTML.AppendLine("    <th style='width:5%;text-align:left'>  Bill#</th>")
            stHTML.AppendLine("   </tr>")
            stHTML.AppendLine("     </thead>")
            stHTML.AppendLine("     <tbody >")
            If dtData.Rows.Count > 0 Then
                For Each dr As DataRow In dtData.Rows
                    ProcedureName = dr("Procedure Name").ToString()
                    ' As in the cancelled report, a new procedure name and a repeated one give
                    ' identical rows, and the serial number advances for both.
                    If (PrevProcedureName <> ProcedureName) Then
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If
                        stHTML.AppendLine("</tr>")
                    Else
                        ' Repeat-name row, built cell for cell like the branch above.
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If

                        stHTML.AppendLine("</tr>")
                    End If
                    ' Updated after every row so the next comparison sees this row's name.
                    PrevProcedureName = ProcedureName
                Next
            End If
            stHTML.AppendLine("  </tbody></table>")
            ' Written only once the table is complete, so a mid-loop failure sends nothing.
            Response.Write(stHTML.ToString())

        Catch ex As Exception
            ' Logs and swallows the failure; the caller receives no pending table.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the Completed Results table. It is fed by GetCompleatedTestcounts and otherwise
    ''' mirrors the pending and cancelled builders: same arguments, same columns, same row layout.
    ''' </summary>
    Private Sub CompletedTestCountReport(ByVal refhosp As String, Optional ByVal frmdate As String = Nothing, Optional ByVal tdate As String = Nothing, Optional ByVal type As String = "")
        Dim objData As New Cylaza.Sysatro.CAS.Domain.LabPortalBLL
        Dim dtData As New DataTable, objGenFunction As GenFunction
        Dim stHTML As New System.Text.StringBuilder
        Dim ProcedureName As String, FromDate As DateTime
        Dim index As Integer = 0
        ProcedureName = ""
        Dim PrevProcedureName As String = ""
        ' Created ahead of the date parsing and the Try so the Catch can log through it.
        objGenFunction = New GenFunction
        objGenFunction.ConvertToDate(frmdate, FromDate, "dd/MM/yyyy")
        Dim ToDate As DateTime
        objGenFunction.ConvertToDate(tdate, ToDate, "dd/MM/yyyy")
        Try

            ' Expected to return Procedure Name, Patient#, PatientName, Bill Date and Bill#, like
            ' the other two count queries.
            dtData = objData.GetCompleatedTestcounts(refhosp, FromDate, ToDate, type)

            stHTML.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable dataTable'   id='tblList' style='border:none !important;'>")
            stHTML.AppendLine("    <thead>")
            stHTML.AppendLine("<tr>")
            stHTML.AppendLine("<td  colspan='10' style='text-align:center;height: 20px;font-size: 16px !important;font-weight: bold;background-color:#dddddd'> <b>Completed Results</b></td>")
            stHTML.AppendLine("</tr>")
            stHTML.AppendLine("    <tr style='border:none !important;'>")
            stHTML.AppendLine("    <th style='width:5%;'> Sl# </th>")
            stHTML.AppendLine("    <th style='width:10%;'> Patient ID </th>")
            stHTML.AppendLine("    <th style='width:25%;'> Patient Name</th>")
            stHTML.AppendLine("    <th style='width:25%;'> Procedure Name</th>")
            stHTML.AppendLine("    <th style='width:10%;text-align:left'>  Bill Date</th>")
            stHTML.AppendLine("    <th style='width:5%;text-align:left'>  Bill#</th>")

            stHTML.AppendLine("   </tr>")
            stHTML.AppendLine("     </thead>")
            stHTML.AppendLine("     <tbody >")
            If dtData.Rows.Count > 0 Then
                For Each dr As DataRow In dtData.Rows
                    ProcedureName = dr("Procedure Name").ToString()
                    ' Both branches emit the same row; the name comparison only tracks runs of one
                    ' procedure name.
                    If (PrevProcedureName <> ProcedureName) Then
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If
                        stHTML.AppendLine("</tr>")
                    Else
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:5%;'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10%;'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:25%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:25% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td style='width:10%;'>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%;'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If

                        stHTML.AppendLine("</tr>")
                    End If
                    ' Keeps the previous row's procedure name for the next comparison.
                    PrevProcedureName = ProcedureName
                Next
            End If
            stHTML.AppendLine("  </tbody></table>")
            ' Sends the finished table in one write.
            Response.Write(stHTML.ToString())

        Catch ex As Exception
            ' Logs and swallows the failure; no completed-results markup reaches the client.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the Test Status Report, which adds Result Entry, Result Check, Result Print and Doc
    ''' Attached after the billing columns, ten cells per row. Unlike the other builders its two
    ''' branches differ: the first row of each run of one procedure name carries explicit width
    ''' styles, and later rows in the run are mostly unstyled.
    ''' </summary>
    Private Sub TestCountReport(ByVal refhosp As String, Optional ByVal frmdate As String = Nothing, Optional ByVal tdate As String = Nothing, Optional ByVal type As String = "")
        Dim objData As New Cylaza.Sysatro.CAS.Domain.LabPortalBLL
        Dim dtData As New DataTable, objGenFunction As GenFunction
        Dim stHTML As New System.Text.StringBuilder
        Dim ProcedureName As String, FromDate As DateTime
        Dim index As Integer = 0
        ProcedureName = ""
        Dim PrevProcedureName As String = ""
        objGenFunction = New GenFunction
        objGenFunction.ConvertToDate(frmdate, FromDate, "dd/MM/yyyy")
        Dim ToDate As DateTime
        objGenFunction.ConvertToDate(tdate, ToDate, "dd/MM/yyyy")
        Try

            ' Besides the shared columns, the rows must carry the four status columns read below.
            dtData = objData.GetTestcounts(refhosp, FromDate, ToDate, type)

            stHTML.AppendLine("<table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable dataTable'   id='tblList' style='border:none !important;'>")
            stHTML.AppendLine("<thead>")
            stHTML.AppendLine("<tr>")
            stHTML.AppendLine("<td  colspan='10' style='text-align:center;height: 20px;font-size: 16px !important;font-weight: bold;background-color:#dddddd'> <b>Test Status Report</b></td>")
            stHTML.AppendLine("</tr>")
            ' Fixed header height and width hints: Sl# 1%, Patient ID 10%, Patient Name 10%,
            ' Procedure Name 20%; the other columns size automatically.
            stHTML.AppendLine("    <tr style='height:29px'> ")
            stHTML.AppendLine("    <th style='width:1% !important'> Sl# </th>")
            stHTML.AppendLine("    <th style='width:10% !important'> Patient ID </th>")
            stHTML.AppendLine("    <th style='width:10% !important'> Patient Name</th>")
            stHTML.AppendLine("    <th style='width:20% !important'> Procedure Name</th>")
            stHTML.AppendLine("    <th>  Bill Date</th>")
            stHTML.AppendLine("    <th >  Bill#</th>")
            stHTML.AppendLine("    <th >  Result Entry</th>")
            stHTML.AppendLine("    <th >  Result Check</th>")
            stHTML.AppendLine("    <th >  Result Print</th>")
            stHTML.AppendLine("    <th > Doc Attached</th>")
            stHTML.AppendLine("   </tr>")
            stHTML.AppendLine("     </thead>")
            stHTML.AppendLine("     <tbody >")
            If dtData.Rows.Count > 0 Then
                For Each dr As DataRow In dtData.Rows
                    ProcedureName = dr("Procedure Name").ToString()
                    ' Example: rows with procedure names A, A, B get serials 1, 2, 3; rows 1 and 3
                    ' take this styled branch and row 2 takes the plain one. The serial counts
                    ' every row, not every name.
                    If (PrevProcedureName <> ProcedureName) Then
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:1% !important'>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td style='width:10% !important'>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td style='width:10% !important'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:10% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td style='width:20% !important'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:20% !important'></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5% !important'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td style='width:5% !important'></td>")
                        End If
                        ' Status values are shown in ProperCase, so YES appears as Yes; each
                        ' status cell is left empty when its value is DBNull.
                        If Not IsDBNull(dr("Result Entry")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Result Entry")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Result Check")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Result Check")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Result Print")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Result Print")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Doc Attached")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Doc Attached")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        stHTML.AppendLine("</tr>")
                    Else
                        ' Repeat-name row: the same ten cells without width styles, except that
                        ' Bill# keeps a 5% width.
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        ' The serial keeps counting through a run of one procedure name.
                        stHTML.AppendLine("<td>" & CStr(index) & "</td>")
                        stHTML.AppendLine("<td>" & HttpUtility.HtmlEncode(dr("Patient#")) & "</td>")
                        If Not IsDBNull(dr("PatientName")) Then
                            stHTML.AppendLine("<td>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("PatientName")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Procedure Name")) Then
                            stHTML.AppendLine("<td>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Bill Date")) Then
                            stHTML.AppendLine("<td>" & dr("Bill Date") & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Bill#")) Then
                            stHTML.AppendLine("<td style='width:5%'>" & HttpUtility.HtmlEncode(dr("Bill#")) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Result Entry")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Result Entry")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Result Check")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Result Check")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Result Print")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Result Print")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Doc Attached")) Then
                            stHTML.AppendLine("<td>" & StrConv(CStr(dr("Doc Attached")), VbStrConv.ProperCase) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        stHTML.AppendLine("</tr>")
                    End If
                    ' Saving the name decides whether the next row gets the styled or the plain
                    ' layout.
                    PrevProcedureName = ProcedureName
                Next
            End If
            stHTML.AppendLine("</tbody></table>")
            ' Written in one call after the last row, so a failure part way through sends nothing.
            Response.Write(stHTML.ToString())

        Catch ex As Exception
            ' Logs and swallows the failure; the status table is not sent.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the Procedure Wise Count Report: a four-column table of test names and counts, with a
    ''' bold heading row added whenever the Procedure Group differs from the previous row's. A
    ''' heading appears once for each run of adjacent rows sharing a group, so a group whose rows
    ''' are not adjacent gets more than one heading.
    ''' </summary>
    Private Sub ProcedureWiseCount(ByVal refhosp As String, Optional ByVal frmdate As String = Nothing, Optional ByVal tdate As String = Nothing, Optional ByVal type As String = "")
        Dim objData As New Cylaza.Sysatro.CAS.Domain.LabPortalBLL
        Dim dtData As New DataTable, objGenFunction As GenFunction
        Dim stHTML As New System.Text.StringBuilder
        Dim ProcedureGroup As String, FromDate As DateTime
        Dim index As Integer = 0
        ProcedureGroup = ""
        Dim PrevProcedureGroup As String = ""
        objGenFunction = New GenFunction
        objGenFunction.ConvertToDate(frmdate, FromDate, "dd/MM/yyyy")
        Dim ToDate As DateTime
        objGenFunction.ConvertToDate(tdate, ToDate, "dd/MM/yyyy")
        Try

            ' The rows must carry Procedure Group, Test Name and Count.
            dtData = objData.GetProcedureWisecounts(refhosp, FromDate, ToDate, type)

            ' This table has no dataTable class, and its title spans exactly its four columns.
            stHTML.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable'        id='tblList' style='border:none !important;'>")
            stHTML.AppendLine("<thead>")
            stHTML.AppendLine("<tr>")
            stHTML.AppendLine("<td  colspan='4' style='text-align:center;background-color: rgba(252, 187, 238, 0.45);height: 20px;font-size: 16px !important;font-weight: bold;background-color:#dddddd'> <b>Procedure Wise Count Report</b></td>")
            stHTML.AppendLine("</tr>")
            stHTML.AppendLine("    <tr style='border:none !important;'>")
            stHTML.AppendLine("    <th style='width:10%;'> Sl# </th>")
            stHTML.AppendLine("    <th style='width:40%;'> Test Name </th>")
            stHTML.AppendLine("    <th style='width:25%; text-align:center'> Count </th>")
            stHTML.AppendLine("    <th style='width:10%;'> &nbsp;&nbsp;&nbsp;&nbsp; </th>")

            stHTML.AppendLine("   </tr>")
            stHTML.AppendLine("     </thead>")
            stHTML.AppendLine("     <tbody >")
            If dtData.Rows.Count > 0 Then
                For Each dr As DataRow In dtData.Rows
                    ' A DBNull group becomes an empty string. Because PrevProcedureGroup starts
                    ' empty, leading rows with no group get no heading, while a DBNull group after
                    ' a named one gets an empty heading row.
                    ProcedureGroup = dr("Procedure Group").ToString()
                    ' Example: groups H, H, M give heading H, tests 1 and 2, heading M, test 3.
                    ' Headings carry no serial, so index counts test rows only.
                    If (PrevProcedureGroup <> ProcedureGroup) Then
                        stHTML.AppendLine("<tr style='font-weight:bold'>")
                        If Not IsDBNull(dr("Procedure Group")) Then
                            ' Group names are shown in capitals through StrConv Uppercase and
                            ' HTML-encoded.
                            stHTML.AppendLine("<td style='background-color: #F5EEE3;' colspan='4'>Procedure Group : " & HttpUtility.HtmlEncode(StrConv(CStr(dr("Procedure Group")), VbStrConv.Uppercase)) & "</td>")
                            ' Three hidden cells follow the spanning cell so the heading row holds
                            ' four td elements, the same as each data row.
                            stHTML.AppendLine("<td style='display:none'></td><td style='display:none'></td><td style='display:none'></td>")
                        Else
                            ' Heading for a DBNull group reached after a named one; it has only
                            ' the single spanning cell.
                            stHTML.AppendLine("<td  style='width:5%;background-color: #F5EEE3;' colspan='4'></td>")
                        End If

                        stHTML.AppendLine("</tr>")
                        ' The serial continues from the previous group rather than restarting at
                        ' 1.
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:10%;'>" & CStr(index) & "</td>")
                        If Not IsDBNull(dr("Test Name")) Then
                            stHTML.AppendLine("<td style='width:40%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Test Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        ' Count is joined as the query returned it; a DBNull count gets an empty
                        ' unstyled cell.
                        If Not IsDBNull(dr("Count")) Then
                            stHTML.AppendLine("<td style='width:25%;text-align:center;'>" & dr("Count") & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        ' Filler fourth cell of non-breaking spaces keeps each data row at four
                        ' cells under the blank fourth heading.
                        stHTML.AppendLine("<td style='width:10%;'>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                        stHTML.AppendLine("</tr>")
                    Else
                        ' Same group as the previous row: a test row with no heading.
                        index = index + 1
                        stHTML.AppendLine("<tr>")
                        stHTML.AppendLine("<td style='width:10%;'>" & CStr(index) & "</td>")
                        If Not IsDBNull(dr("Test Name")) Then
                            stHTML.AppendLine("<td style='width:40%;'>" & HttpUtility.HtmlEncode(StrConv(CStr(dr("Test Name")), VbStrConv.ProperCase)) & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dr("Count")) Then
                            stHTML.AppendLine("<td style='width:25%;text-align:center;'>" & dr("Count") & "</td>")
                        Else
                            stHTML.AppendLine("<td></td>")
                        End If
                        stHTML.AppendLine("<td style='width:10%;'>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                        stHTML.AppendLine("</tr>")
                    End If
                    ' Saving the group after every row is what lets the next row decide whether a
                    ' heading is needed.
                    PrevProcedureGroup = ProcedureGroup
                Next
            End If
            stHTML.AppendLine("  </tbody></table>")
            ' The report is sent in one write after the loop, so nothing is sent if the loop
            ' fails.
            Response.Write(stHTML.ToString())

        Catch ex As Exception
            ' Logs and swallows the failure; the client receives no count table.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
#End Region

#End Region
End Class

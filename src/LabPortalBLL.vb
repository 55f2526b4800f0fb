Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Each public function builds one SQL statement from the shared fragments below and passes it
    ''' to GetTable together with the same four filter values.
    ''' </summary>
    Public Class LabPortalBLL

        Private Const TestColumns As String = "SELECT ProcedureName AS ""Procedure Name"", PatientID AS ""Patient#"", PatientName, BillDate AS ""Bill Date"", BillNo AS ""Bill#"""
        Private Const DateFilter As String = " FROM LabTest WHERE BillDate >= @FromDate AND BillDate < @ToDate"
        Private Const BillFilter As String = DateFilter & " AND RefHosp = @RefHosp AND (@Type = '' OR PatientType = @Type)"
        Private Const NotCancelled As String = " AND Cancelled = 0"
        ''' <summary>
        ''' ResultDone already includes NotCancelled, so a query that uses ResultDone must not add
        ''' NotCancelled again.
        ''' </summary>
        Private Const ResultDone As String = NotCancelled & " AND ResultEntered = 1 AND ResultChecked = 1"
        Private Const TestOrder As String = " ORDER BY ProcedureName, BillDate"

        ''' <summary>
        ''' Each CASE turns a flag of 1 into Yes and any other value, including NULL, into No, which
        ''' adds four status columns after the five columns in TestColumns.
        ''' </summary>
        Public Function GetTestcounts(ByVal refhosp As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal type As String) As DataTable
            Return GetTable(TestColumns & ", CASE ResultEntered WHEN 1 THEN 'Yes' ELSE 'No' END AS ""Result Entry"", CASE ResultChecked WHEN 1 THEN 'Yes' ELSE 'No' END AS ""Result Check""" &
                            ", CASE ResultPrinted WHEN 1 THEN 'Yes' ELSE 'No' END AS ""Result Print"", CASE DocAttached WHEN 1 THEN 'Yes' ELSE 'No' END AS ""Doc Attached""" & BillFilter & NotCancelled & TestOrder, refhosp, FromDate, ToDate, type)
        End Function

        Public Function GetCancelTestcounts(ByVal refhosp As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal type As String) As DataTable
            ' Cancelled = 1 takes the place of NotCancelled, so this query returns exactly the
            ' rows that the other bill queries leave out.
            Return GetTable(TestColumns & BillFilter & " AND Cancelled = 1" & TestOrder, refhosp, FromDate, ToDate, type)
        End Function

        Public Function GetPendingTestcounts(ByVal refhosp As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal type As String) As DataTable
            ' A row with a NULL ResultChecked is left out here, because NULL = 0 is not true in
            ' SQL.
            Return GetTable(TestColumns & BillFilter & NotCancelled & " AND ResultChecked = 0" & TestOrder, refhosp, FromDate, ToDate, type)
        End Function

        Public Function GetCompleatedTestcounts(ByVal refhosp As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal type As String) As DataTable
            Return GetTable(TestColumns & BillFilter & ResultDone & TestOrder, refhosp, FromDate, ToDate, type)
        End Function

        Public Function GetProcedureWisecounts(ByVal refhosp As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal type As String) As DataTable
            ' Only tests that are not cancelled are counted, giving one row per group and test
            ' name pair, in group order.
            Return GetTable("SELECT ProcedureGroup AS ""Procedure Group"", ProcedureName AS ""Test Name"", COUNT(*) AS ""Count""" & BillFilter & NotCancelled &
                            " GROUP BY ProcedureGroup, ProcedureName ORDER BY ProcedureGroup, ProcedureName", refhosp, FromDate, ToDate, type)
        End Function

        Public Function GetLabResults(ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
            ' DateFilter has no hospital or type condition, so the empty strings passed here only
            ' fill GetTable's parameter list.
            Return GetTable(TestColumns & ", Result" & DateFilter & ResultDone & TestOrder, "", FromDate, ToDate, "")
        End Function

        ' Runs strSQL on the lab database with the bill filter's values; ToDate's whole day is included.
        Private Function GetTable(ByVal strSQL As String, ByVal refhosp As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal type As String) As DataTable
            Dim objSetting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("LabPortal")
            Dim objFactory As DbProviderFactory = DbProviderFactories.GetFactory(objSetting.ProviderName)
            Dim dtData As New DataTable
            Using objConn As DbConnection = objFactory.CreateConnection()
                objConn.ConnectionString = objSetting.ConnectionString
                objConn.Open()
                Using objCmd As DbCommand = objConn.CreateCommand()
                    objCmd.CommandText = strSQL
                    AddParameter(objCmd, "@RefHosp", refhosp)
                    AddParameter(objCmd, "@FromDate", FromDate.Date)
                    ' The upper bound is midnight after ToDate, and DateFilter uses "<" against
                    ' it. For example, a ToDate of 15/12/2026 14:30 becomes 16/12/2026 00:00, so
                    ' every bill made on the 15th is included.
                    AddParameter(objCmd, "@ToDate", ToDate.Date.AddDays(1))
                    ' A Nothing type becomes "", which the "@Type = ''" test in BillFilter treats
                    ' as no type filter.
                    AddParameter(objCmd, "@Type", If(type, ""))
                    Using objReader As DbDataReader = objCmd.ExecuteReader()
                        ' Load reads every row while the reader is open, so the returned table
                        ' still holds the data after the Using blocks close the connection.
                        dtData.Load(objReader)
                    End Using
                End Using
            End Using
            Return dtData
        End Function

        Private Sub AddParameter(ByVal objCmd As DbCommand, ByVal strName As String, ByVal objValue As Object)
            Dim objParam As DbParameter = objCmd.CreateParameter()
            objParam.ParameterName = strName
            objParam.Value = objValue
            objCmd.Parameters.Add(objParam)
        End Sub

    End Class
End Namespace

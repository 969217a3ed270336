Imports System.Data.SqlClient

''' <summary>
''' Reads a package's workbook name, its output SPs and its FTP settings. Each call opens its own
''' SqlClient connection on the connection string that it is given.
''' </summary>
Class DATAACCESS
    ''' <summary>
    ''' The first column of the first row names the workbook.
    ''' </summary>
    Public Function Getfilename(ByVal ConnStr As String, ByVal OU As Integer, ByVal SchDate As Date) As DataTable
        Return GetTable(ConnStr, "SELECT sch_file_name FROM dtpkg_sch_hdr WHERE sch_ou = @OU AND sch_date = @SchDate", "@OU", OU, "@SchDate", SchDate)
    End Function

    Public Function GetOutSPdetails(ByVal ConnStr As String, ByVal OU As Integer, ByVal RunNumber As String, ByVal PackageId As String) As DataTable
        Return GetTable(ConnStr, "SELECT m.qk_rpt_output_sp, d.sch_rpt_code, d.sch_due_date, d.sch_rpt_type, d.sch_sheet_code FROM dtpkg_sch_dtl d JOIN dtpkg_qk_code_mst m ON m.qk_rpt_code = d.sch_rpt_code WHERE d.sch_ou = @OU AND d.sch_run_number = @RunNumber AND d.sch_pkg_id = @PackageId", "@OU", OU, "@RunNumber", RunNumber, "@PackageId", PackageId)
    End Function

    Public Function GetFTPInfo(ByVal ConnStr As String, ByVal OU As Integer, ByVal ReportType As String) As DataTable
        Return GetTable(ConnStr, "SELECT FTPPath, DFSET_UPLOADUSR_NAME, DFSET_UPLOADUSR_PWD, dfset_ofmsftp_servername FROM dfset_ftp_setup WHERE dfset_ou = @OU AND dfset_rpt_type = @ReportType", "@OU", OU, "@ReportType", ReportType)
    End Function

    ''' <summary>
    ''' Values come in pairs of parameter name and value.
    ''' </summary>
    Private Function GetTable(ByVal ConnStr As String, ByVal Query As String, ByVal ParamArray NamesAndValues() As Object) As DataTable
        Dim Table As New DataTable
        Using Conn As New SqlConnection(ConnStr), Adapter As New SqlDataAdapter(Query, Conn)
            For Index As Integer = 0 To NamesAndValues.Length - 1 Step 2
                Adapter.SelectCommand.Parameters.AddWithValue(NamesAndValues(Index), NamesAndValues(Index + 1))
            Next
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function
End Class

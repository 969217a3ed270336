Imports System.Data.SqlClient
Imports System.IO.Compression

''' <summary>
''' Makes what a package run needs, against the services that stubs/services.sh starts: the rows
''' through the SQL Server stand-in, and a folder with a settings file, a template workbook and the
''' XML template. Each package gets an OU of its own.
''' </summary>
Module Fixture
    Public Const ConnStr As String = "Data Source=localhost,14330;database=FinancialReport;UID=fr;PWD=frpw"
    Public Const FtpFolder As String = "/tmp/financialreport/ftp/FTP/"
    Private LastOU As Integer = CInt(Date.Now.Ticks Mod 1000000000)

    Public Function NewFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), "fr-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(Folder & "out")
        Return Folder
    End Function

    ''' <summary>
    ''' Runs Sql with Values as @p0, @p1, … and gives its rows.
    ''' </summary>
    Public Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
        Dim Table As New DataTable
        Using Conn As New SqlConnection(ConnStr), Adapter As New SqlDataAdapter(Sql, Conn)
            For Index = 0 To Values.Length - 1
                Adapter.SelectCommand.Parameters.AddWithValue("@p" & Index, Values(Index))
            Next
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    ''' <summary>
    ''' A package with two sheets: T_BS, whose output SP returns its arguments as a row, and T_PL,
    ''' whose output SP returns no row. Gives the new OU.
    ''' </summary>
    Public Function NewPackage(ByVal PackageId As String, ByVal ReportType As String, ByVal FTPPath As String, ByVal FtpPwd As String, ByVal ServerName As String) As Integer
        LastOU += 1
        Query("CREATE PROCEDURE IF NOT EXISTS t_out_rows(a VARCHAR(40), b VARCHAR(40), c VARCHAR(40), d VARCHAR(40), e VARCHAR(40), f VARCHAR(40)) SELECT a, b, c, d, e, f")
        Query("CREATE PROCEDURE IF NOT EXISTS t_out_none(a VARCHAR(40), b VARCHAR(40), c VARCHAR(40), d VARCHAR(40), e VARCHAR(40), f VARCHAR(40)) SELECT a LIMIT 0")
        Query("INSERT IGNORE INTO dtpkg_qk_code_mst VALUES ('T_BS', 't_out_rows'), ('T_PL', 't_out_none')")
        Query("INSERT INTO dtpkg_sch_hdr VALUES (@p0, @p1, '1', '2026-12-01', @p2)", LastOU, PackageId, "Pkg_" & LastOU)
        Query("INSERT INTO dtpkg_sch_dtl VALUES (@p0, @p1, '1', 'T_BS', 'BS_Dec', '2026-12-31', @p2), (@p0, @p1, '1', 'T_PL', 'PL_Dec', '2026-12-31', @p2)", LastOU, PackageId, ReportType)
        Query("INSERT INTO dfset_ftp_setup VALUES (@p0, @p1, @p2, 'fr', @p3, @p4)", LastOU, ReportType, FTPPath, FtpPwd, ServerName)
        Return LastOU
    End Function

    ''' <summary>
    ''' Writes the package folder's settings file, its template (unless told not to) and XML
    ''' template, runs the program's start and gives what it wrote on the console.
    ''' </summary>
    Public Function Run(ByVal Folder As String, ByVal OU As Integer, ByVal PackageId As String, ByVal ReportType As String, Optional ByVal WithTemplate As Boolean = True) As String
        File.WriteAllText(Folder & "FinancialReport.ini", String.Join(vbLf, "SerName=localhost,14330", "Catlogue=FinancialReport", "UsrName=fr", "Pwd=frpw",
            "ErrorFile=" & Folder & "error.log", "OutPutGenPath=" & Folder & "out/", "TemRepPath=" & Folder & "Template.xlsm", "XmlTemplatePath=" & Folder & "Template.xml"))
        If WithTemplate Then
            Using Zip = ZipFile.Open(Folder & "Template.xlsm", ZipArchiveMode.Create), Part As New StreamWriter(Zip.CreateEntry("xl/workbook.xml").Open())
                Part.Write("<workbook><sheets><sheet name=""T_BS""/><sheet name=""T_PL""/><sheet name=""End""/></sheets></workbook>")
            End Using
        End If
        File.WriteAllText(Folder & "Template.xml", "<Template><Report Name=""T_BS""><Column Start=""5""/></Report><Report Name=""T_PL""><Column Start=""7""/></Report></Template>")

        Dim Output As New StringWriter
        Dim Standard = Console.Out
        Console.SetOut(Output)
        Try
            Program.Main({CStr(OU), PackageId, "1", ReportType, "T_BS", "2026-12-01", Folder & "FinancialReport.ini"})
        Finally
            Console.SetOut(Standard)
        End Try
        Return Output.ToString()
    End Function

    ''' <summary>
    ''' The package's status rows, oldest first.
    ''' </summary>
    Public Function Statuses(ByVal OU As Integer) As DataRow()
        Return Query("SELECT st_stage, st_gen_file, st_rpt_type, st_rpt_code FROM dtpkg_sch_status WHERE st_ou = @p0 ORDER BY st_id", OU).Select()
    End Function
End Module

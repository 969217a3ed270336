' A failed run is recorded in the database and the log file, and its transaction is rolled back.
Public Class FailureTests
    ''' <summary>
    ''' Only the status -1 stands, stage 1 and 2 being rolled back; the error row tells where.
    ''' </summary>
    Private Sub AssertRecorded(ByVal Folder As String, ByVal OU As Integer, ByVal OccuredAt As String)
        Dim Status = Fixture.Statuses(OU)
        Assert.NotEmpty(Status)
        ' The run's stage 1 and 2 rows are rolled back, so only -1 rows remain.
        Assert.All(Status, Sub(Row) Assert.Equal(-1, CInt(Row("st_stage"))))
        ' err_occured_at names the step that failed, and the same name must also appear in the
        ' error.log that the settings file points to.
        Assert.Contains(OccuredAt, Fixture.Query("SELECT err_occured_at FROM dtpkg_error_log WHERE err_ou = @p0", OU).Select().Select(Function(Row) Row(0).ToString))
        Assert.Contains(OccuredAt, File.ReadAllText(Folder & "error.log"))
    End Sub

    <Fact>
    Public Sub MissingTemplate()
        Dim Folder = Fixture.NewFolder()
        Dim OU = Fixture.NewPackage("PKG", "MONTHLY", "127.0.0.1:2121/FTP", "frpw", "ftp")
        ' No Template.xlsm is written, so opening the template fails.
        Fixture.Run(Folder, OU, "PKG", "MONTHLY", WithTemplate:=False)

        AssertRecorded(Folder, OU, "Open template report")
    End Sub

    <Fact>
    Public Sub FailedFtpValidationKeepsTheWorkbookUnderATimestampedName()
        Dim Folder = Fixture.NewFolder()
        ' The password is not the FTP service's frpw, so validation fails before upload.
        Dim OU = Fixture.NewPackage("PKG", "MONTHLY", "127.0.0.1:2121/FTP", "wrong", "ftp")
        Fixture.Run(Folder, OU, "PKG", "MONTHLY")

        AssertRecorded(Folder, OU, "FTP Validate")
        ' Exactly one file must be left in out, named Pkg_<OU>_<digits>.xlsx.
        Assert.Collection(Directory.GetFiles(Folder & "out"), Sub(Name) Assert.Matches("/Pkg_" & OU & "_\d+\.xlsx$", Name))
    End Sub

    <Fact>
    Public Sub FailedSheetIsNotUploaded()
        Dim Folder = Fixture.NewFolder()
        Dim OU = Fixture.NewPackage("PKG", "MONTHLY", "127.0.0.1:2121/FTP", "frpw", "ftp")
        ' The template has no sheet T_QX to copy.
        Fixture.Query("INSERT IGNORE INTO dtpkg_qk_code_mst VALUES ('T_QX', 't_out_rows')")
        ' Template.xml has no Report entry for T_QX either, and the run stops at "Reading XML
        ' Data".
        Fixture.Query("INSERT INTO dtpkg_sch_dtl VALUES (@p0, 'PKG', '1', 'T_QX', 'QX_Dec', '2026-12-31', 'MONTHLY')", OU)
        Fixture.Run(Folder, OU, "PKG", "MONTHLY")

        AssertRecorded(Folder, OU, "Reading XML Data")
        ' A failed sheet stops the run before anything reaches the FTP folder.
        Assert.False(File.Exists(Fixture.FtpFolder & "Pkg_" & OU & ".xlsx"))
    End Sub

    <Fact>
    Public Sub FailedUploadToAShare()
        Dim Folder = Fixture.NewFolder()
        ' The nosuchshare folder is never created, so delivery fails, and even without an FTP
        ' server the step is logged as "FTP Upload".
        Dim OU = Fixture.NewPackage("PKG", "MONTHLY", "localhost" & Folder.Replace("/", "\") & "nosuchshare", "", Nothing)
        Fixture.Run(Folder, OU, "PKG", "MONTHLY")

        AssertRecorded(Folder, OU, "FTP Upload")
    End Sub
End Class

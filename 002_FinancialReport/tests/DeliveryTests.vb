' A package generated and delivered, through the program's start.
Public Class DeliveryTests
    <Fact>
    Public Sub NonAccrualPackageIsGeneratedAndSentByFtp()
        Dim Folder = Fixture.NewFolder()
        Dim OU = Fixture.NewPackage("PKG", "MONTHLY", "127.0.0.1:2121/FTP", "frpw", "ftp")
        Dim Output = Fixture.Run(Folder, OU, "PKG", "MONTHLY")

        ' The 5 is T_BS's Column Start in Template.xml, and the parameters are PackageId, due
        ' date, report code, sheet code, run number and report type, joined by '|'; the last
        ' argument is GetVersion's yy.MM version.
        Assert.Contains("Run GenerateReport(T_BS, BS_Dec, 5, PKG|2026-12-31|T_BS|BS_Dec|1|MONTHLY, " & Date.Now.ToString("yy.MM") & ")", Output)
        ' T_PL's output SP returns no row, so no GenerateReport runs for that sheet.
        Assert.DoesNotContain("GenerateReport(T_PL", Output)
        ' Both sheets go to a single HideTemplate call, separated by "; ".
        Assert.Matches("Run HideTemplate\(.*T_BS; T_PL.*, False\)", Output)
        Dim Status = Fixture.Statuses(OU)
        ' A delivered package leaves stage 1 and then stage 2.
        Assert.Equal({1, 2}, Status.Select(Function(Row) CInt(Row("st_stage"))))
        Assert.Equal("Pkg_" & OU & ".xlsx", Status(1)("st_gen_file"))
        ' The file in the FTP folder has the template's exact bytes, and the .xlsm working copy in
        ' out is gone.
        Assert.Equal(File.ReadAllBytes(Folder & "Template.xlsm"), File.ReadAllBytes(Fixture.FtpFolder & "Pkg_" & OU & ".xlsx"))
        Assert.False(File.Exists(Folder & "out/Pkg_" & OU & ".xlsm"))
    End Sub

    <Fact>
    Public Sub AccrualPackageIsNamedAfterItsIdAndRecordedWithTypeAndCode()
        Dim Folder = Fixture.NewFolder()
        ' The random suffix keeps PackageId.xlsx unique in the FTP folder that every test shares.
        Dim PackageId = "ACC" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim OU = Fixture.NewPackage(PackageId, "ACCRUAL", "127.0.0.1:2121/FTP", "frpw", "ftp")
        Fixture.Run(Folder, OU, PackageId, "ACCRUAL")

        Dim Status = Fixture.Statuses(OU)
        ' For ACCRUAL, the status rows carry type and report code, and the file name is filled in
        ' only at stage 2.
        Assert.Equal({"1|ACCRUAL|T_BS|", "2|ACCRUAL|T_BS|" & PackageId & ".xlsx"}, Status.Select(Function(Row) String.Join("|", Row("st_stage"), Row("st_rpt_type"), Row("st_rpt_code"), Row("st_gen_file"))))
        Assert.True(File.Exists(Fixture.FtpFolder & PackageId & ".xlsx"))
    End Sub

    <Fact>
    Public Sub ARowWithNoFtpServerDeliversToAUncShare()
        Dim Folder = Fixture.NewFolder()
        Directory.CreateDirectory(Folder & "share")
        ' With no server name, the path is used as a host-prefixed UNC share written with
        ' backslashes.
        Dim OU = Fixture.NewPackage("PKG", "MONTHLY", "localhost" & Folder.Replace("/", "\") & "share", "", Nothing)
        Fixture.Run(Folder, OU, "PKG", "MONTHLY")

        Assert.True(File.Exists(Folder & "share/Pkg_" & OU & ".xlsx"))
        Assert.Equal(2, CInt(Fixture.Statuses(OU).Last()("st_stage")))
    End Sub
End Class

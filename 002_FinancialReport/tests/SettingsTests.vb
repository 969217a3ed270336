' The settings file, the connection strings and the version passed to the macro.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests here change the shared GI fields and Console.Out, which is why the assembly runs them one
''' at a time.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub ReadsKeyValueLinesAndLogsAMissingFile()
        Dim Folder = Fixture.NewFolder()
        ' Each line is Key=Value, and the value is looked up by its key.
        File.WriteAllText(Folder & "a.ini", "SerName=db1" & vbLf & "Pwd=x" & vbLf)
        Dim Settings = INIAccess.Get_INIData(Folder & "a.ini")
        Assert.Equal("db1", Settings("SerName"))
        Assert.Equal("x", Settings("Pwd"))

        ' A missing settings file is logged before any settings are read, so the log path has to
        ' be set in advance.
        GI.ErrorFile = Folder & "error.log"
        Program.Main({"1", "P", "1", "MONTHLY", "R", "2026-12-01", Folder & "missing.ini"})
        Assert.Contains("configuration file not found", File.ReadAllText(Folder & "error.log"))

        ' A blank line makes the file invalid, so Get_INIData returns Nothing and logs the file's
        ' path.
        File.WriteAllText(Folder & "b.ini", "SerName=db1" & vbLf & vbLf)
        Assert.Null(INIAccess.Get_INIData(Folder & "b.ini"))
        Assert.Contains(Folder & "b.ini", File.ReadAllText(Folder & "error.log"))
    End Sub

    <Fact>
    Public Sub BuildsASqlLoginOrIntegratedSecurity()
        GI.SerName = "srv,1433"
        GI.Catlogue = "Reports"
        GI.UsrName = "fr"
        GI.Pwd = "pw"
        Assert.Equal("Data Source=srv,1433;database=Reports;UID=fr;PWD=pw", GetConnStr())
        ' A whitespace-only UsrName counts as no login, so integrated security is used.
        GI.UsrName = "  "
        Assert.Equal("Data Source=srv,1433;database=Reports;Integrated Security=sspi", GetConnStr())
    End Sub

    <Fact>
    Public Sub GivesTheVersionAsYearAndMonth()
        GetVersion()
        ' The version is the current date as yy.MM, for example 26.12 in December 2026.
        Assert.Equal(Date.Now.ToString("yy.MM"), GI.getVersionNo)
    End Sub
End Class

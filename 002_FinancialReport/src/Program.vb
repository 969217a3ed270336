''' <summary>
''' The start: FinancialReport OU PackageId RunNumber ReportType ReportCode ScheduleDate [SettingsFile].
''' The settings file defaults to FinancialReport.ini beside the program.
''' </summary>
Public Module Program
    ''' <summary>
    ''' Args(0) to Args(5) must all be present, and Args(6) may name another settings file; CInt and
    ''' CDate throw on text they cannot convert, and CDate reads the date in the current culture.
    ''' </summary>
    Public Sub Main(ByVal Args() As String)
        IniDic = Get_INIData(If(Args.Length > 6, Args(6), AppDomain.CurrentDomain.BaseDirectory & "FinancialReport.ini"))
        ' When the settings file is missing, the failure is logged to the ErrorFile default, and
        ' the run ends before any argument is parsed.
        If IniDic Is Nothing Then Exit Sub
        GI.SerName = IniDic("SerName")
        GI.Catlogue = IniDic("Catlogue")
        GI.UsrName = IniDic("UsrName")
        GI.Pwd = IniDic("Pwd")
        ' From here on, errors go to the log that the settings file names.
        GI.ErrorFile = IniDic("ErrorFile")
        GI.OutPutGenPath = IniDic("OutPutGenPath")
        GI.TemRepPath = IniDic("TemRepPath")
        GI.XmlTemplatePath = IniDic("XmlTemplatePath")
        ' GetConnStr needs the four fields above, so it must come after them.
        GI.Connstr = GetConnStr()
        GetVersion()

        Dim Report As New GenerateReport
        ' Only this copy gets the OLE DB provider prefix; GI.Connstr stays a plain SqlClient
        ' string.
        Report.ConStr = "Provider=SQLOLEDB;" & GI.Connstr
        Report.PI.OUInstance = CInt(Args(0))
        Report.PI.PackageId = Args(1)
        Report.PI.RunNumber = Args(2)
        Report.PI.ReportType = Args(3)
        Report.PI.ReportCode = Args(4)
        Report.PI.SchDate = CDate(Args(5))
        Report.GenReport()
    End Sub
End Module

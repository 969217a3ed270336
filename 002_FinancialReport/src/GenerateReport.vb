' Builds a report workbook from an Excel template, fills one sheet per output-procedure row by
' running workbook macros over ADO recordsets, saves it as .xlsx and uploads it by FTP or to a UNC
' share. GenReport drives the run: it opens the ADO connection and transaction that
' ReportGeneration, Update and NewAdoCommand reuse through AdoConn. It also keeps exApp and exWB
' open across those calls, so ReportGeneration needs the workbook GenReport opened. ErrorOccuredAt
' is a shared step label that GenReport and its helpers overwrite, so the catch can log where a
' failure happened. Any error sets IsError, which rolls the transaction back and moves the output
' aside under a timestamped name.
Imports System.Data.SqlClient

Public Class GenerateReport

    ''' <summary>
    ''' Created and opened by GenReport and then used by ReportGeneration, Update and NewAdoCommand,
    ''' so those helpers only work after GenReport has opened it.
    ''' </summary>
    Friend AdoConn As ADODB.Connection
    ''' <summary>
    ''' Read only when GenReport opens AdoConn, so it must be set before that call; the data-access
    ''' calls use GI.Connstr instead.
    ''' </summary>
    Friend ConStr As String
    Friend PI As New INIAccess.PackageInformation
    ''' <summary>
    ''' The live Excel instance and workbook stay open from the template open in GenReport through
    ''' every ReportGeneration call, and are released after the final save.
    ''' </summary>
    Dim exApp As Microsoft.Office.Interop.Excel.Application
    Dim exWB As Microsoft.Office.Interop.Excel.Workbook
    ''' <summary>
    ''' GenReport, ReportGeneration and Update overwrite this label before each step, and
    ''' GenReport's catch logs it. After Update returns, its label "Status Updation" stays in place
    ''' until GenReport sets the next one.
    ''' </summary>
    Dim ErrorOccuredAt As String

    Friend Sub GenReport()
        Dim Rst As ADODB.Recordset
        Dim IsError As Boolean = False
        Dim Stp As Integer
        Dim SaveExcelFormat As Microsoft.Office.Interop.Excel.XlFileFormat
        Dim CheckCompat As Boolean
        Dim DisplayAlert As Boolean
        Dim tblPackageDetails As DataTable
        Dim tblTemp As DataTable
        Try
            ErrorOccuredAt = "Establish DB connection"
            AdoConn = New ADODB.Connection
            AdoConn.ConnectionString = ConStr
            ' A timeout of 0 lets the connect attempt and every command wait without limit.
            AdoConn.CommandTimeout = 0
            AdoConn.ConnectionTimeout = 0
            AdoConn.CursorLocation = ADODB.CursorLocationEnum.adUseServer
            AdoConn.Open()
            ' All ADO work of the run, including the status updates and the output procedures,
            ' runs inside this transaction. It is committed only if IsError is still False at the
            ' end.
            AdoConn.BeginTrans()
            AdoConn.Properties("Multiple Connections").Value = False

            ErrorOccuredAt = "Processing Data"

            ' 'Here getting the package name and configuring the file name
            If PI.ReportType = "ACCRUAL" Then
                PI.ExcelName = PI.PackageId
                PI.RepFileName = GI.OutPutGenPath & PI.ExcelName & ".xlsx"
                PI.RepTempFileName = GI.OutPutGenPath & PI.ExcelName & ".xlsm"
            Else
                tblPackageDetails = obj_DL.Getfilename(GI.Connstr, PI.OUInstance, PI.SchDate)

                PI.ExcelName = tblPackageDetails.Rows(0).Item(0).ToString
                tblPackageDetails.Clear()
                PI.RepFileName = GI.OutPutGenPath & PI.ExcelName & ".xlsx"
                PI.RepTempFileName = GI.OutPutGenPath & PI.ExcelName & ".xlsm"
            End If

            ErrorOccuredAt = "Open New Excel Work Book"

            ' An older report with the same name is moved to a timestamped name so the new one can
            ' use RepFileName. The Delete runs only if the file is still there after the move.
            If System.IO.File.Exists(PI.RepFileName) Then
                System.IO.File.Move(PI.RepFileName, GI.OutPutGenPath & PI.ExcelName & "_" & Format(Now(), "yyMMddHHmmsss") & ".xlsx")
                If System.IO.File.Exists(PI.RepFileName) Then
                    System.IO.File.Delete(PI.RepFileName)
                End If
            End If

            ' The working .xlsm is removed unless it is the template itself, so the template copy
            ' below starts from the template's content.
            If System.IO.File.Exists(PI.RepTempFileName) And PI.RepTempFileName <> GI.TemRepPath Then
                System.IO.File.Delete(PI.RepTempFileName)
            End If

            ' Windowless Excel processes are ended before a new instance is started for this run.
            CloseExcelWorkBook()
            exApp = New Microsoft.Office.Interop.Excel.Application

            ' The template is copied to the .xlsm path and that copy is opened. The template
            ' itself is opened only if the copy did not appear. Without a template, exWB stays
            ' unset, so the next step fails and the catch handles it under the "Save Excel File"
            ' label, which also shuts Excel down.
            If System.IO.File.Exists(GI.TemRepPath) Then
                System.IO.File.Copy(GI.TemRepPath, PI.RepTempFileName, True)
                If System.IO.File.Exists(PI.RepTempFileName) Then
                    exWB = exApp.Workbooks.Open(PI.RepTempFileName)
                Else
                    exWB = exApp.Workbooks.Open(GI.TemRepPath)
                End If
            Else
                IsError = True
                Errorlog("Excel template file is not availabe (" & GI.TemRepPath & ")", "Open template report", PI.OUInstance, PI.PackageId, PI.RunNumber, PI.ReportType, PI.ReportCode)
            End If

            ErrorOccuredAt = "Save Excel File"

            ' The current save format, compatibility check and alert setting are saved here and
            ' restored after the final save. With alerts off, SaveAs overwrites an existing file
            ' without prompting.
            SaveExcelFormat = exWB.Application.DefaultSaveFormat
            CheckCompat = exWB.CheckCompatibility
            DisplayAlert = exWB.Application.DisplayAlerts
            exWB.Application.DefaultSaveFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel8
            exWB.CheckCompatibility = False
            exWB.Application.DisplayAlerts = False
            ' The macro-enabled format keeps the macros that Run calls below.
            exWB.SaveAs(PI.RepTempFileName, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled)

            'to update column
            If Update(1, PI.OUInstance, PI.PackageId, PI.RunNumber, PI.ReportType, PI.ReportCode, "null") = True Then
                ' Each row gives one output procedure with its report code, due date, type and
                ' sheet code. The rows are handled in table order, and each adds one sheet before
                ' "End".
                tblPackageDetails = obj_DL.GetOutSPdetails(GI.Connstr, PI.OUInstance, PI.RunNumber, PI.PackageId)
                If tblPackageDetails.Rows.Count > 0 Then
                    ' A failed sheet fails the run at the step that ReportGeneration left in
                    ' ErrorOccuredAt, before anything is uploaded.
                    For Stp = 0 To tblPackageDetails.Rows.Count - 1
                        If ReportGeneration(tblPackageDetails.Rows(Stp).Item("qk_rpt_output_sp").ToString, PI.OUInstance, tblPackageDetails.Rows(Stp).Item("sch_rpt_code").ToString, tblPackageDetails.Rows(Stp).Item("sch_due_date"), PI.PackageId, tblPackageDetails.Rows(Stp).Item("sch_rpt_type").ToString, tblPackageDetails.Rows(Stp).Item("sch_sheet_code").ToString, PI.RunNumber, GI.getVersionNo) = False Then
                            Throw New Exception("Report generation failed for sheet " & tblPackageDetails.Rows(Stp).Item("sch_sheet_code").ToString)
                        End If
                    Next
                End If
            End If
            'for update column
            If Update(2, PI.OUInstance, PI.PackageId, PI.RunNumber, PI.ReportType, PI.ReportCode, PI.ExcelName & ".xlsx") = False Then
                IsError = True
                Errorlog("Stage 2", "Status updation failed", 0)
            End If
            ErrorOccuredAt = "Hide excel template sheet"

            ' All report codes from the code master are passed as a recordset, together with the
            ' current IsError, to the HideTemplate macro before the final save.
            Dim sSQL As String = "SELECT qk_rpt_code FROM dtpkg_qk_code_mst"
            Rst = AdoConn.Execute(sSQL)
            exApp.Run("HideTemplate", Rst, IsError)
            Rst = Nothing

            ErrorOccuredAt = "Save Excel File - 2"

            ' The later Save writes to this macro-free .xlsx, not to the .xlsm.
            exWB.SaveAs(PI.RepFileName, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
            exWB.Save()
            ' Restores the three settings captured before the first SaveAs.
            exWB.Application.DefaultSaveFormat = SaveExcelFormat
            exWB.Application.DisplayAlerts = DisplayAlert
            exWB.CheckCompatibility = CheckCompat
            exWB.Close(False)
            If exApp.Workbooks.Count > 0 Then
                exApp.Workbooks.Close()
                exApp.Quit()
            End If
            ReleaseComObject(exWB)
            exApp.Quit()
            ReleaseComObject(exApp)
            exWB = Nothing
            exApp = Nothing

            ' Ends any windowless Excel left after Quit, so no automation instance from this run
            ' keeps running.
            CloseExcelWorkBook()

            ErrorOccuredAt = "Stage 3 Status updation"

            ErrorOccuredAt = "Upload File"
            Dim FtpoutputPath As String
            If PI.ReportType = "ACCRUAL" Then
                FtpoutputPath = "JV"
            Else
                FtpoutputPath = "REP"
            End If

            ErrorOccuredAt = "Fetch FTP Information"
            PI.FTPPath = ""
            ' Only the first settings row is read. With no row, FTPPath stays empty and the share
            ' branch gets a bare file name, which Uri rejects; the upload then returns False and
            ' sets IsError.
            tblTemp = obj_DL.GetFTPInfo(GI.Connstr, PI.OUInstance, PI.ReportType)
            If tblTemp.Rows.Count > 0 Then
                PI.FTPPath = tblTemp.Rows(0).Item("FTPPath").ToString
                PI.FtpUser = tblTemp.Rows(0).Item("DFSET_UPLOADUSR_NAME").ToString
                PI.FtpPwd = tblTemp.Rows(0).Item("DFSET_UPLOADUSR_PWD").ToString
                ' Searching only the last character appends "/" when it is missing, so "host/out"
                ' becomes "host/out/". An empty path would give a start index of -1 and throw.
                If PI.FTPPath.IndexOf("/", PI.FTPPath.Length - 1, 1) = -1 Then
                    PI.FTPPath = PI.FTPPath & "/"
                End If
                If tblTemp.Rows(0).Item("dfset_ofmsftp_servername").ToString.Length > 0 Then
                    PI.FTPPath = "ftp://" + PI.FTPPath
                Else
                    PI.FTPPath = "\\" & PI.FTPPath
                End If

            End If
            tblTemp.Clear()

            ' FTP targets are first checked with a directory listing. Share targets are uploaded
            ' straight away through WebClient, whose Uri turns the UNC path into a file URI.
            If PI.FTPPath.StartsWith("ftp://") Then
                If PI.FTPPath.Length > 0 Then
                    If FTPValidate(PI.FTPPath, PI.FtpUser, PI.FtpPwd, PI.OUInstance, PI.PackageId, PI.RunNumber) = False Then
                        IsError = True
                        Errorlog("FTP Path '" & PI.FTPPath & "' is invalied or Login Credentials is incorrect", "FTP Validate", PI.OUInstance, PI.PackageId, PI.RunNumber, PI.ReportType, PI.ReportCode)
                    Else
                        ' After a successful upload, only the working .xlsm is removed; the local
                        ' .xlsx stays unless the run has an error.
                        If uploadFileUsingFTP(PI.FTPPath & PI.ExcelName & ".xlsx", PI.RepFileName, PI.FtpUser, PI.FtpPwd, PI.OUInstance, PI.PackageId, PI.RunNumber) = True Then
                            If System.IO.File.Exists(PI.RepTempFileName) Then
                                System.IO.File.Delete(PI.RepTempFileName)
                            End If
                        Else
                            IsError = True
                        End If
                    End If

                End If
            Else
                If uploadFileUsingFTP(PI.FTPPath & PI.ExcelName & ".xlsx", PI.RepFileName, PI.FtpUser, PI.FtpPwd, PI.OUInstance, PI.PackageId, PI.RunNumber) = True Then
                    If System.IO.File.Exists(PI.RepTempFileName) Then
                        System.IO.File.Delete(PI.RepTempFileName)
                    End If
                Else
                    IsError = True
                End If
            End If
            ' On any error, the .xlsx is copied to a timestamped name and the original is deleted,
            ' so RepFileName never remains after a failed run.
            If IsError And System.IO.File.Exists(PI.RepFileName) Then
                System.IO.File.Copy(PI.RepFileName, GI.OutPutGenPath & PI.ExcelName & "_" & Format(Now(), "yyMMddHHmmsss") & ".xlsx")
                If System.IO.File.Exists(PI.RepFileName) Then
                    System.IO.File.Delete(PI.RepFileName)
                End If
            End If

            ' The .xlsm is removed on every path that reaches here, whether or not the upload
            ' worked.
            If System.IO.File.Exists(PI.RepTempFileName) Then
                System.IO.File.Delete(PI.RepTempFileName)
            End If

        Catch ex As Exception
            IsError = True
            Errorlog(ex.Message, ErrorOccuredAt, PI.OUInstance, PI.PackageId, PI.RunNumber, PI.ReportType, PI.ReportCode)
            If ErrorOccuredAt = "Save Excel File" Then
                exWB?.Close(False)
                ReleaseComObject(exWB)
                exApp.Quit()
                ReleaseComObject(exApp)
                exWB = Nothing
                exApp = Nothing
                CloseExcelWorkBook()

            End If

        End Try

        ' The rollback undoes the status updates and output-procedure work done on AdoConn. Rows
        ' written by InsertError use their own connection and are kept.
        If IsError Then
            If AdoConn.State = ADODB.ObjectStateEnum.adStateOpen Then
                AdoConn.RollbackTrans()
            End If
            If System.IO.File.Exists(PI.RepFileName) Then
                System.IO.File.Move(PI.RepFileName, GI.OutPutGenPath & PI.ExcelName & "_" & Format(Now(), "yyMMddHHmmsss") & ".xlsx")
                If System.IO.File.Exists(PI.RepFileName) Then
                    System.IO.File.Delete(PI.RepFileName)
                End If

            End If
        End If

        If IsError = False And AdoConn.State = ADODB.ObjectStateEnum.adStateOpen Then
            AdoConn.CommitTrans()
        End If

        ' The connection is closed in every outcome, after either the commit or the rollback.
        If AdoConn.State = ADODB.ObjectStateEnum.adStateOpen Then
            AdoConn.Close()
        End If

    End Sub
    ''' <summary>
    ''' Copies the RepCode sheet before "End" and renames the copy to SheetCode. Both sheets must
    ''' exist and SheetCode must be a new sheet name. A failure is logged and returns False.
    ''' </summary>
    Friend Function ReportGeneration(ByVal Spname As String, ByVal RefOu As Integer, ByVal RepCode As String, ByVal Duedate As Date, _
                              ByVal RefID As String, ByVal RepType As String, ByVal SheetCode As String, ByVal Run_number As String, ByVal tVersionNo As String) As Boolean

        Dim mStrExecuteQry As String
        Dim xmlData As String
        Dim BARst As ADODB.Recordset
        Dim RecordsAffected As Object = Nothing
        Try
            ErrorOccuredAt = "Reading XML Data"

            xmlData = ""
            ' GetXMLdata fills xmlData with the first attribute of the report's Column node. On
            ' failure it only logs, so xmlData stays empty and generation goes on.
            GetXMLdata(GI.XmlTemplatePath, RepCode, xmlData)

            ' Excel names the copy with " (2)" added, so copying "R1" gives "R1 (2)", which is
            ' then selected and renamed to SheetCode.
            exWB.Sheets(RepCode).copy(Before:=exWB.Sheets("End"))
            exWB.Sheets(RepCode & " (2)").select()
            exWB.Sheets(RepCode & " (2)").name = SheetCode

            ErrorOccuredAt = "Executing Output SP [" & Spname & "]"
            ' The six positional parameters are bound in this order: RefID, due date as yyyy-MM-dd
            ' text, RepCode, SheetCode, Run_number and RepType. All of them are strings, so each
            ' binds as text.
            mStrExecuteQry = "Exec " & Spname & " ?, ?, ?, ?, ?, ?"

            BARst = NewAdoCommand(mStrExecuteQry, RefID, Format(Duedate, "yyyy-MM-dd"), RepCode, SheetCode, Run_number, RepType).Execute(RecordsAffected)
            ' The macro runs only when the procedure returned rows. An empty result leaves the
            ' copied sheet unfilled and still counts as success.
            If BARst.EOF = False Then
                Try
                    ErrorOccuredAt = "Macro Execution"

                    exApp.Run("GenerateReport", RepCode, SheetCode, xmlData, BARst, tVersionNo)


                Catch ex As Exception
                    ' These two-argument Errorlog calls leave Rep_ref as "##", so macro and
                    ' generation errors go only to the error file and are not written to the
                    ' database.
                    Errorlog(ex.ToString, "Macro Execution")
                    Return False
                End Try
            End If
            BARst = Nothing

        Catch ex As Exception
            Errorlog(ex.ToString, "Report Generation")
            Return False
        End Try
        Return True
    End Function
    Sub GetXMLdata(ByVal Path As String, ByVal Rpt_name As String, ByRef MulstartRow As String)
        Try
            Dim xmlDom As New Xml.XmlDocument
            Dim ReportNode As Xml.XmlNode
            Dim MulInfoNode As Xml.XmlNode
            Dim sheetName As String

            xmlDom.Load(Path)
            ReportNode = xmlDom.SelectSingleNode("/Template/Report[@Name='" & Rpt_name & "']")
            sheetName = ReportNode.Attributes.Item(0).Value

            MulInfoNode = xmlDom.SelectSingleNode("/Template/Report[@Name='" & Rpt_name & "'] /Column")
            MulstartRow = MulInfoNode.Attributes.Item(0).Value
        Catch ex As Exception
            Errorlog(ex.ToString, "Reading Xml")
        End Try

    End Sub
    ''' <summary>
    ''' Uploads the local file to the full target URI with WebClient and returns True. The empty
    ''' WebProxy means no system proxy is applied. Any exception is logged with the package
    ''' reference, which also writes it to the database unless Rep_ref is "##", and the function
    ''' returns False.
    ''' </summary>
    Friend Function uploadFileUsingFTP(ByVal CompleteFTPPath As String, ByVal CompleteLocalPath As String, Optional ByVal UName As String = "", Optional ByVal PWD As String = "", Optional ByVal Rep_Ou As Integer = 0, Optional ByVal Rep_ref As String = "##", Optional ByVal Rep_Runno As String = "##") As Boolean
        Dim File As New System.Net.WebClient
        Try
            With File
                .Credentials = New System.Net.NetworkCredential(UName, PWD)
                .Proxy = New System.Net.WebProxy
                .UploadFile(New System.Uri(CompleteFTPPath), CompleteLocalPath)
            End With

            Return True
        Catch ex As Exception

            Errorlog(ex.ToString, "FTP Upload", Rep_Ou, Rep_ref, Rep_Runno)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends an FTP directory listing request to the path and returns True when a response comes
    ''' back. Any WebException returns False, including an unavailable-file reply. Other exceptions
    ''' are not caught here and reach GenReport's catch.
    ''' </summary>
    Friend Function FTPValidate(ByVal CompleteFTPPath As String, Optional ByVal UName As String = "", Optional ByVal PWD As String = "", Optional ByVal Rep_Ou As Integer = 0, Optional ByVal Rep_ref As String = "##", Optional ByVal Rep_Runno As String = "##") As Boolean
        Dim request As Net.FtpWebRequest = Net.WebRequest.Create(CompleteFTPPath)
        request.Credentials = New Net.NetworkCredential(UName, PWD)
        request.Method = Net.WebRequestMethods.Ftp.ListDirectory
        FTPValidate = True

        Try
            Using resp As Net.FtpWebResponse = request.GetResponse
                FTPValidate = True
            End Using
            FTPValidate = True
        Catch ex As Net.WebException
            FTPValidate = False
            Dim response As Net.FtpWebResponse = ex.Response
            If response IsNot Nothing AndAlso response.StatusCode = Net.FtpStatusCode.ActionNotTakenFileUnavailable Then

                FTPValidate = False
            End If

        End Try
    End Function
    ''' <summary>
    ''' Picks the status procedure from PI.ReportType rather than the ReportType argument, and
    ''' ACCRUAL takes ReportCode from PI. Stage 1 sends SQL null as the file name and other stages
    ''' send genfile. The stage goes as text, so 2 becomes "2". The command runs on AdoConn inside
    ''' GenReport's transaction.
    ''' </summary>
    Friend Function Update(ByVal stage As Integer, ByVal Ref_ou As Integer, ByVal Ref_id As String, ByVal run_number As String, ByVal ReportType As String, ByVal ReportCode As String, ByVal genfile As String) As Boolean
        ErrorOccuredAt = "Status Updation"
        Dim strQuery As String = ""
        Dim Values() As Object = {}
        Dim RecordsAffected As Object = Nothing
        If PI.ReportType = "ACCRUAL" Then
            If stage = 1 Then
                strQuery = "exec jv_accr_status_update_sp ?, ?, ?, ?, ?, ?, null "
                Values = New Object() {CStr(stage), Ref_ou, Ref_id, run_number, PI.ReportType, PI.ReportCode}
            ElseIf stage = 2 Then
                strQuery = "exec jv_accr_status_update_sp ?, ?, ?, ?, ?, ?, ?"
                Values = New Object() {CStr(stage), Ref_ou, Ref_id, run_number, PI.ReportType, PI.ReportCode, genfile}
            End If
        Else
            If stage = 1 Then
                strQuery = "exec dtpkp_sch_status_update_sp ?, ?, ?, ?, null"
                Values = New Object() {CStr(stage), Ref_ou, Ref_id, run_number}
            Else
                strQuery = "exec dtpkp_sch_status_update_sp ?, ?, ?, ?, ?"
                Values = New Object() {CStr(stage), Ref_ou, Ref_id, run_number, genfile}
            End If
        End If
        NewAdoCommand(strQuery, Values).Execute(RecordsAffected)

        Return True
    End Function
    ''' <summary>
    ''' Builds a text command on AdoConn with one positional input parameter per value, in order.
    ''' Integer values bind as adInteger. Everything else binds as adVarWChar sized to its text,
    ''' with a minimum of 1, so Nothing becomes an empty string of size 1 and "PKG01" has size 5.
    ''' </summary>
    Private Function NewAdoCommand(ByVal CommandText As String, ByVal ParamArray Values() As Object) As ADODB.Command
        Dim Cmd As New ADODB.Command
        Dim Value As Object
        Cmd.ActiveConnection = AdoConn
        Cmd.CommandText = CommandText
        Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        Cmd.CommandTimeout = 0
        For Each Value In Values
            If TypeOf Value Is Integer Then
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, Value))
            Else
                Dim Text As String = If(Value Is Nothing, "", Value.ToString)
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Text.Length), Text))
            End If
        Next
        Return Cmd
    End Function
    ''' <summary>
    ''' Logs the error through dtpkp_error_log_sp and then sends a stage "-1" status update. Both
    ''' commands use one parameter set on a separate SqlClient connection, so the rows stay even
    ''' when GenReport rolls back AdoConn. The procedure follows rep_type, while the report code
    ''' comes from PI.ReportCode. If either command fails, only the exception message goes to the
    ''' error file.
    ''' </summary>
    Friend Sub InsertError(ByVal ErrMsg As String, ByVal ErrOccuredAt As String, ByVal Rep_Ou As Integer, ByVal Rep_ref As String, ByVal Rep_Runno As String, ByVal rep_type As String, ByVal ReportCode As String)

        Dim SQLCmd As New SqlCommand
        Dim strcon As SqlConnection
        Dim errInsQry As String
        Dim strQuery As String
        errInsQry = "exec dtpkp_error_log_sp @RepOu, @RepRef, @RepRunno, @ErrMsg, @ErrOccuredAt"
        If rep_type = "ACCRUAL" Then
            strQuery = "exec jv_accr_status_update_sp @Stage, @RepOu, @RepRef, @RepRunno, @RepType, @ReportCode, null"
        Else
            strQuery = "exec dtpkp_sch_status_update_sp @Stage, @RepOu, @RepRef, @RepRunno, null"
        End If
        Try

            strcon = New SqlConnection
            strcon.ConnectionString = GI.Connstr
            strcon.Open()
            SQLCmd.Connection = strcon
            SQLCmd.Parameters.AddWithValue("@Stage", CStr(-1))
            SQLCmd.Parameters.AddWithValue("@RepOu", Rep_Ou)
            SQLCmd.Parameters.AddWithValue("@RepRef", If(Rep_ref, ""))
            SQLCmd.Parameters.AddWithValue("@RepRunno", If(Rep_Runno, ""))
            SQLCmd.Parameters.AddWithValue("@ErrMsg", If(ErrMsg, ""))
            SQLCmd.Parameters.AddWithValue("@ErrOccuredAt", If(ErrOccuredAt, ""))
            SQLCmd.Parameters.AddWithValue("@RepType", If(rep_type, ""))
            SQLCmd.Parameters.AddWithValue("@ReportCode", If(PI.ReportCode, ""))
            SQLCmd.CommandText = errInsQry
            SQLCmd.ExecuteNonQuery()
            SQLCmd.CommandText = strQuery
            SQLCmd.ExecuteNonQuery()
            strcon.Close()
        Catch Exp As Exception
            If strcon IsNot Nothing Then strcon.Close()
            SaveLog(Exp.Message, GI.ErrorFile)
        End Try


    End Sub

    ''' <summary>
    ''' Always appends the error to the error file. The default Rep_ref "##" marks a call without a
    ''' package: it adds a restart hint and skips the database. Any other Rep_ref also calls
    ''' InsertError.
    ''' </summary>
    Sub Errorlog(ByVal ErrMsg As String, ByVal ErrOccuredAt As String, Optional ByVal Rep_Ou As Integer = 0, Optional ByVal Rep_ref As String = "##", Optional ByVal Rep_Runno As String = "##", Optional ByVal rep_type As String = "", Optional ByVal ReportCode As String = "")
        If Rep_ref = "##" Then
            SaveLog("[" & Date.Now & "] - " & ErrOccuredAt & " : " & vbNewLine & ErrMsg & vbNewLine & "Configure & Restart Service", GI.ErrorFile)
        Else
            SaveLog("[" & Date.Now & "] - " & ErrOccuredAt & " : " & vbNewLine & ErrMsg & vbNewLine, GI.ErrorFile)
        End If
        If Rep_ref <> "##" Then
            InsertError(ErrMsg, ErrOccuredAt, Rep_Ou, Rep_ref, Rep_Runno, rep_type, PI.ReportCode)
        End If

    End Sub

    ''' <summary>
    ''' Calls Marshal.ReleaseComObject until the count reaches zero and ignores any error, such as a
    ''' Nothing argument. It then clears the caller's variable through ByRef.
    ''' </summary>
    Private Sub ReleaseComObject(ByRef Reference As Object)
        Try
            While (System.Runtime.InteropServices.Marshal.ReleaseComObject(Reference) > 0)
            End While
        Catch
        Finally
            Reference = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Ends every EXCEL process whose main window title is empty, whichever program started it, and
    ''' leaves windowed instances running.
    ''' </summary>
    Private Sub CloseExcelWorkBook()
        Dim myProcess As Process
        For Each myProcess In Process.GetProcessesByName("EXCEL")
            If myProcess.MainWindowTitle = "" Then
                myProcess.Kill()
            End If
        Next
    End Sub

End Class

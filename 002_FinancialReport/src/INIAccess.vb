' Holds the shared GI and obj_DL objects that the report code reads, with helpers that append log
' lines, build a SQL Server connection string from GI, parse key=value configuration files and
' build a year.month version string.
Imports System.Data.SqlClient

Module INIAccess
    Public GI As New GlobalVariable
    Public obj_DL As New DATAACCESS
    Public IniDic As New Dictionary(Of String, String)
    Public Versionno As String


    ''' <summary>
    ''' Opens the file in append mode on each call and creates it if it is missing. A write failure
    ''' throws to the caller.
    ''' </summary>
    Public Sub SaveLog(ByVal data As String, ByVal Filepath As String)
        Dim filewrite As System.IO.StreamWriter
        filewrite = New System.IO.StreamWriter(Filepath, True)
        filewrite.WriteLine(data)
        filewrite.Flush()
        filewrite.Close()

    End Sub
    Public Function GetConnStr() As String
        Dim Connstr As String

        Try

            ' A blank user name selects Windows integrated security. Otherwise the UID and PWD
            ' from GI are put into the string.
            If Trim(Gi.UsrName) = "" Then
                Connstr = "Data Source=" & GI.SerName & ";database=" & GI.Catlogue & ";Integrated Security=sspi"
            Else
                Connstr = "Data Source=" & GI.SerName & ";database=" & GI.Catlogue & ";UID=" & GI.UsrName & ";PWD=" & GI.Pwd
            End If

            Return Connstr

        Catch ex As Exception
            SaveLog(ex.Message, GI.ErrorFile)
            Return ""
        End Try

    End Function

    Public Function Get_INIData(ByVal IniFile As String) As Dictionary(Of String, String)

        Dim objWREAD As System.IO.StreamReader
        Dim line As String
        Dim strArr() As String
        Dim dic_ini As New Dictionary(Of String, String)
        Try
            If System.IO.File.Exists(IniFile) = True Then
                objWREAD = System.IO.File.OpenText(IniFile)

                Do Until objWREAD.EndOfStream
                    line = objWREAD.ReadLine

                    ' The key ends at the first "=" and the value keeps any later "=". A line
                    ' without "=" or a repeated key throws, and the catch logs it and returns
                    ' Nothing.
                    strArr = line.Split(New Char() {"="c}, 2)


                    dic_ini.Add(strArr(0), strArr(1))

                Loop
                objWREAD.Close()
                Return dic_ini
            Else
                SaveLog(" configuration file not found ", GI.ErrorFile)

            End If

            ' A missing file is logged and returns Nothing, so callers must check for it.
            Return Nothing
        Catch ex As Exception
            If objWREAD IsNot Nothing Then objWREAD.Close()
            SaveLog(ex.Message & " (" & IniFile & ")", GI.ErrorFile)
        End Try
    End Function

    ''' <summary>
    ''' Sets Versionno to the last two digits of the year, a dot and the zero-padded month, so month
    ''' 3 ends in ".03".
    ''' </summary>
    Public Sub GetVersion()
        versionno = Date.Now.Year.ToString().Substring(2, 2)
        versionno = versionno & "." & Date.Now.Month.ToString("00")

    End Sub


End Module

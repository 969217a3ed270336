Partial Module INIAccess
    ''' <summary>
    ''' The package that GenReport builds, and the file names and FTP settings found for it.
    ''' </summary>
    Public Class PackageInformation
        Public ReportType As String
        Public ReportCode As String
        Public PackageId As String
        Public OUInstance As Integer
        Public RunNumber As String
        Public SchDate As Date
        Public ExcelName As String
        Public RepFileName As String
        Public RepTempFileName As String
        Public FTPPath As String
        Public FtpUser As String
        Public FtpPwd As String
    End Class
End Module

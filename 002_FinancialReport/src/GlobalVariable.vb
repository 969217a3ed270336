''' <summary>
''' The settings that Sub Main reads from the settings file, and the connection string built from
''' them.
''' </summary>
Class GlobalVariable
    Public SerName As String
    Public Catlogue As String
    Public UsrName As String
    Public Pwd As String
    ' Used until the settings file names another, so that a missing settings file is logged.
    Public ErrorFile As String = AppDomain.CurrentDomain.BaseDirectory & "FinancialReport.log"
    Public OutPutGenPath As String
    Public TemRepPath As String
    Public XmlTemplatePath As String
    Public Connstr As String

    ''' <summary>
    ''' The version that GetVersion sets in INIAccess.Versionno.
    ''' </summary>
    Public ReadOnly Property getVersionNo As String
        Get
            Return Versionno
        End Get
    End Property
End Class

' Exposes application settings from AppSettings as shared fields, read once when the class is
' first used. A missing key makes ToString fail inside the type initializer, so every later access
' to Configs throws. TimeLine and IsCommentAlert are parsed, so their values must be a number and
' "True" or "False" (any case).
Imports Microsoft.VisualBasic

Public Class Configs
    Public Shared SiteID As String = System.Configuration.ConfigurationManager.AppSettings("SiteID").ToString()
    Public Shared WebName As String = System.Configuration.ConfigurationManager.AppSettings("WebName").ToString()
    Public Shared WebTitle As String = System.Configuration.ConfigurationManager.AppSettings("WebTitle").ToString()
    Public Shared WebDescription As String = System.Configuration.ConfigurationManager.AppSettings("WebDescription").ToString()
    Public Shared HomeUrl As String = System.Configuration.ConfigurationManager.AppSettings("HomeUrl").ToString()
    Public Shared UpUrl As String = System.Configuration.ConfigurationManager.AppSettings("UpUrl").ToString()
    Public Shared FolderUPImage As String = System.Configuration.ConfigurationManager.AppSettings("FolderUPImage").ToString()

    Public Shared ConnectionString As String = System.Configuration.ConfigurationManager.AppSettings("ConnectionString").ToString()
    Public Shared ConnectionStringUp As String = System.Configuration.ConfigurationManager.AppSettings("ConnectionStringUp").ToString()

    ''' <summary>
    ''' Other code appends file names directly to this value, so it must end with a path separator.
    ''' </summary>
    Public Shared FolderSaveData As String = System.Configuration.ConfigurationManager.AppSettings("FolderSaveData").ToString()
    ''' <summary>
    ''' Shared initializers run in declaration order, so FolderSaveData must stay above these lines.
    ''' Otherwise it is still Nothing here, and the paths silently lose their folder prefix.
    ''' </summary>
    Public Shared ArticleFile As String = Configs.FolderSaveData & System.Configuration.ConfigurationManager.AppSettings("ArticleFile").ToString()
    Public Shared PageFile As String = Configs.FolderSaveData & System.Configuration.ConfigurationManager.AppSettings("PageFile").ToString()
    Public Shared RSSFile As String = Configs.FolderSaveData & System.Configuration.ConfigurationManager.AppSettings("RSSFile").ToString()
    Public Shared AnalyticsFile As String = Configs.FolderSaveData & System.Configuration.ConfigurationManager.AppSettings("AnalyticsFile").ToString()
    Public Shared CommentFile As String = Configs.FolderSaveData & System.Configuration.ConfigurationManager.AppSettings("CommentFile").ToString()

    Public Shared UserFolder As String = System.Configuration.ConfigurationManager.AppSettings("UserFolder").ToString()
    Public Shared UserVirtualFolder As String = System.Configuration.ConfigurationManager.AppSettings("UserVirtualFolder").ToString()
    ''' <summary>
    ''' Double.Parse uses the server's current culture, so the decimal separator in the setting must
    ''' match that culture.
    ''' </summary>
    Public Shared TimeLine As Double = Double.Parse(System.Configuration.ConfigurationManager.AppSettings("TimeLine").ToString())
    Public Shared WebSrvUserName As String = System.Configuration.ConfigurationManager.AppSettings("WebSrvUserName").ToString()
    Public Shared WebSrvPassword As String = System.Configuration.ConfigurationManager.AppSettings("WebSrvPassword").ToString()

    Public Shared IsCommentAlert As Boolean = Boolean.Parse(System.Configuration.ConfigurationManager.AppSettings("IsCommentAlert").ToString())

    Public Shared SmtpHost As String = System.Configuration.ConfigurationManager.AppSettings("SmtpHost").ToString()
    Public Shared SmtpUser As String = System.Configuration.ConfigurationManager.AppSettings("SmtpUser").ToString()
    Public Shared SmtpPass As String = System.Configuration.ConfigurationManager.AppSettings("SmtpPass").ToString()

    Public Shared Domain As String = System.Configuration.ConfigurationManager.AppSettings("Domain").ToString()
    Public Shared WebMasterEmail As String = System.Configuration.ConfigurationManager.AppSettings("WebMasterEmail").ToString()
    Public Shared WebReportEmail1 As String = System.Configuration.ConfigurationManager.AppSettings("WebReportEmail1").ToString()
    Public Shared WebReportEmail2 As String = System.Configuration.ConfigurationManager.AppSettings("WebReportEmail2").ToString()

    ''' <summary>
    ''' Kept as raw text rather than parsed to Boolean, so callers compare the string themselves.
    ''' </summary>
    Public Shared IsCache As String = System.Configuration.ConfigurationManager.AppSettings("IsCache").ToString()
End Class

''' <summary>
''' Holds the shared application-base folders for company data and the download cache, plus the API
''' base URL from app settings, which tests reassign.
''' </summary>
Public Class Common
    Friend Shared ReadOnly CompanyDataDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CompanyData")
    Friend Shared ReadOnly DownloadCacheDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DownloadCache")
    Friend Shared HttpAPIUrl As String = Configuration.ConfigurationManager.AppSettings("HttpAPIUrl")
End Class

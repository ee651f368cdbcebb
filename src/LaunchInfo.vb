''' <summary>
''' What a LaunchApp or UpdateApp request says of its app.
''' </summary>
Public Class LaunchInfo
    Public Property AppName As String = String.Empty
    Public Property AppPath As String = String.Empty
    Public Property AppChannel As String = String.Empty
    Public Property AppLang As String = String.Empty
    Public Property AppUpdateUrl As String = String.Empty
    Public Property AppLatestVer As String = String.Empty
End Class

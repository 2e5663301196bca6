Imports CylaTia.Administration

''' <summary>
''' The settings of a site, kept for each host (the Host header as it comes, port included) under
''' SOFTWARE\CylaTia\CylaTia\Services\WebMail\Sites\&lt;host&gt;.
''' </summary>
Public Class Features

    Private Const SITES_KEY As String = "SOFTWARE\CylaTia\CylaTia\Services\WebMail\Sites\"

    Public Function GetSiteBaseName(ByVal sHost As String, ByVal sDefault As String) As String
        Return RegistryAccess.GetRegistryString(SITES_KEY & sHost, "Base Name", sDefault, "")
    End Function

    Public Function GetSiteLanguage(ByVal sHost As String) As String
        Return RegistryAccess.GetRegistryString(SITES_KEY & sHost, "Language", "", "")
    End Function

End Class

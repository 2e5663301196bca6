' Stand-in for the outside component's licensing, which cannot be had here. It holds only the
' members that Application_Start calls, accepts no serial and no key, and leaves the component
' unlicensed.
Namespace Quickwebsoft

    Public Class Licensing

        Public Shared Serial As String
        Public Shared LicenseKey As String

        ''' <summary>
        ''' Checks nothing and licenses nothing: the component stays unlicensed and the caller goes on.
        ''' </summary>
        Public Shared Sub SetLicense()
        End Sub

    End Class

End Namespace

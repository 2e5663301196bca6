Namespace Global.CylaTia.Administration

    ''' <summary>
    ''' Service options, stored as values named like the option under
    ''' SOFTWARE\CylaTia\CylaTia\Services\&lt;service&gt;\Options. Only the service level is kept:
    ''' every caller passes an empty postoffice and mailbox.
    ''' </summary>
    Public Class Options

        Private Shared Function GetOptionsKey(ByVal sService As String) As String
            Return "SOFTWARE\CylaTia\CylaTia\Services\" & sService & "\Options"
        End Function

        Public Shared Function GetOptionString(ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sService As String) As String
            Return RegistryAccess.GetRegistryString(GetOptionsKey(sService), sName, "", "")
        End Function

        Public Shared Function GetOptionValue(ByVal sName As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal iDefault As Integer, ByVal sService As String, ByVal iLevel As Integer, ByVal oSettings As Object) As Integer
            Return RegistryAccess.GetRegistryLong(GetOptionsKey(sService), sName, iDefault, "")
        End Function

    End Class

End Namespace

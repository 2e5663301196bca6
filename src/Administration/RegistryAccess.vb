Imports Microsoft.Win32

Namespace Global.CylaTia.Administration

    ''' <summary>
    ''' Reads settings kept under HKEY_LOCAL_MACHINE. A missing key or value gives the default.
    ''' </summary>
    Public Class RegistryAccess

        ''' <summary>
        ''' sMachine is never read, so the value always comes from the local machine.
        ''' </summary>
        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sValueName As String, ByVal sDefault As String, ByVal sMachine As String) As String
            Dim oValue As Object = GetRegistryValue(sKey, sValueName)
            If IsNothing(oValue) Then Return sDefault
            ' CStr also turns a numeric value, such as a DWORD, into its text.
            Return CStr(oValue)
        End Function

        Public Shared Function GetRegistryLong(ByVal sKey As String, ByVal sValueName As String, ByVal lDefault As Long, ByVal sMachine As String) As Long
            Dim oValue As Object = GetRegistryValue(sKey, sValueName)
            If IsNothing(oValue) Then Return lDefault
            ' CLng throws when the stored value is text that is not a number.
            Return CLng(oValue)
        End Function

        Private Shared Function GetRegistryValue(ByVal sKey As String, ByVal sValueName As String) As Object
            ' OpenSubKey gives Nothing for a missing key, as GetValue does for a missing value,
            ' and either way the caller's default is returned; Using closes the key on both
            ' returns.
            Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey)
                If IsNothing(oKey) Then Return Nothing
                Return oKey.GetValue(sValueName)
            End Using
        End Function

    End Class

End Namespace

Imports System.IO
Imports System.Xml

Namespace Global.CylaTia.Administration

    ''' <summary>
    ''' Loads the language files of an application, Language\&lt;application&gt;\&lt;LANG&gt;.xml under
    ''' the application's folder, into language -> section -> token -> text.
    ''' </summary>
    Public Class LanguageTokens

        ''' <summary>
        ''' Fills the caller's dictionary in place: each XML file adds or replaces the entry keyed
        ''' by its file name without extension, so an existing language is overwritten whole rather
        ''' than merged.
        ''' </summary>
        Public Shared Sub LoadApplicationLanguages(ByVal languages As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))), ByVal sApplication As String)
            Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Language", sApplication)
            ' A missing folder leaves the dictionary untouched and raises no error.
            If Not Directory.Exists(sFolder) Then Exit Sub

            For Each sFile As String In Directory.GetFiles(sFolder, "*.xml")
                Dim oDocument As New XmlDocument
                ' Section and token keys ignore case, so "LOGIN" finds a section named "login".
                Dim sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
                ' A malformed file throws here and ends the loop, and languages loaded from
                ' earlier files stay in place.
                oDocument.Load(sFile)

                ' Only section elements directly under the root are read, so a token outside a
                ' section is ignored.
                For Each oSection As XmlElement In oDocument.DocumentElement.SelectNodes("section")
                    Dim tokens As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each oToken As XmlElement In oSection.SelectNodes("token")
                        ' A repeated token name keeps the last text, and a token without a name
                        ' attribute is stored under the empty string.
                        tokens(oToken.GetAttribute("name")) = oToken.InnerText
                    Next
                    ' A repeated section name replaces the earlier section whole.
                    sections(oSection.GetAttribute("name")) = tokens
                Next

                languages(Path.GetFileNameWithoutExtension(sFile)) = sections
            Next
        End Sub

    End Class

End Namespace

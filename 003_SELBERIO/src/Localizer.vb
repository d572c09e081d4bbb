Imports System.Xml

''' <summary>
''' Texts of one language file (languages\<Language>.xml): one element per section (page), and in
''' it one element per key. GetText(key) reads from the section last given to SetPage.
''' </summary>
Public Class Localizer
    Private Doc As New XmlDocument
    Private Page As String = "COMMON"
    Public Language As String

    Public Sub New(ByVal path As String)
        Doc.Load(path)
        Language = System.IO.Path.GetFileNameWithoutExtension(GetName(path))
    End Sub

    Public Sub SetPage(ByVal section As String)
        Page = section
    End Sub

    Public Function GetText(ByVal key As String) As String
        Return GetText(Page, key)
    End Function

    ''' <summary>
    ''' A missing section or key gives the key itself, so a page still shows something.
    ''' </summary>
    Public Function GetText(ByVal section As String, ByVal key As String) As String
        Dim node As XmlNode = Doc.DocumentElement.SelectSingleNode(section & "/" & key)
        If node Is Nothing Then Return key
        Return node.InnerText
    End Function
End Class

Imports System.IO
Imports System.Xml.Linq

Namespace Global.Xml_File.info.Util
    ''' <summary>
    ''' Reads an XML settings file laid out as &lt;configuration&gt;&lt;Section&gt;&lt;Key&gt;value&lt;/Key&gt;.
    ''' A relative name is looked for beside the program.
    ''' </summary>
    Public Class ConfigXml
        Private ReadOnly doc As XDocument

        Public Sub New(ByVal sFileName As String)
            If Not Path.IsPathRooted(sFileName) Then sFileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFileName)
            If File.Exists(sFileName) Then doc = XDocument.Load(sFileName)
        End Sub

        ''' <summary>
        ''' The key's text, or "0" when the file, the section or the key is missing.
        ''' </summary>
        Public Function GetValue(ByVal sSection As String, ByVal sKey As String) As String
            Dim value = doc?.Root?.Element(sSection)?.Element(sKey)
            If value Is Nothing Then Return "0"
            Return value.Value
        End Function
    End Class
End Namespace

Imports System.IO
Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Fiskaly

    ''' <summary>
    ''' The invoice of Parse_facturae_to_fiskaly_invoice sent as a CORRECTING invoice of the one
    ''' whose saved retrieve answer is retrieveJsonPath, under the series, number and date given.
    ''' Throws when the retrieve answer has no content.id.
    ''' </summary>
    Public Shared Function Build_correcting_invoice_from_xml(xmlPath As String, retrieveJsonPath As String, rectSeries As String, rectNumber As String, issueDate As Date, Optional saveJsonPath As String = "") As Dictionary(Of String, Object)
        Dim finalJson = Build_invoice_for_original(xmlPath, retrieveJsonPath, "CORRECTING")
        Dim dataDict = CType(CType(finalJson("content"), Dictionary(Of String, Object))("data"), Dictionary(Of String, Object))
        dataDict("series") = rectSeries
        dataDict("number") = rectNumber
        dataDict("issued_at") = issueDate.ToString("dd-MM-yyyy HH:mm:ss", CultureInfo.InvariantCulture)
        Save_invoice_json(finalJson, saveJsonPath)
        Return finalJson
    End Function

    ''' <summary>
    ''' The invoice of Parse_facturae_to_fiskaly_invoice sent again as a REMEDY of the original
    ''' id found in the saved retrieve answer.
    ''' </summary>
    Public Shared Function Build_remedy_invoice_from_xml_and_retrieve(xmlPath As String, retrieveJsonPath As String, Optional saveJsonPath As String = "") As Dictionary(Of String, Object)
        Dim finalJson = Build_invoice_for_original(xmlPath, retrieveJsonPath, "REMEDY")
        Save_invoice_json(finalJson, saveJsonPath)
        Return finalJson
    End Function

    Private Shared Function Build_invoice_for_original(xmlPath As String, retrieveJsonPath As String, sType As String) As Dictionary(Of String, Object)
        Dim originalId = JObject.Parse(File.ReadAllText(retrieveJsonPath)).SelectToken("content.id")?.ToString()
        If String.IsNullOrWhiteSpace(originalId) Then
            Throw New Exception("No se encontró content.id en " & retrieveJsonPath)
        End If
        Dim finalJson = Parse_facturae_to_fiskaly_invoice(xmlPath)
        Dim contentDict = CType(finalJson("content"), Dictionary(Of String, Object))
        contentDict("type") = sType
        contentDict("id") = originalId
        Return finalJson
    End Function

    Private Shared Sub Save_invoice_json(finalJson As Dictionary(Of String, Object), saveJsonPath As String)
        If Not String.IsNullOrWhiteSpace(saveJsonPath) Then
            File.WriteAllText(saveJsonPath, JsonConvert.SerializeObject(finalJson, Formatting.Indented))
        End If
    End Sub

End Class

' Wraps REST calls that disable a client, read, create and update a taxpayer, and request an
' unsigned agreement PDF. Each shared Async function builds its own HttpClient and
' HttpRequestMessage, puts the caller's token in a Bearer Authorization header, sends the request
' and returns the response body as a string. Nothing is shared between calls, so they can run in
' any order. All calls except the PDF one throw through EnsureSuccessStatusCode on a non-2xx
' status; the PDF call writes the bytes to disk or throws its own exception.
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Http

Partial Public Class Fiskaly

    '######################## Disable client ########################

    Public Shared Async Function Disable_Client(ByVal stoken As String, ByVal sgId As String, ByVal sUrl As String) As Task(Of String)

        Dim Client As New HttpClient()

        Dim method As New HttpMethod("PATCH")
        ' sgId is appended to sUrl with no separator, so sUrl must already end with the path and
        ' its slash, e.g. "…/clients/" plus "7" gives "…/clients/7".
        Dim request As New HttpRequestMessage(method, sUrl + sgId)
        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)

        ' The body is fixed: it always sets state to DISABLED and sends two constant metadata
        ' entries. Passing Nothing as the encoding leaves StringContent on its default UTF-8.
        Dim content As New StringContent("{" & vbLf &
            "    ""content"": {" & vbLf &
            "        ""state"": ""DISABLED""" & vbLf &
            "    }," & vbLf &
            "    ""metadata"": {" & vbLf &
            "        ""metadata3"": ""metadata3""," & vbLf &
            "        ""metadata4"": ""metadata4""" & vbLf &
            "    }" & vbLf &
            "}", Nothing, "application/json")
        request.Content = content
        Dim response As HttpResponseMessage = Await Client.SendAsync(request)
        ' A failure status throws here, before the body is read.
        response.EnsureSuccessStatusCode()

        Dim responseData As String = Await response.Content.ReadAsStringAsync()
        Return responseData

    End Function

    '######################## Update Taxpayer /taxpayers/${id} ########################

    Public Shared Async Function Update_Taxpayer(taxpayerId As String, bearerToken As String, baseUrl As String, updatedData As Object) As Task(Of String)
        Dim Client As New HttpClient()

        ' baseUrl must not end in a slash, or the path gets a double slash; "X" and id "42" give
        ' "X/api/v1/taxpayers/42".
        Dim requestUrl As String = $"{baseUrl}/api/v1/taxpayers/{taxpayerId}"
        ' Json.NET default settings write every public property, including ones that are null.
        Dim json As String = JsonConvert.SerializeObject(updatedData)
        Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")

        ' Unlike the other calls, no Accept header is set here.
        Dim requestMessage As New HttpRequestMessage(New HttpMethod("PATCH"), requestUrl)
        requestMessage.Headers.Add("Authorization", "Bearer " & bearerToken)
        requestMessage.Content = content

        Dim response As HttpResponseMessage = Await Client.SendAsync(requestMessage)
        response.EnsureSuccessStatusCode()
        Dim responseData As String = Await response.Content.ReadAsStringAsync()

        Return responseData

    End Function

    '######################## Patch Taxpayer /taxpayers/${id} ########################

    Public Shared Async Function PatchTaxpayerWithContent(ByVal stoken As String, ByVal sUrl As String, ByVal content As StringContent) As Task(Of String)
        ' sUrl is the complete taxpayer URL, and the caller builds the body.
        Dim request As New HttpRequestMessage(New HttpMethod("PATCH"), sUrl)
        request.Headers.Add("Authorization", "Bearer " & stoken)
        request.Headers.Add("Accept", "application/json")
        request.Content = content

        ' Returning inside Using still disposes the client after the body has been read.
        Using Client As New HttpClient()
            Dim response As HttpResponseMessage = Await Client.SendAsync(request)
            response.EnsureSuccessStatusCode()
            Dim responseData As String = Await response.Content.ReadAsStringAsync()
            Return responseData
        End Using
    End Function

    '######################## Retrieve taxpayer information /taxpayers/${id} ########################

    Public Shared Async Function Retrieve_taxpayer_information(ByVal stoken As String, ByVal sUrl As String) As Task(Of String)
        Dim Client As New HttpClient()
        Dim request As New HttpRequestMessage(HttpMethod.Get, sUrl)
        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)

        Dim response As HttpResponseMessage = Await Client.SendAsync(request)
        response.EnsureSuccessStatusCode() ' Throw an exception if the response is not successful.

        Dim responseData As String = Await response.Content.ReadAsStringAsync()

        Return responseData
    End Function

    '######################## Create taxpayer /taxpayers/${id} ########################

    Public Shared Async Function Create_taxpayer(ByVal stoken As String, ByVal sUrl As String, ByVal content As StringContent) As Task(Of String)
        Dim Client As New HttpClient()
        ' Creation uses PUT to a caller-built URL, so the id is chosen by the caller rather than
        ' by the server.
        Dim request As New HttpRequestMessage(HttpMethod.Put, sUrl)
        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)
        request.Content = content

        Dim response As HttpResponseMessage = Await Client.SendAsync(request)
        response.EnsureSuccessStatusCode()
        Dim responseData As String = Await response.Content.ReadAsStringAsync()
        Return responseData
    End Function

    '######################## Create unsigned agreement PDF /clients${id}/agreement ########################

    Public Shared Async Function Create_unsignedagreement_and_save_pdf(stoken As String, sUrl As String, content As StringContent, outputFilePath As String) As Task
        Dim Client As New HttpClient()

        ' sUrl should be the client resource URL without a trailing slash, since "/agreement" is
        ' appended directly.
        Dim request As New HttpRequestMessage(HttpMethod.Post, sUrl + "/agreement")
        request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/pdf"))
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", stoken)
        request.Content = content

        Dim response As HttpResponseMessage = Await Client.SendAsync(request)

        ' The status is checked by hand rather than with EnsureSuccessStatusCode, so the server's
        ' error body can go into the exception message.
        If response.IsSuccessStatusCode Then
            Dim pdfBytes As Byte() = Await response.Content.ReadAsByteArrayAsync()
            ' The file is created, or overwritten if it exists, with the raw PDF bytes.
            File.WriteAllBytes(outputFilePath, pdfBytes)
        Else
            Dim errorResponse As String = Await response.Content.ReadAsStringAsync()
            Throw New Exception($"Error {response.StatusCode}: {errorResponse}")
        End If
    End Function

End Class

' Wraps calls to the Fiskaly REST API as shared async functions that each return the raw response
' body as a string. Retrieve_access_token posts the API key and secret and returns the token
' response, whose token the other calls send as a Bearer header. Each call builds its own
' HttpClient and request. Every function except Validate_tax_number calls EnsureSuccessStatusCode,
' so a non-success status surfaces as an exception instead of a returned body.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

Partial Public Class Fiskaly

#Region "Signers"
    ''' <summary>
    ''' The request body comes from CreateStringContent. The whole JSON reply is returned unparsed,
    ''' so the caller must extract the token before passing it as stoken or bearerToken elsewhere.
    ''' </summary>
    Public Shared Async Function Retrieve_access_token(sUrlFiskaly As String, apikey As String, apisecret As String) As Task(Of String)
        Dim client As New HttpClient()
        Dim request As New HttpRequestMessage(HttpMethod.Post, sUrlFiskaly)
        request.Headers.Add("Accept", "application/json")
        Dim content As StringContent = CreateStringContent(apikey, apisecret)
        request.Content = content
        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        response.EnsureSuccessStatusCode()
        Return Await response.Content.ReadAsStringAsync()
    End Function



    ''' <summary>
    ''' Valida si un NIF/NIE/CIF existe en AEAT / SII usando la API de Fiskaly.
    ''' </summary>
    ''' <param name="bearerToken">Token de acceso obtenido previamente desde Fiskaly.</param>
    ''' <param name="baseUrl">URL base de la API de Fiskaly.</param>
    ''' <param name="tin">NIF / NIE / CIF que se quiere validar.</param>
    ''' <param name="logPath">Ruta de fichero para log detallado (puede ser "" para no registrar).</param>
    Public Shared Async Function Validate_tax_number(
    bearerToken As String,
    baseUrl As String,
    tin As String,
    logPath As String
) As Task(Of String)

        ' 1. Construcción correcta del final de la URL (con slash final)
        If Not baseUrl.EndsWith("/") Then
            ' Normalizing the slash means "base" and "base/" both yield "base/validation/tin".
            baseUrl = baseUrl & "/"
        End If

        Dim urlFinal As String = baseUrl & "validation/tin"
        ' 2. Logging de la URL real que se va a llamar
        If logPath <> "" Then
            ' This append sits outside the Try, so an unwritable log path throws to the caller
            ' instead of becoming an error JSON string. A Nothing logPath compares equal to "" in
            ' Visual Basic, so it also skips logging.
            Using sw As StreamWriter = File.AppendText(logPath)
                sw.WriteLine("URL final llamada: " & urlFinal)
            End Using
        End If
        ' 3. Cuerpo JSON (EXACTAMENTE una “entry”)

        Try
            ' Only one tin entry is sent per request.
            Dim requestBody = JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
            {"content", New Dictionary(Of String, Object) From {
                {"type", "AEAT"},
                {"entries", New List(Of Object) From {
                    New Dictionary(Of String, Object) From {
                        {"tin", tin}
                    }
                }}
            }}
        })

            ' 4. Petición HTTP

            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
                Dim content As New StringContent(requestBody, Encoding.UTF8, "application/json")
                ' EnsureSuccessStatusCode is not called here. An error status whose body is valid
                ' JSON is returned exactly like a success, so callers must inspect the JSON
                ' itself.
                Dim response As HttpResponseMessage = Await client.PostAsync(urlFinal, content)
                Dim respJson As String = Await response.Content.ReadAsStringAsync()

                ' --- Si respuesta es HTML, devolvemos error limpio ---
                If respJson.Trim().StartsWith("<") Then
                    ' An HTML body is wrapped in an error object; double quotes become single
                    ' quotes, and the text goes in as a JSON string, so line breaks and
                    ' backslashes are escaped.
                    Return "{ ""error"": ""HTML recibido"", ""body"": " & JsonConvert.ToString(respJson.Replace(Chr(34), "'")) & " }"
                End If
                ' --- Si respuesta no es JSON, devolvemos error limpio ---
                Try
                    ' JObject.Parse accepts only a JSON object. A top-level array or plain text
                    ' falls into the Catch and is reported as "Respuesta no JSON".
                    JObject.Parse(respJson)
                    Return respJson  ' Correcto: es JSON
                Catch
                    Return "{ ""error"": ""Respuesta no JSON"", ""body"": " & JsonConvert.ToString(respJson.Replace(Chr(34), "'")) & " }"
                End Try
            End Using
        Catch ex As Exception
            ' Exceptions raised while building or sending the request become an error object.
            ' Double quotes in the message become single quotes, so a message of say "hi" turns
            ' into say 'hi'.
            Return "{ ""error"": " & JsonConvert.ToString(ex.Message.Replace(Chr(34), "'")) & " }"
        End Try
    End Function


    Public Shared Async Function Retrieve_software_information(stoken As String, sUrl As String) As Task(Of String)
        Dim client As New HttpClient()
        ' "/software" is appended directly, so a base URL ending in a slash produces a double
        ' slash.
        Dim request As New HttpRequestMessage(HttpMethod.Get, sUrl & "/software")
        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)

        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        response.EnsureSuccessStatusCode()
        Return Await response.Content.ReadAsStringAsync()
    End Function


    Public Shared Async Function Create_signer(stoken As String, sgId As String, sUrl As String) As Task(Of String)
        Dim client As New HttpClient()
        ' The id is concatenated with no separator, so sUrl must already end with the path prefix
        ' and its slash, e.g. "x/signers/" plus "abc" gives "x/signers/abc". PUT to that id
        ' address creates the resource.
        Dim request As New HttpRequestMessage(HttpMethod.Put, sUrl + sgId)

        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)

        ' The metadata keys and values are fixed literals. Only the id in the URL varies between
        ' calls.
        Dim contentString As String = "{
    ""metadata"": {
        ""metadata1"": ""metadata1"",
        ""metadata2"": ""metadata2""
    }
}"

        ' With no encoding given, StringContent encodes the body as UTF-8.
        Dim content As StringContent = New StringContent(contentString, Nothing, "application/json")
        request.Content = content

        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        response.EnsureSuccessStatusCode()
        Return Await response.Content.ReadAsStringAsync()
    End Function


    Public Shared Async Function Disable_signer(stoken As String, sgId As String, sUrl As String) As Task(Of String)
        Dim client As New HttpClient()
        ' PATCH is built from its verb string, and the body sets content.state to DISABLED while
        ' sending different fixed metadata.
        Dim method As HttpMethod = New HttpMethod("PATCH")
        Dim request As New HttpRequestMessage(method, sUrl + sgId)

        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)

        Dim contentString As String = "{
    ""content"": {
        ""state"": ""DISABLED""
    },
    ""metadata"": {
        ""metadata3"": ""metadata3"",
        ""metadata4"": ""metadata4""
    }
}"
        Dim content As StringContent = New StringContent(contentString, Nothing, "application/json")
        request.Content = content
        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        response.EnsureSuccessStatusCode()
        Return Await response.Content.ReadAsStringAsync()
    End Function

#End Region

#Region "Client agent"


    ''' <summary>
    ''' The request is the same as Create_signer's PUT, so whether a client or a signer is created
    ''' depends only on the sUrl the caller supplies.
    ''' </summary>
    Public Shared Async Function Create_Client(stoken As String, sgId As String, sUrl As String) As Task(Of String)
        Dim client As New HttpClient()
        Dim request As New HttpRequestMessage(HttpMethod.Put, sUrl + sgId)

        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " + stoken)

        Dim contentString As String = "{
    ""metadata"": {
        ""metadata1"": ""metadata1"",
        ""metadata2"": ""metadata2""
    }
}"

        Dim content As StringContent = New StringContent(contentString, Nothing, "application/json")
        request.Content = content

        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        response.EnsureSuccessStatusCode()
        Return Await response.Content.ReadAsStringAsync()
    End Function

#End Region

End Class

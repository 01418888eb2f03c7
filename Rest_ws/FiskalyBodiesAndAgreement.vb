' Builds JSON request bodies for a remote invoicing service, exchanges invoice and agreement
' documents with it over HTTP using bearer tokens, and stores the compliance result of an invoice.
' The Build functions and CreateStringContent each return UTF-8 application/json StringContent
' that a caller attaches to a request; the full taxpayer builder falls back on DetectTaxpayerType
' when no type is given. The upload, download and transaction functions each create their own
' HttpClient and request, and turn a failed status into an exception. Guardar_QR_y_info_BMP_db
' parses an invoice response given as text, writes a QR image and a details file, and only then
' inserts a database row.
Imports System.Linq
Imports System.Text
Imports System.Threading.Tasks
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq

Partial Public Class Fiskaly


    ''' <summary>
    ''' Reads an invoice response and writes the QR image (BMP) and a text file with its details,
    ''' then inserts a database row. Any exception is written to logPath, when given, and
    ''' thrown on to the caller.
    ''' </summary>
    Public Shared Sub Guardar_QR_y_info_BMP_db(responseJson As String, rutaQRbmp As String, rutaInfoQR As String, sDbfile As String, dCodigo As Double, Optional logPath As String = "")
        Try
            ' Malformed text makes JObject.Parse throw before any file is touched, so the error is
            ' only logged and rethrown.
            Dim json As JObject = JObject.Parse(responseJson)

            ' Extraer propiedades del JSON con SelectToken
            Dim base64Img As String = json.SelectToken("content.compliance.code.image.data")?.ToString()
            ' With the null-conditional operator a missing path leaves the variable Nothing
            ' instead of throwing, and such a field is written to the text file as an empty value
            ' after its label.
            Dim qrText As String = json.SelectToken("content.compliance.text")?.ToString()
            Dim qrTextTbai As String = json.SelectToken("content.compliance.tbai")?.ToString()
            Dim aeatUrl As String = json.SelectToken("content.compliance.url")?.ToString()
            Dim facturaId As String = json.SelectToken("content.id")?.ToString()

            ' Obtener los bytes de la imagen del QR
            If Not String.IsNullOrEmpty(base64Img) Then
                ' Text that is not valid base64 throws a FormatException here, which reaches the
                ' Catch before the details file is written.
                Dim qrImageBytesDatos As Byte() = Convert.FromBase64String(base64Img)
                ' Guardar la imagen del QR en el archivo .bmp
                Using ms As New MemoryStream(qrImageBytesDatos)
                    ' The image is nested inside the memory stream's Using because an Image loaded
                    ' from a stream needs that stream open while the image is in use.
                    Using qrImage As Image = Image.FromStream(ms)
                        ' Written through a managed stream: a file name handed to GDI+ skips Mono's
                        ' path mapping, so a Windows-style path would not be found.
                        Using fs As New FileStream(rutaQRbmp, FileMode.Create)
                            ' FileMode.Create replaces any existing file, and the image is always
                            ' re-encoded as BMP whatever format the response carried.
                            qrImage.Save(fs, System.Drawing.Imaging.ImageFormat.Bmp)
                        End Using
                    End Using
                End Using
            End If

            ' Guardar la información de texto del QR en el archivo .txt
            Using writer As New StreamWriter(rutaInfoQR, False)
                ' The details file is overwritten on every call and is written even when the
                ' response carried no image.
                writer.WriteLine("Factura ID: " & facturaId)
                writer.WriteLine("Texto QR: " & qrText)
                writer.WriteLine("Texto QR Tbai: " & qrTextTbai)
                writer.WriteLine("URL AEAT: " & aeatUrl)
            End Using

            Dim QR_imagen As Byte()
            ' The image is read back only when this response brought one, so a file left at
            ' rutaQRbmp by an earlier invoice is never stored; without one the row has no QR.
            QR_imagen = If(String.IsNullOrEmpty(base64Img), Nothing, System.IO.File.ReadAllBytes(rutaQRbmp))

            ' When the plain compliance text is absent the tbai text is stored instead; if both
            ' are absent the stored text stays Nothing.
            If String.IsNullOrEmpty(qrText) Then
                qrText = qrTextTbai
            End If

            ' The row is inserted last, so a failure writing either file means no row is inserted.
            Global.Data.Db_Class.Insertar_Verifactu(dCodigo, facturaId, aeatUrl, QR_imagen, qrText, sDbfile)

        Catch ex As Exception

            ' The error is logged when a logPath is given and always thrown on, so the caller
            ' knows the invoice was not recorded.
            If logPath <> "" Then
                ' AppendText creates the log file when it does not exist, and each failure adds a
                ' single line.
                Using writer As StreamWriter = File.AppendText(logPath)
                    Dim sException As String = ex.Message
                    If ex.InnerException IsNot Nothing Then
                        ' Only the first inner exception's message is added; deeper inner
                        ' exceptions are not walked.
                        sException += " " + ex.InnerException.Message
                    End If
                    writer.WriteLine("An error occurred: " & sException)
                End Using
            End If
            ' A bare Throw rethrows the same exception with its original stack trace.
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Fills a fixed template in which doubled braces are literal braces for String.Format and {0}
    ''' to {4} take the encoded values in argument order; the metadata object is always present,
    ''' even when both values are empty.
    ''' </summary>
    Public Shared Function BuildTaxpayerContent_min(taxNumber As String, legalName As String, territory As String, Optional metadata1 As String = Nothing, Optional metadata2 As String = Nothing) As StringContent
        Dim sTaxpayerTemplate As String = "{{ 
                              ""content"": {{
                                ""issuer"": {{
                                  ""tax_number"": ""{0}"",
                                  ""legal_name"": ""{1}""
                                }},
                                ""territory"": ""{2}""
                              }},
                              ""metadata"": {{
                                ""metadata1"": ""{3}"",
                                ""metadata2"": ""{4}""
                              }}
                            }}"

        ' Each value is escaped as JSON string text, so a quote or a backslash stays part of
        ' the value. A Nothing metadata argument becomes an empty string.
        Dim sTaxpayerJson As String = String.Format(sTaxpayerTemplate, {taxNumber, legalName, territory, metadata1, metadata2}.Select(Function(v) System.Web.HttpUtility.JavaScriptStringEncode(v)).ToArray())
        Return New StringContent(sTaxpayerJson, System.Text.Encoding.UTF8, "application/json")
    End Function

    Public Shared Function BuildTaxpayerContent(
        taxNumber As String,
        legalName As String,
        territory As String,
        Optional municipality As String = "",
        Optional city As String = "",
        Optional street As String = "",
        Optional postalCode As String = "",
        Optional number As String = "",
        Optional countryCode As String = "",
        Optional email As String = "",
        Optional taxpayerType As String = "",
        Optional state As String = "",
        Optional metadata1 As String = Nothing,
        Optional metadata2 As String = Nothing) As StringContent

        ' Detectar tipo si no se especifica
        If String.IsNullOrWhiteSpace(taxpayerType) Then
            ' For example "B12345678" gives COMPANY and "12345678Z" gives INDIVIDUAL.
            taxpayerType = DetectTaxpayerType(taxNumber)
        End If

        ' The number key is emitted only when a number is given; its leading comma follows
        ' postal_code, so "7" yields "postal_code": "...", "number": "7", "country_code": ... and
        ' a blank number yields postal_code followed directly by country_code.
        Dim numberPart As String = If(String.IsNullOrWhiteSpace(number), "",
        $",{vbLf}      ""number"": ""{number}""")

        Dim metadataPart As String = ""
        ' The metadata object is added when either value is non-blank, and the other then
        ' interpolates as an empty string, so metadata1 "A" alone gives "metadata1": "A",
        ' "metadata2": "".
        If Not String.IsNullOrWhiteSpace(metadata1) OrElse Not String.IsNullOrWhiteSpace(metadata2) Then
            metadataPart = $",{vbLf}  ""metadata"": {{
                                    ""metadata1"": ""{metadata1}"",
                                    ""metadata2"": ""{metadata2}""
                                  }}"
        End If

        Dim json As String = $"{{
                                  ""content"": {{
                                    ""issuer"": {{
                                      ""legal_name"": ""{legalName}"",
                                      ""tax_number"": ""{taxNumber}""
                                    }},
                                    ""territory"": ""{territory}"",
                                    ""address"": {{
                                      ""municipality"": ""{municipality}"",
                                      ""city"": ""{city}"",
                                      ""street"": ""{street}"",
                                      ""postal_code"": ""{postalCode}""{numberPart},
                                      ""country_code"": ""{countryCode}""
                                    }},
                                    ""email"": ""{email}"",
                                    ""type"": ""{taxpayerType}"",
                                    ""state"": ""{state}""
                                  }}{metadataPart}
                                }}"

        ' Guardar en archivo temporal (en la carpeta temporal del usuario)
        File.WriteAllText(Path.Combine(Path.GetTempPath(), "fiskaly_patch.json"), json)

        ' The same text goes both to the temp file, overwritten on each call, and to the returned
        ' content.
        Return New StringContent(json, Encoding.UTF8, "application/json")
    End Function

    ''' <summary>
    ''' Body holding only the address object; all six keys are always sent, as empty strings when
    ''' omitted, whereas BuildTaxpayerContent drops a blank number.
    ''' </summary>
    Public Shared Function BuildTaxpayerPatchAddressOnly(
        Optional municipality As String = "",
        Optional city As String = "",
        Optional street As String = "",
        Optional postalCode As String = "",
        Optional number As String = "",
        Optional countryCode As String = ""
    ) As StringContent

        ' Definir el contenido JSON para la actualización de la dirección
        Dim addressContent As String = $"{{
                                ""content"": {{
                                  ""address"": {{
                                    ""municipality"": ""{municipality}"",
                                    ""city"": ""{city}"",
                                    ""street"": ""{street}"",
                                    ""postal_code"": ""{postalCode}"",
                                    ""number"": ""{number}"",
                                    ""country_code"": ""{countryCode}""
                                  }}
                                }}
                               }}"

        ' Crear el contenido HTTP para la solicitud PATCH
        Dim patchContent As New StringContent(addressContent, Encoding.UTF8, "application/json")

        ' Devolver el contenido HTTP
        Return patchContent
    End Function

    ''' <summary>
    ''' Body naming a representative by name, tax number and address; every key is always present,
    ''' with empty strings for omitted arguments.
    ''' </summary>
    Public Shared Function BuildUnsignedAgreement(
        Optional fullName As String = "",
        Optional taxNumber As String = "",
        Optional municipality As String = "",
        Optional city As String = "",
        Optional street As String = "",
        Optional postalCode As String = "",
        Optional number As String = "",
        Optional countryCode As String = ""
    ) As StringContent
        Dim json As String = $"{{
                                  ""content"": {{
                                    ""representative"": {{
                                      ""full_name"": ""{fullName}"",
                                      ""tax_number"": ""{taxNumber}"",
                                      ""address"": {{
                                        ""municipality"": ""{municipality}"",
                                        ""city"": ""{city}"",
                                        ""street"": ""{street}"",
                                        ""postal_code"": ""{postalCode}"",
                                        ""number"": ""{number}"",
                                        ""country_code"": ""{countryCode}""
                                      }}
                                    }}
                                  }}
                                }}"
        Return New StringContent(json, Encoding.UTF8, "application/json")
    End Function

    Private Shared Function ComposeAddressLine(street As String, city As String, country As String) As String
        ' Parts are joined with single spaces and only the ends are trimmed, so street "Main 1",
        ' city "" and country "ES" give "Main 1  ES" with two inner spaces.
        Dim address As String = $"{street} {city} {country}".Trim()
        ' Removes every character outside the listed set of digits, Latin letters with the listed
        ' accents, some punctuation and space; for example "C/ Mayor #5" becomes "C/ Mayor 5".
        address = Regex.Replace(address, "[^0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜĿŀçÇ°ºª·.,:""()¿?¡!\-_/ ]", "")

        ' The result is capped at 250 characters, counted after the filtering above.
        If address.Length > 250 Then
            address = address.Substring(0, 250)
        End If

        Return address
    End Function

    Private Shared Function DetectTaxpayerType(taxNumber As String) As String
        ' A Nothing or empty tax number counts as an individual.
        If String.IsNullOrEmpty(taxNumber) Then Return "INDIVIDUAL"

        ' Upper-casing lets a lower-case first letter match the lists below, so "b123" gives
        ' COMPANY.
        taxNumber = taxNumber.Trim().ToUpper()
        Dim firstChar As Char = taxNumber(0)

        ' CIF: empresas
        Dim cifLetters As String = "ABCDEFGHJNPQRSUVW"
        ' NIF: particulares
        Dim nifDigits As String = "KLMXYZ0123456789"

        ' Only a first character in cifLetters gives COMPANY; one in nifDigits and any other
        ' character, such as "T", both give INDIVIDUAL.
        If cifLetters.Contains(firstChar) Then
            Return "COMPANY"
        ElseIf nifDigits.Contains(firstChar) Then
            Return "INDIVIDUAL"
        Else
            Return "INDIVIDUAL"
        End If
    End Function

    Private Shared Function CreateStringContent(api_key As String, api_secret As String) As StringContent
        ' The key and secret are concatenated into the JSON as given, inside a content object,
        ' with LF line breaks.
        Dim strNewTenant As String = "{" & vbLf &
"    ""content"": {" & vbLf &
"        ""api_key"": """ & api_key & """," & vbLf &
"        ""api_secret"": """ & api_secret & """" & vbLf &
"    }" & vbLf &
"}"

        Return New StringContent(strNewTenant, System.Text.Encoding.UTF8, "application/json")
    End Function

    Public Shared Async Function UploadAgreementForSignature(bearerToken As String, sUrl As String, signedPdfPath As String) As Task(Of JObject)

        ' 1. Leer el archivo y convertir a Base64
        Dim signedBytes As Byte() = File.ReadAllBytes(signedPdfPath)
        ' The whole PDF is held in memory and base64 text is about a third larger than the bytes,
        ' so large files raise memory use twice over.
        Dim signedBase64 As String = Convert.ToBase64String(signedBytes)

        ' 2. Crear el JSON para enviar a fiskaly
        Dim jsonBody As String = $"{{""content"":{{""binary"":""{signedBase64}""}}}}"
        Dim content As New StringContent(jsonBody, Encoding.UTF8, "application/json")

        ' 3. Preparar la solicitud con PUT
        Dim request As New HttpRequestMessage(HttpMethod.Put, sUrl + "/agreement")
        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
        request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        request.Content = content

        Dim client As New HttpClient()
        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        Dim responseContent As String = Await response.Content.ReadAsStringAsync()

        If Not response.IsSuccessStatusCode Then
            ' The body is read before the status check so the exception carries both the status
            ' code and the service's reply.
            Throw New Exception($"Error al subir el acuerdo firmado a fiskaly ({response.StatusCode}): {responseContent}")
        End If

        ' A success reply that is not a JSON object, such as an empty body, makes JObject.Parse
        ' throw.
        Return JObject.Parse(responseContent)

    End Function

    Public Shared Async Function DownloadSignedAgreement(bearerToken As String, sUrl As String, savePath As String) As Task

        Dim client As New HttpClient()
        ' Same resource as the upload and Get_signed_agreement, but the ".pdf" path with an Accept
        ' of application/pdf asks for the document itself.
        Dim request As New HttpRequestMessage(HttpMethod.Get, sUrl + "/agreement.pdf")

        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", bearerToken)
        request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/pdf"))

        Dim response As HttpResponseMessage = Await client.SendAsync(request)

        If response.IsSuccessStatusCode Then
            Dim pdfBytes As Byte() = Await response.Content.ReadAsByteArrayAsync()
            ' WriteAllBytes replaces any existing file at savePath; on failure nothing is written
            ' there.
            File.WriteAllBytes(savePath, pdfBytes)
        Else
            Dim errorMessage As String = Await response.Content.ReadAsStringAsync()
            Throw New Exception($"Error al descargar el acuerdo firmado por fiskaly ({response.StatusCode}): {errorMessage}")
        End If

    End Function

    Public Shared Async Function Get_signed_agreement(stoken As String, sUrl As String) As Task(Of String)

        Dim client As New HttpClient()

        ' GET on the same "/agreement" path the upload writes to, asking for JSON.
        Dim request As New HttpRequestMessage(HttpMethod.Get, sUrl + "/agreement")
        request.Headers.Add("Accept", "application/json")
        request.Headers.Add("Authorization", "Bearer " & stoken)

        Dim response As HttpResponseMessage = Await client.SendAsync(request)
        ' EnsureSuccessStatusCode throws an HttpRequestException without the reply body, unlike
        ' the other methods here, which put the body in their message.
        response.EnsureSuccessStatusCode()
        Dim responseJson = Await response.Content.ReadAsStringAsync()

        ' The reply is returned as raw text, leaving parsing to the caller.
        Return responseJson

    End Function

    Public Shared Async Function Create_invoice_transaction(stoken As String, sUrl As String, jsonBody As String) As Task(Of String)

        Dim client As New System.Net.Http.HttpClient()
        ' sUrl is used as given with no suffix, so the caller supplies the full transaction URL.
        Dim request As New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Put, sUrl)
        request.Headers.Add("Accept", "application/json")
        request.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", stoken)
        request.Content = New System.Net.Http.StringContent(jsonBody, System.Text.Encoding.UTF8, "application/json")
        Dim response As System.Net.Http.HttpResponseMessage = Await client.SendAsync(request)
        ' The body is read before the status check so either branch can use it, the error branch
        ' placing it after the status code.
        Dim responseJson As String = Await response.Content.ReadAsStringAsync()

        If response.IsSuccessStatusCode Then
            Return responseJson
        Else
            Throw New Exception($"Error {response.StatusCode}: {responseJson}")
        End If

    End Function

End Class

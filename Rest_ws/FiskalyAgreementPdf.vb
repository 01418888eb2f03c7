' Downloads the agreement PDF from a base URL using a bearer token and saves its bytes to a local
' file, throwing an exception with the status code and response body when the server does not
' return success.
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Net.Mail
Imports System.Net.Http

Imports System.Net.Http.Headers

Partial Public Class Fiskaly

    Public Shared Async Function Download_agreement_pdf(token As String, savePath As String, sUrl As String) As Task

        ' "/agreement.pdf" is appended as is, so a base URL ending in a slash gives a double
        ' slash.
        Dim url_pdf As String = sUrl & "/agreement.pdf"

        Using client As New HttpClient()

            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/pdf"))


            Dim response As HttpResponseMessage = Await client.GetAsync(url_pdf)

            If response.IsSuccessStatusCode Then

                Dim pdfBytes As Byte() = Await response.Content.ReadAsByteArrayAsync()

                ' WriteAllBytes replaces any file already at savePath.
                File.WriteAllBytes(savePath, pdfBytes)

            Else

                Dim errorMessage = Await response.Content.ReadAsStringAsync()

                Throw New Exception($"Error {response.StatusCode}: {errorMessage}")

            End If

        End Using

    End Function

End Class

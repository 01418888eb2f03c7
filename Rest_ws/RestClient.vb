' Sends HTTP requests to a remote service and hands back the reply body as a string. GetResponse
' dispatches on the Method enum to the GET or form-POST helper. Both build a url-encoded
' "key=value&key=value" string through ConcatParams: the GET helper appends it to the url as a
' query, and the POST helper writes it as the request body. Other helpers post a raw string as
' JSON, either reading the reply themselves or, in PostJSON, returning the request with its body
' already written. Shared members keep no state, while PostData and PostString print the reply and
' report only success or failure.
Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports System.Web

Public Class RestClient
    Public Enum Method
        [GET]
        [POST]
    End Enum


    ''' <summary>
    ''' Any value outside GET and POST, such as an integer cast to Method, ends in
    ''' NotImplementedException instead of a request.
    ''' </summary>
    Public Shared Function GetResponse(urlBase As String, parameters As Dictionary(Of String, String), httpMethod As Method) As String
        Select Case httpMethod
            Case Method.GET
                Return GetResponse_GET(urlBase, parameters)
            Case Method.POST
                Return GetResponse_POST(urlBase, parameters)
            Case Else
                Throw New NotImplementedException()
        End Select
    End Function

    ''' <summary>
    ''' Only values go through HttpUtility.UrlEncode; keys are appended as given, so they must
    ''' already be URL-safe. Pairs come out in dictionary enumeration order, so {"q":"a b","n":"1"}
    ''' gives "q=a+b&amp;n=1". A null dictionary never creates the builder and returns String.Empty,
    ''' and an empty dictionary also yields an empty string.
    ''' </summary>
    Private Shared Function ConcatParams(parameters As Dictionary(Of String, String)) As String
        Dim start As Boolean = True
        Dim strBuilder As StringBuilder = Nothing
        If parameters IsNot Nothing Then
            strBuilder = New StringBuilder()

            For Each param As KeyValuePair(Of String, String) In parameters
                ' The start flag puts "&" before every pair but the first, so there is no leading
                ' or trailing separator.
                strBuilder.Append(If(start, "", "&"))
                strBuilder.Append(param.Key + "=" & HttpUtility.UrlEncode(param.Value))

                start = False
            Next
        End If
        If strBuilder IsNot Nothing Then
            Return strBuilder.ToString()
        End If

        Return String.Empty
    End Function

    Public Shared Function GetResponse_GET(url As String, parameters As Dictionary(Of String, String)) As String

        Try
            Dim strParams As String = ConcatParams(parameters)
            Dim fullUri As String
            ' With no parameters the url is used unchanged, so no bare "?" is added. Because "?"
            ' is always the joiner otherwise, the url is expected to carry no query of its own.
            If parameters Is Nothing OrElse parameters.Count = 0 Then
                fullUri = url
            Else
                fullUri = url & "?" & strParams
            End If
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(fullUri), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/x-www-form-urlencoded"
            ' GetResponse sends the request and throws WebException for error statuses, which the
            ' Catch below inspects.
            Dim response As WebResponse = request.GetResponse()
            Dim streamdata As Stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(streamdata)
            Dim reponseFromServer As String = reader.ReadToEnd()

            ' Closing the reader, stream and response releases the connection; an exception thrown
            ' earlier skips these calls.
            reader.Close()
            streamdata.Close()
            response.Close()

            Return reponseFromServer
        Catch ex As WebException
            ' A 404 reply is rethrown as a plain Exception that names the url; any other
            ' WebException is rethrown.
            If TryCast(ex.Response, HttpWebResponse)?.StatusCode = HttpStatusCode.NotFound Then
                Throw New Exception("Not found remote service " & url)
            Else
                Throw ex
            End If
        End Try
    End Function


    Public Shared Function GetResponse_POST(url As String, parameters As Dictionary(Of String, String)) As String
        Try

            Dim strParams As String = ConcatParams(parameters)
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim streamdata As Stream
            ' UrlEncode output is plain ASCII, so values survive this encoding, but any non-ASCII
            ' character in a key is sent as '?'.
            Dim byteArray As Byte() = (New ASCIIEncoding()).GetBytes(strParams)
            ' ContentLength must be set before GetRequestStream and must equal the number of bytes
            ' written, not the number of characters.
            request.ContentLength = byteArray.Length
            streamdata = request.GetRequestStream()
            streamdata.Write(byteArray, 0, byteArray.Length)
            streamdata.Close()
            Dim response As WebResponse = request.GetResponse()
            streamdata = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(streamdata)
            Dim reponseFromServer As String = reader.ReadToEnd()

            reader.Close()
            streamdata.Close()
            response.Close()

            Return reponseFromServer
        Catch ex As WebException
            If TryCast(ex.Response, HttpWebResponse)?.StatusCode = HttpStatusCode.NotFound Then
                Throw New Exception("Not found remote service " & url)
            Else
                Throw ex
            End If
        End Try
    End Function

    ''' <summary>
    ''' The string is sent unchanged as the JSON body, and the reply is read back whole.
    ''' </summary>
    Public Shared Function GetResponse_POST_String(url As String, resString As String) As String
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)

            request.ContentType = "application/json; charset=utf-8"
            request.Method = "POST"

            Dim streamdata As Stream

            ' The length is taken from the UTF-8 bytes because they can outnumber the characters;
            ' "é" is one character but two bytes.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(resString)
            request.ContentLength = bytes.Length
            streamdata = request.GetRequestStream()
            streamdata.Write(bytes, 0, bytes.Length)
            streamdata.Close()
            Dim response As WebResponse = request.GetResponse()
            streamdata = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(streamdata)
            Dim reponseFromServer As String = reader.ReadToEnd()

            reader.Close()
            streamdata.Close()
            response.Close()

            Return reponseFromServer
        Catch ex As WebException
            If TryCast(ex.Response, HttpWebResponse)?.StatusCode = HttpStatusCode.NotFound Then
                Throw New Exception("Not found remote service " & url)
            Else
                Throw ex
            End If
        End Try
    End Function

    Public Shared Function GetResponse_POST_String_Old(url As String, resString As String) As String
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)

            request.ContentType = "application/json; charset=utf-8"
            request.Method = "POST"

            Dim streamdata As Stream

            ' ASCIIEncoding sends each non-ASCII character as '?', one byte per character, even
            ' though the header declares utf-8.
            Dim bytesa As Byte() = (New ASCIIEncoding()).GetBytes(resString)

            request.ContentLength = bytesa.Length
            streamdata = request.GetRequestStream()
            streamdata.Write(bytesa, 0, bytesa.Length)
            streamdata.Close()
            Dim response As WebResponse = request.GetResponse()
            streamdata = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(streamdata)
            Dim reponseFromServer As String = reader.ReadToEnd()

            reader.Close()
            streamdata.Close()
            response.Close()

            Return reponseFromServer
        Catch ex As WebException
            If TryCast(ex.Response, HttpWebResponse)?.StatusCode = HttpStatusCode.NotFound Then
                Throw New Exception("Not found remote service " & url)
            Else
                Throw ex
            End If
        End Try
    End Function



    ''' <summary>
    ''' The body is written but the reply is not read; the caller gets it by calling GetResponse on
    ''' the returned request. Any failure prints its message and returns Nothing, so callers must
    ''' check for Nothing.
    ''' </summary>
    Public Shared Function PostJSON(ByVal url As String, ByVal JsonData As String) As HttpWebRequest
        ' Data to send: should be JSON, else your server will not know what to make of it
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)

            request.ContentType = "application/json; charset=utf-8"
            request.Method = "POST"
            request.UserAgent = "Mozilla/5.0"


            ' StreamWriter over a stream writes UTF-8 without a byte-order mark, matching the
            ' declared charset.
            Using streamWriter As New StreamWriter(request.GetRequestStream())
                streamWriter.Write(JsonData)
                streamWriter.Flush()
                streamWriter.Close()
            End Using

            Return request
        Catch ex As Exception
            ' The message goes to the console in brackets, and the request is then discarded.
            Console.WriteLine("Send Request Error[{0}]", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the reply has been received and printed. Any exception prints its message
    ''' and falls through to False.
    ''' </summary>
    Public Function PostData(urlToPost As String, resString As String) As Boolean
        Dim client = New WebClient()
        Try
            client.Headers("content-type") = "application/json"
            Dim data As Byte()
            ' The JSON body is sent, and the reply read, as UTF-8.
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(resString)
            ' UploadData sends the bytes with the given method and returns the raw reply body.
            data = client.UploadData(urlToPost, "post", bytes)
            ' resString is ByVal, so reusing it for the reply changes only the local copy, never
            ' the caller's string.
            resString = System.Text.Encoding.UTF8.GetString(data)
            Console.WriteLine(resString)
            client.Dispose()
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' UploadString encodes the body with the client's Encoding property, set to UTF-8. The
    ''' result only reports success; the reply is printed.
    ''' </summary>
    Public Function PostString(urlToPost As String, resString As String) As Boolean
        Dim client = New WebClient()
        Try
            client.Headers("content-type") = "application/json"
            client.Encoding = System.Text.Encoding.UTF8

            ' As in PostData, the reply overwrites only the local copy of resString.
            resString = client.UploadString(urlToPost, resString)
            Console.WriteLine(resString)
            client.Dispose()
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)

        End Try
        ' This is reached only after an exception has been caught and printed.
        Return False
    End Function
End Class

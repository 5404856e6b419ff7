Namespace MultipartForm
    ''' <summary>
    ''' Posts the fields set with SetField and one file to URL as multipart/form-data, and keeps the
    ''' server's answer in ResponseText. A failed request leaves the error answer's text there, or
    ''' the error message when the answer has none.
    ''' </summary>
    Public Class MultipartForm
        Public Property URL As String
        Public Property ResponseText As String = ""
        ''' <summary>
        ''' Kept in the order SetField was called; a name set twice is sent as two parts, because
        ''' nothing replaces an earlier entry.
        ''' </summary>
        Private ReadOnly Fields As New List(Of KeyValuePair(Of String, String))

        Public Sub New(url As String)
            Me.URL = url
        End Sub

        Public Sub SetField(name As String, value As String)
            Fields.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Public Sub SendFile(fileName As String)
            ' Cleared first so that a failure before any answer arrives does not leave the
            ' previous call's text behind.
            ResponseText = ""
            ' Ten dashes plus the current tick count in lowercase hex, e.g. ticks 255 give
            ' "----------ff"; every part line puts two more dashes in front of it.
            Dim boundary As String = "----------" & DateTime.Now.Ticks.ToString("x")
            Dim body As New System.IO.MemoryStream
            ' Every text piece is written into memory as UTF-8, so the whole body exists before
            ' the request is created and body.Length can serve as ContentLength.
            Dim write = Sub(text As String)
                            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
                            body.Write(bytes, 0, bytes.Length)
                        End Sub
            Try
                For Each field As KeyValuePair(Of String, String) In Fields
                    write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & field.Key & """" & vbCrLf & vbCrLf & field.Value & vbCrLf)
                Next
                ' Only the last path component goes out as filename; an unreadable or missing file
                ' throws at ReadAllBytes and ends in the general Catch with its message.
                write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & System.IO.Path.GetFileName(fileName) & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
                Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(fileName)
                body.Write(fileBytes, 0, fileBytes.Length)
                ' The leading CRLF closes the raw file bytes before the final boundary, which ends
                ' with two dashes.
                write(vbCrLf & "--" & boundary & "--" & vbCrLf)

                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
                request.Method = "POST"
                request.ContentType = "multipart/form-data; boundary=" & boundary
                request.ContentLength = body.Length
                Using stream As System.IO.Stream = request.GetRequestStream()
                    body.WriteTo(stream)
                End Using
                Using response As System.Net.WebResponse = request.GetResponse(), reader As New System.IO.StreamReader(response.GetResponseStream())
                    ResponseText = reader.ReadToEnd()
                End Using
            Catch ex As System.Net.WebException When ex.Response IsNot Nothing
                Using reader As New System.IO.StreamReader(ex.Response.GetResponseStream())
                    ResponseText = reader.ReadToEnd()
                End Using
                If ResponseText.Length = 0 Then ResponseText = ex.Message
            Catch ex As Exception
                ResponseText = ex.Message
            End Try
        End Sub
    End Class
End Namespace

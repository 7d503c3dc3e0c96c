Option Explicit On


Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class hswebrequest



    Private BadHSCertificate As Boolean

    Public Function URLAction(ByVal url As String, ByRef action As String, ByRef data As String, ByVal headers As String, Optional ByVal silent As Boolean = False) As String

        Dim newcol As New WebHeaderCollection

        Dim INFO As String = ""

        Dim result As String = ""

        If action = "POST" Or action = "GET" Then

            Dim headerLines() As String

            Try
                If Not InStr(headers, ":") = 0 Then

                    headerLines = Split(headers, ":", 2)

                    If WebHeaderCollection.IsRestricted(headerLines(0).Trim) Then
                        If LCase(headerLines(0).Trim) = "content-type" Then
                            result = getPage(url, data, action, newcol, silent, headerLines(1).Trim)
                            Exit Try
                        End If
                    Else
                        newcol.Add(headerLines(0).Trim, headerLines(1).Trim)
                    End If
                End If
                result = getPage(url, data, action, newcol, silent)
            Catch ex As Exception

            End Try


        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns similar to WB request.  
    ''' </summary>
    ''' <param name="url">URL to request</param>
    ''' <param name="Payload">Either URL parameters or payload..</param>
    ''' <param name="action">POST or GET</param>
    ''' <param name="ContentType">"application/x-www-form-urlencoded" might work on POST with URL parameters</param>
    ''' <returns></returns>
    ''' <remarks>No need to URL encode the payload. html headers like user-agent are automatically handled</remarks>
    ''' 

    Private Function getPage(url As String, ByVal payload As String, ByVal action As String, ByVal headers As WebHeaderCollection, Optional ByVal silent As Boolean = False, Optional ByVal ContentType As String = "application/x-www-form-urlencoded") As String
        Dim respStream As Stream
        Dim response As WebResponse = Nothing
        Dim result As String
        BadHSCertificate = False
        Try
            Dim textEncoding As Encoding = Encoding.UTF8
            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = action
            request.ContentType = ContentType
            request.Headers.Add(headers)

            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf MyCertificateValidation)

            If payload <> Nothing AndAlso action <> "GET" Then

                Dim postBytes As Byte()
                Dim reqStream As Stream

                Dim builder As New StringBuilder

                Dim delimiters As Char() = {Chr(63), Chr(61), Chr(38)}

                ' Loop through the string and encode portions that
                ' appear between '?', '=' and '&' characters.
                Dim i As Integer = 0
                Dim pos As Integer
                While (i < payload.Length)

                    ' Find next occurrence of a delimiter.
                    pos = payload.IndexOfAny(delimiters, i)
                    If pos = -1 Then
                        ' If no more occurrences exist, encode
                        ' the remainder of string and exit.
                        builder.Append(HttpUtility.UrlEncode(payload.Substring(i,
                            payload.Length - i), textEncoding))
                        Exit While
                    End If

                    ' Encode the portion of the string from the
                    ' current index up to the position of the 
                    ' delimiter.
                    builder.Append(HttpUtility.UrlEncode(payload.Substring(i,
                        pos - i), textEncoding))

                    ' Append the delimiter.
                    builder.Append(payload.Substring(pos, 1))
                    i = pos + 1 ' Set index to char after delimiter.
                End While

                postBytes = textEncoding.GetBytes(builder.ToString)
                ' Tell the request object the length of the bytes
                ' to transmit.
                request.ContentLength = postBytes.Length
                ' Open the request stream for writing.
                reqStream = request.GetRequestStream

                ' Write the bytes to the request stream.
                reqStream.Write(postBytes, 0, postBytes.Length)
                reqStream.Close()

            Else
                request.ContentLength = 0
            End If

            response = request.GetResponse()
            respStream = response.GetResponseStream



            ' Restore default validation
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            If BadHSCertificate Then
                Return "CertificateError"
            End If

            Dim readStream As StreamReader = New StreamReader(respStream, textEncoding)
            Dim cdata(256) As Char
            Dim read As Integer = readStream.Read(cdata, 0, 256)
            Dim str As String = ""
            While (read > 0)
                Dim temp As String = New [String](cdata, 0, read)
                str += temp
                read = readStream.Read(cdata, 0, 256)
            End While

            result = str
        Catch ex As Exception When silent
            result = ex.Message
            If BadHSCertificate Then Return "CertificateError" ' special case for update file.
        Catch ex As System.Exception When (ex.Message.ToLower.TrimEnd.EndsWith("'reg.vendor.example'") Or ex.Message.ToLower.TrimEnd.EndsWith("'vendor.example'"))
            ' this is what we will see most of the time if internet connection is down
            result = ex.Message
            If BadHSCertificate Then Return "CertificateError"
            WriteMon("Error", "In URLAction " & action & ": " & Replace(Replace(ex.Message.ToLower, "reg.vendor.example", "registration server"), "vendor.example", "registration server"))

        Catch ex As System.Exception
            result = ex.Message
            WriteMon("Error", "In URLAction " & action & ": " & ex.Message)
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
            ' Restore default validation
            ServicePointManager.ServerCertificateValidationCallback = Nothing

        End Try

        Return (result)

    End Function
    Private Function MyCertificateValidation(
       ByVal sender As Object,
       ByVal certificate As X509Certificate,
       ByVal chain As X509Chain,
       ByVal policyErrors As SslPolicyErrors) _
       As Boolean

        If policyErrors = SslPolicyErrors.None Then
            Return True
        End If

        Return False
    End Function
End Class

' A stand-in for the MSXML2.XMLHTTP COM object that AppUd's second way of connecting creates with
' CreateObject; not MSXML. There is no COM here: CreateObject makes this class of the program by its
' ProgId. It makes the request for real, with the members that AppUd calls.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

<ProgId("MSXML2.XMLHTTP")>
Public Class XMLHTTP
    Private request As HttpWebRequest
    Public responseText As String
    Public status As Integer
    Public statusText As String

    Public Sub open(method As String, url As String, Optional async As Boolean = True)
        request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
    End Sub

    Public Sub setRequestHeader(name As String, value As String)
        If name = "Content-Type" Then
            request.ContentType = value
        ElseIf name = "Content-Length" Then
            request.ContentLength = CLng(value)
        Else
            request.Headers(name) = value
        End If
    End Sub

    Public Sub send(Optional body As Byte() = Nothing)
        If body Is Nothing Then
            request.ContentLength = 0
        Else
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
        End Using
        status = CInt(response.StatusCode)
        statusText = response.StatusDescription
        response.Close()
    End Sub
End Class

Imports System.IO
Imports System.Net
Imports System.Text
''' <summary>
''' The address control that opens the Dropdown: it knows the user's PCRID and the server's BaseURL,
''' and sends requests to the server.
''' </summary>
Public Class AddrControl1
    Inherits UserControl

    Public PCRID As String
    Public BaseURL As String

    ''' <summary>
    ''' POSTs data as the request body to url and gives the response body, or "" when the request
    ''' fails or takes longer than timeoutSeconds.
    ''' </summary>
    Public Function Send2ASP(ByVal url As String, ByVal data As String, ByVal timeoutSeconds As Integer) As String
        Try
            Dim request = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "text/xml; charset=utf-8"
            request.Timeout = timeoutSeconds * 1000
            request.ReadWriteTimeout = request.Timeout
            request.Proxy = Nothing
            Dim body = Encoding.UTF8.GetBytes(data)
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
            Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class

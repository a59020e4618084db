Imports System.Collections.Specialized
Imports System.Net

' A client for the pages that the test script serves on 127.0.0.1:18080: keeps cookies, posts a
' page's hidden fields back with the fields a test gives, and sends X-Up-Subno when set.
Public Class Browser
    ''' <summary>
    ''' Every request builds its URL by appending the page name to this address.
    ''' </summary>
    Public Const SITE As String = "http://127.0.0.1:18080/"
    ''' <summary>
    ''' Shared by all requests of this client. It is public so a test can copy one cookie into
    ''' another Browser.
    ''' </summary>
    Public ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' Each Send overwrites it, and Post reads hidden fields from it. A Post therefore sends back
    ''' the state of the last response, and no hidden fields before the first Open.
    ''' </summary>
    Public Html As String = ""
    Public Status As Integer
    Public SubNo As String

    Public Function Open(ByVal page As String) As String
        Return Send(page, Nothing)
    End Function

    ''' <summary>
    ''' fields are name/value pairs in order, so an odd count throws when the missing value is read.
    ''' A given name replaces a hidden field of the same name, because the collection's indexer
    ''' overwrites.
    ''' </summary>
    Public Function Post(ByVal page As String, ByVal ParamArray fields() As String) As String
        Dim form As New NameValueCollection
        ' Only hidden inputs whose attributes appear in exactly this order (type, name, id, value)
        ' are found. Values are HTML-decoded here and URL-escaped again when the body is built.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim body As New List(Of String)
        For Each key As String In form.Keys
            body.Add(Uri.EscapeDataString(key) & "=" & Uri.EscapeDataString(form(key)))
        Next
        Return Send(page, String.Join("&", body))
    End Function

    Private Function Send(ByVal page As String, ByVal body As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(SITE & page), HttpWebRequest)
        request.CookieContainer = cookies
        request.AllowAutoRedirect = True
        ' Added to each request, so a server can tie the calls to one subscriber number even
        ' without cookies.
        If SubNo IsNot Nothing Then request.Headers.Add("X-Up-Subno", SubNo)
        ' A body makes a form POST, and Nothing makes a GET.
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(body)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            ' Error statuses such as 500 arrive as a WebException. Its response is used so Status
            ' and Html still reflect the page. Failures with no response, like a refused
            ' connection, propagate.
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch e As WebException When e.Response IsNot Nothing
            response = CType(e.Response, HttpWebResponse)
        End Try
        Status = CInt(response.StatusCode)
        Using reader As New StreamReader(response.GetResponseStream())
            Html = reader.ReadToEnd()
        End Using
        Return Html
    End Function
End Class

Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports HtmlAgilityPack

''' <summary>
''' A browser for the cam site as the tests use it: it keeps the cookies, follows redirects, reads
''' the page's form and posts it back as a WebForms page does (view state, the clicked button or
''' the __doPostBack target). The site runs at http://localhost:$CAM_PORT/cam/ (CAM_PORT 8080).
''' </summary>
Public Class WebSession
    Public Shared ReadOnly Property BaseUrl() As String
        Get
            Dim port As String = Environment.GetEnvironmentVariable("CAM_PORT")
            If port = "" Then port = "8080"
            Return "http://localhost:" & port & "/cam/"
        End Get
    End Property

    Public ReadOnly Cookies As New CookieContainer
    ''' <summary>The address of the page last loaded (after redirects).</summary>
    Public Url As String
    Public Status As Integer
    Public Html As String
    Public Doc As HtmlDocument
    ''' <summary>The page's form fields by name, as a browser would post them.</summary>
    Public Fields As New Dictionary(Of String, String)

    ''' <summary>A session logged in through the start page.</summary>
    Public Shared Function LogIn(Optional ByVal User As String = "admin", Optional ByVal Password As String = "admin") As WebSession
        Dim s As New WebSession
        s.GetPage("default.aspx")
        s.SetField("txtUserName", User)
        s.SetField("txtPassword", Password)
        s.Click("cmdLogin")
        Return s
    End Function

    ''' <summary>Loads a page by its path under the site (e.g. "security/Users.aspx") or a full address.</summary>
    Public Function GetPage(ByVal Path As String) As String
        Return Send(Resolve(Path), Nothing)
    End Function

    ''' <summary>Posts the current form with the button of that id (or name) as the clicked one.</summary>
    Public Function Click(ByVal Button As String) As String
        Dim form As New Dictionary(Of String, String)(Fields)
        Dim node As HtmlNode = Find(Button)
        Dim name As String = node.GetAttributeValue("name", Button)
        If node.GetAttributeValue("type", "") = "image" Then
            form(name & ".x") = "1"
            form(name & ".y") = "1"
        Else
            form(name) = HttpUtility.HtmlDecode(node.GetAttributeValue("value", ""))
        End If
        Return Submit(form)
    End Function

    ''' <summary>Posts the current form as __doPostBack(Target, Argument) does (link buttons, grid commands).</summary>
    Public Function PostBack(ByVal Target As String, Optional ByVal Argument As String = "") As String
        Dim form As New Dictionary(Of String, String)(Fields)
        Dim node As HtmlNode = Doc.DocumentNode.SelectSingleNode("//*[@id='" & Target & "']")
        If Not node Is Nothing AndAlso node.GetAttributeValue("href", "").Contains("__doPostBack") Then
            ' A link button: take the target its own href names.
            Dim href As String = HttpUtility.HtmlDecode(node.GetAttributeValue("href", ""))
            Target = href.Split("'"c)(1)
        End If
        form("__EVENTTARGET") = Target
        form("__EVENTARGUMENT") = Argument
        Return Submit(form)
    End Function

    ''' <summary>Sets a field by its id or its name.</summary>
    Public Sub SetField(ByVal Field As String, ByVal Value As String)
        Fields(NameOf_(Field)) = Value
    End Sub

    ''' <summary>Ticks or clears a check box (or picks a radio button) by its id or name.</summary>
    Public Sub Check(ByVal Field As String, ByVal Value As Boolean)
        Dim node As HtmlNode = Find(Field)
        Dim name As String = node.GetAttributeValue("name", Field)
        If Value Then
            Fields(name) = node.GetAttributeValue("value", "on")
        ElseIf Fields.ContainsKey(name) Then
            Fields.Remove(name)
        End If
    End Sub

    ''' <summary>Picks the option of a drop-down whose text is Text.</summary>
    Public Sub SelectText(ByVal Field As String, ByVal Text As String)
        Dim node As HtmlNode = Find(Field)
        For Each opt As HtmlNode In node.SelectNodes(".//option")
            If HttpUtility.HtmlDecode(opt.InnerText).Trim = Text Then
                Fields(node.GetAttributeValue("name", Field)) = HttpUtility.HtmlDecode(opt.GetAttributeValue("value", opt.InnerText))
                Exit Sub
            End If
        Next
        Throw New ArgumentException("no option " & Text & " in " & Field)
    End Sub

    ''' <summary>Posts a plain form (not the page's) to a path, as a program would.</summary>
    Public Function PostForm(ByVal Path As String, ByVal Form As Dictionary(Of String, String)) As String
        Return Send(Resolve(Path), Form)
    End Function

    ''' <summary>The text of an element by id, "" when the page has none.</summary>
    Public Function Text(ByVal Id As String) As String
        Dim node As HtmlNode = Doc.DocumentNode.SelectSingleNode("//*[@id='" & Id & "']")
        If node Is Nothing Then Return ""
        Return HttpUtility.HtmlDecode(node.InnerText).Trim
    End Function

    ''' <summary>The page's visible text, tags left out.</summary>
    Public Function PageText() As String
        Return HttpUtility.HtmlDecode(Doc.DocumentNode.InnerText)
    End Function

    ''' <summary>The rows of a grid (table by id), each row's cell texts.</summary>
    Public Function Rows(ByVal GridId As String) As List(Of String())
        Dim result As New List(Of String())
        Dim table As HtmlNode = Doc.DocumentNode.SelectSingleNode("//table[@id='" & GridId & "']")
        If table Is Nothing Then Return result
        For Each tr As HtmlNode In table.SelectNodes("./tr|./tbody/tr")
            Dim cells As New List(Of String)
            For Each td As HtmlNode In If(tr.SelectNodes("./td|./th"), New HtmlNodeCollection(tr))
                cells.Add(HttpUtility.HtmlDecode(td.InnerText).Trim)
            Next
            result.Add(cells.ToArray())
        Next
        Return result
    End Function

    Public Function Find(ByVal IdOrName As String) As HtmlNode
        Dim node As HtmlNode = Doc.DocumentNode.SelectSingleNode("//*[@id='" & IdOrName & "' or @name='" & IdOrName & "']")
        If node Is Nothing Then Throw New ArgumentException("no element " & IdOrName & " on " & Url)
        Return node
    End Function

    Private Function NameOf_(ByVal IdOrName As String) As String
        Return Find(IdOrName).GetAttributeValue("name", IdOrName)
    End Function

    Private Function Resolve(ByVal Path As String) As String
        If Path.StartsWith("http") Then Return Path
        If Url Is Nothing OrElse Not Path.StartsWith(".") Then Return BaseUrl & Path
        Return New Uri(New Uri(Url), Path).ToString()
    End Function

    Private Function Submit(ByVal Form As Dictionary(Of String, String)) As String
        Dim action As String = Url
        Dim formNode As HtmlNode = Doc.DocumentNode.SelectSingleNode("//form")
        If Not formNode Is Nothing AndAlso formNode.GetAttributeValue("action", "") <> "" Then
            action = New Uri(New Uri(Url), HttpUtility.HtmlDecode(formNode.GetAttributeValue("action", ""))).ToString()
        End If
        Return Send(action, Form)
    End Function

    Private Function Send(ByVal Address As String, ByVal Form As Dictionary(Of String, String)) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(Address), HttpWebRequest)
        req.CookieContainer = Cookies
        req.UserAgent = "Mozilla/5.0 (ValdeNor tests)"
        req.AllowAutoRedirect = True
        req.Timeout = 300000
        If Not Form Is Nothing Then
            Dim body As New StringBuilder
            For Each pair As KeyValuePair(Of String, String) In Form
                If body.Length > 0 Then body.Append("&")
                body.Append(HttpUtility.UrlEncode(pair.Key)).Append("=").Append(HttpUtility.UrlEncode(pair.Value))
            Next
            Dim data() As Byte = Encoding.UTF8.GetBytes(body.ToString())
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.ContentLength = data.Length
            Using s As Stream = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When Not ex.Response Is Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Status = CInt(resp.StatusCode)
            Url = resp.ResponseUri.ToString()
            Using r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Html = r.ReadToEnd()
            End Using
        End Using
        Doc = New HtmlDocument
        Doc.LoadHtml(Html)
        ReadFields()
        Return Html
    End Function

    Private Sub ReadFields()
        Fields = New Dictionary(Of String, String)
        For Each node As HtmlNode In If(Doc.DocumentNode.SelectNodes("//input[@name]|//select[@name]|//textarea[@name]"), New HtmlNodeCollection(Nothing))
            Dim name As String = node.GetAttributeValue("name", "")
            Select Case node.Name
                Case "input"
                    Select Case node.GetAttributeValue("type", "text").ToLower
                        Case "submit", "button", "image", "reset", "file"
                        Case "checkbox", "radio"
                            If node.Attributes.Contains("checked") Then Fields(name) = HttpUtility.HtmlDecode(node.GetAttributeValue("value", "on"))
                        Case Else
                            Fields(name) = HttpUtility.HtmlDecode(node.GetAttributeValue("value", ""))
                    End Select
                Case "select"
                    Dim chosen As HtmlNode = node.SelectSingleNode(".//option[@selected]")
                    If chosen Is Nothing Then chosen = node.SelectSingleNode(".//option")
                    If Not chosen Is Nothing Then Fields(name) = HttpUtility.HtmlDecode(chosen.GetAttributeValue("value", chosen.InnerText))
                Case "textarea"
                    Fields(name) = HttpUtility.HtmlDecode(node.InnerText)
            End Select
        Next
    End Sub
End Class

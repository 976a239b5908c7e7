Imports Xunit
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Uses the site that run.sh serves as a browser does: keeps the session cookie and posts a page's form back with its fields.
''' </summary>
Public Class Browser
    Private ReadOnly Client As HttpClient = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Public Property Url As String
    Public Property Html As String

    ''' <summary>Opens the address, signs in as the doctor on the sign-in stand-in, which goes back to the address.</summary>
    Public Shared Function SignedIn(ByVal DoCode As String, ByVal Url As String) As Browser
        Dim b As Browser = New Browser()
        b.Open(Url)
        b.Post(New Dictionary(Of String, String) From {{"DoCode", DoCode}})
        Return b
    End Function

    Public Sub Open(ByVal Url As String)
        Answered(Client.GetAsync(Url).Result)
    End Sub

    ''' <summary>Posts the form as it stands, with the changes given; EventTarget as __doPostBack sets it.</summary>
    Public Sub Post(ByVal Changes As Dictionary(Of String, String), Optional ByVal EventTarget As String = "")
        Dim f As Dictionary(Of String, String) = Fields()
        f("__EVENTTARGET") = EventTarget
        For Each c In Changes
            f(c.Key) = c.Value
        Next
        Answered(Client.PostAsync(Url, New FormUrlEncodedContent(f)).Result)
    End Sub

    Private Sub Answered(ByVal r As HttpResponseMessage)
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Url = r.RequestMessage.RequestUri.PathAndQuery
        Html = r.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>What a browser posts: named inputs that are not buttons or disabled, text areas, and each list's chosen option.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim f As Dictionary(Of String, String) = New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim a As Dictionary(Of String, String) = Attributes(m.Value)
            If a.ContainsKey("name") AndAlso Not a.ContainsKey("disabled") AndAlso a("type") <> "submit" AndAlso a("type") <> "button" Then
                f(a("name")) = a.GetValueOrDefault("value", "")
            End If
        Next
        For Each m As Match In Regex.Matches(Html, "(<textarea\b[^>]*>)(.*?)</textarea>", RegexOptions.Singleline)
            f(Attributes(m.Groups(1).Value)("name")) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(Html, "(<select\b[^>]*>)(.*?)</select>", RegexOptions.Singleline)
            Dim options As String() = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>").Select(Function(o) o.Value).ToArray()
            f(Attributes(m.Groups(1).Value)("name")) = Attributes(If(options.FirstOrDefault(Function(o) o.Contains("selected")), options(0)))("value")
        Next
        Return f
    End Function

    Public Shared Function Attributes(ByVal Tag As String) As Dictionary(Of String, String)
        Return Regex.Matches(Tag, "([\w:-]+)=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
    End Function

    ''' <summary>The posted names of the fields whose id is given, in row order (the footer's last).</summary>
    Public Function Names(ByVal Id As String) As List(Of String)
        Return Fields().Keys.Where(Function(k) k.EndsWith("$" & Id)).ToList()
    End Function

    ''' <summary>The values of the fields whose id is given, in row order.</summary>
    Public Function Values(ByVal Id As String) As List(Of String)
        Return Fields().Where(Function(f) f.Key.EndsWith("$" & Id)).Select(Function(f) f.Value).ToList()
    End Function

    ''' <summary>The rows' item descriptions.</summary>
    Public Function Items() As List(Of String)
        Return Regex.Matches(Html, "<span id=""[^""]*lblItem[^""]*"">(.*?)</span>").Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>What the page's script shows with ShowError, as "title: message".</summary>
    Public Function Message() As String
        Dim m As Match = Regex.Match(Html, "ShowError\('(\w+)','([^']*)'\)")
        Return If(m.Success, m.Groups(1).Value & ": " & m.Groups(2).Value, "")
    End Function

    ''' <summary>The page method GetCompaintExamTemplate as the PageMethods proxy calls it: the rows' ItemSlno, Desc and Slno.</summary>
    Public Function LookUp(ByVal ItemWord As String, ByVal DoCode As String) As List(Of Dictionary(Of String, String))
        Dim body As StringContent = New StringContent(JsonSerializer.Serialize(New With {ItemWord, .docode = DoCode}), Text.Encoding.UTF8, "application/json")
        Dim r As HttpResponseMessage = Client.PostAsync("EMRTemplate.aspx/GetCompaintExamTemplate", body).Result
        Return JsonSerializer.Deserialize(Of Dictionary(Of String, List(Of Dictionary(Of String, String))))(r.Content.ReadAsStringAsync().Result)("d")
    End Function
End Class

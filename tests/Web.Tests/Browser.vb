''' <summary>
''' A session with the site that posts WebForms pages back with their hidden state fields.
''' </summary>
Public Class Browser
    Private ReadOnly Http As HttpClient = Site.Client()
    Public Property Page As String = ""
    Public Property Address As String = ""

    Public Function Open(ByVal Url As String) As String
        Dim R = Http.GetAsync(Url).Result
        Address = R.RequestMessage.RequestUri.PathAndQuery
        Page = R.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    ''' <summary>Posts the current page back with its hidden fields and the given name/value pairs.</summary>
    Public Function Post(ByVal ParamArray NameValues() As String) As String
        Dim Form = Regex.Matches(Page, "<input type=""hidden"" name=""([^""]+)""[^>]*value=""([^""]*)""").Cast(Of Match)() _
            .ToDictionary(Function(M) M.Groups(1).Value, Function(M) HttpUtility.HtmlDecode(M.Groups(2).Value))
        For I As Integer = 0 To NameValues.Length - 1 Step 2
            Form(NameValues(I)) = NameValues(I + 1)
        Next
        Dim Body As String = String.Join("&", Form.Select(Function(F) HttpUtility.UrlEncode(F.Key) & "=" & HttpUtility.UrlEncode(F.Value)))
        Dim R = Http.PostAsync(Address, New StringContent(Body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        Address = R.RequestMessage.RequestUri.PathAndQuery
        Page = R.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    ''' <summary>A postback raised by a control's link (menu item, tree node, panel item).</summary>
    Public Function Click(ByVal Target As String, ByVal Argument As String, ByVal ParamArray NameValues() As String) As String
        Return Post({"__EVENTTARGET", Target, "__EVENTARGUMENT", Argument}.Concat(NameValues).ToArray())
    End Function

    Public Function Login(ByVal User As String, ByVal Password As String) As String
        Open("/messagestorelogin.aspx")
        Return Post("txtUser", User, "txtPassword", Password, "btnLogin", "Login")
    End Function
End Class

' What the tests share: the database of the running site (reset to the sample data before each test)
' and a browser that signs in, opens the page, posts its form back the way a click does and follows redirects.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Site
    ''' <summary>
    ''' Page swaps the text "StaffID=1&amp;StaffRoleID=1" inside Query, so that exact run must stay
    ''' in the constant.
    ''' </summary>
    Public Const BaseUrl As String = "http://127.0.0.1:18080/"
    Public Const Query As String = "LangID=2&StaffID=1&StaffRoleID=1&DocumentTypeID=3&RequestDocumentTypeID=17&InvenID=1"
    Private Const Connection As String = "server=127.0.0.1;port=13306;database=inventory;uid=inventory;pwd=inventory;charset=utf8mb4;SslMode=None"

    Public Sub ResetDatabase()
        ' Climbs four directories from the test output directory to reach src/App_Data, so it
        ' depends on where the build puts the test binaries.
        Dim appData As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "App_Data")
        Using cnn As New MySqlConnection(Connection)
            cnn.Open()
            ' Sql lists the tables over its own connection, and each table is then dropped on cnn.
            For Each row As DataRow In Sql("SELECT table_name FROM information_schema.tables WHERE table_schema = 'inventory'").Rows
                Call New MySqlCommand("DROP TABLE `" & row(0) & "`", cnn).ExecuteNonQuery()
            Next
            ' schema.sql runs first so that the tables exist before sample.sql fills them.
            For Each file As String In {"schema.sql", "sample.sql"}
                Call New MySqlScript(cnn, IO.File.ReadAllText(IO.Path.Combine(appData, file))).Execute()
            Next
        End Using
    End Sub

    Public Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As DataTable
        Using cnn As New MySqlConnection(Connection)
            Dim cmd As New MySqlCommand(text, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            Call New MySqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function

    Public Function Scalar(ByVal text As String, ByVal ParamArray values() As Object) As Object
        ' Takes the first column of the first row, so a query that returns no rows throws.
        Return Sql(text, values).Rows(0)(0)
    End Function

    Public Function Stock(ByVal inventoryID As Integer, ByVal materialID As Integer) As Decimal
        ' COALESCE turns an inventory and material with no movements into 0 rather than NULL, so
        ' the Object result can become a Decimal.
        Return Scalar("SELECT COALESCE(SUM(Amount), 0) FROM stockmovement WHERE InventoryID = @p0 AND MaterialID = @p1", inventoryID, materialID)
    End Function
End Module

Public Class Browser
    ''' <summary>
    ''' Keeps the sign-in session cookie for every later request this browser makes.
    ''' </summary>
    Private ReadOnly cookies As New Net.CookieContainer
    Private ReadOnly client As Net.Http.HttpClient
    Public Html As String = ""
    Public Url As Uri

    Public Sub New(Optional ByVal signIn As Boolean = True)
        client = New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.CookieContainer = cookies})
        If signIn Then Open("signin.aspx?UserName=somchai")
    End Sub

    ''' <summary>
    ''' Html and Url describe the final response after any redirects the handler followed. They are
    ''' set before a failure status throws, and the exception carries the status and the body.
    ''' </summary>
    Private Function Take(ByVal response As Net.Http.HttpResponseMessage) As Browser
        Html = response.Content.ReadAsStringAsync().Result
        Url = response.RequestMessage.RequestUri
        If Not response.IsSuccessStatusCode Then Throw New Exception(response.StatusCode & " " & Url.ToString & vbLf & Html)
        Return Me
    End Function

    Public Function Open(ByVal address As String) As Browser
        Return Take(client.GetAsync(BaseUrl & address).Result)
    End Function

    ' The id of the document that the page's address names.
    Public ReadOnly Property DocumentID As Integer
        Get
            ' Reads DocumentID from the current address, which is usually the page a redirect
            ' landed on.
            Return CInt(Web.HttpUtility.ParseQueryString(Url.Query)("DocumentID"))
        End Get
    End Property

    ' Opens the page with the sample query and what follows it.
    Public Function Page(Optional ByVal more As String = "", Optional ByVal staff As Integer = 1) As Browser
        ' For example, Page("&DocumentID=5", 2) opens
        ' TransferDocument.aspx?LangID=2&StaffID=2&StaffRoleID=2&…&InvenID=1&DocumentID=5. Staff
        ' id and role id always get the same number, and more must begin with "&".
        Return Open("TransferDocument.aspx?" & Query.Replace("StaffID=1&StaffRoleID=1", "StaffID=" & staff & "&StaffRoleID=" & staff) & more)
    End Function

    ' The inside of a start tag, whose quoted values may hold ">".
    Private Const Inside As String = "((?:[^>""]|""[^""]*"")*)"

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' Only finds name="value" with double quotes and whitespace before the name. It returns
        ' the decoded value, or Nothing when there is no match.
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, Net.WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ' What the browser would send for the form as it stands: fields, selected options, ticked boxes; no disabled field unless asked.
    Public Function FormFields(Optional ByVal disabledToo As Boolean = False) As List(Of KeyValuePair(Of String, String))
        Dim fields As New List(Of KeyValuePair(Of String, String))
        ' Inputs with no name are skipped. Unticked checkboxes are skipped, and an input with no
        ' value attribute sends "".
        For Each m As Match In Regex.Matches(Html, "<input" & Inside & ">")
            Dim type As String = Attr(m.Value, "type"), name As String = Attr(m.Value, "name")
            If name Is Nothing OrElse (Not disabledToo AndAlso Attr(m.Value, "disabled") IsNot Nothing) Then Continue For
            If type = "checkbox" AndAlso Attr(m.Value, "checked") Is Nothing Then Continue For
            fields.Add(New KeyValuePair(Of String, String)(name, If(Attr(m.Value, "value"), "")))
        Next
        For Each m As Match In Regex.Matches(Html, "<select" & Inside & ">(.*?)</select>", RegexOptions.Singleline)
            If Not disabledToo AndAlso Attr(m.Groups(1).Value, "disabled") IsNot Nothing Then Continue For
            Dim options = Regex.Matches(m.Groups(2).Value, "<option" & Inside & ">").Cast(Of Match)().Select(Function(o) o.Value).ToList()
            ' Like a browser, it uses the option marked selected, or else the first option. A
            ' select with no options adds nothing.
            Dim chosen As String = If(options.FirstOrDefault(Function(o) o.Contains("selected=")), options.FirstOrDefault())
            If chosen IsNot Nothing Then fields.Add(New KeyValuePair(Of String, String)(Attr(m.Groups(1).Value, "name"), Attr(chosen, "value")))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            ' Leading CR and LF are stripped, matching how HTML drops the newline right after the
            ' textarea tag.
            fields.Add(New KeyValuePair(Of String, String)(Attr(m.Groups(1).Value, "name"), Net.WebUtility.HtmlDecode(m.Groups(2).Value).TrimStart(ChrW(10), ChrW(13))))
        Next
        Return fields
    End Function

    ' Posts the form back as a click on the control does; values given as "name", "value", ... replace the form's.
    Public Function Click(ByVal target As String, ByVal ParamArray values() As String) As Browser
        Dim fields = FormFields()
        ' These are the WebForms postback fields. Putting them in given means any copies already
        ' in the form are replaced.
        Dim given As New Dictionary(Of String, String) From {{"__EVENTTARGET", target}, {"__EVENTARGUMENT", ""}}
        ' Pairs are read two at a time, and a later duplicate name wins. A Nothing value removes
        ' the field entirely: Click("Save", "Note", Nothing) sends no Note.
        For i As Integer = 0 To values.Length - 1 Step 2
            given(values(i)) = values(i + 1)
        Next
        fields.RemoveAll(Function(f) given.ContainsKey(f.Key))
        fields.AddRange(given.Where(Function(g) g.Value IsNot Nothing))
        ' The first form's action is resolved against the current page address.
        Dim action As String = Net.WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Take(client.PostAsync(New Uri(Url, action), New Net.Http.FormUrlEncodedContent(fields)).Result)
    End Function

    ' Text of the element with the id, tags removed.
    Public Function Text(ByVal id As String) As String
        ' The element ends at the first closing tag with the same name. It returns "" when no
        ' element has the id.
        Dim m As Match = Regex.Match(Html, "<(\w+)[^>]*\sid=""" & id & """[^>]*>(.*?)</\1>", RegexOptions.Singleline)
        Return Net.WebUtility.HtmlDecode(Regex.Replace(m.Groups(2).Value, "<[^>]+>", "")).Trim()
    End Function

    ' The start tag of the element with the id.
    Public Function Tag(ByVal id As String) As String
        Return Regex.Match(Html, "<\w+[^>]*\sid=""" & id & """[^>]*>").Value
    End Function

    Public Function Selected(ByVal id As String) As String
        ' Disabled fields are included. The id must equal the field's name, and First throws when
        ' no field has it.
        Return FormFields(True).First(Function(f) f.Key = id).Value
    End Function

    Public Function Options(ByVal id As String) As List(Of String)
        ' Returns every option value in document order, or an empty list when no select has the
        ' id.
        Dim list As String = Regex.Match(Html, "<select[^>]*id=""" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(list, "value=""([^""]*)""").Cast(Of Match)().Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    Public Function Shown(ByVal id As String) As Boolean
        Dim t As String = Tag(id)
        ' False when the element is missing or its start tag contains "display:none" written
        ' exactly like that.
        Return t <> "" AndAlso Not t.Contains("display:none")
    End Function
End Class

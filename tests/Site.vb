<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The site and database that site.sh starts, with the data that each test starts from.
Public Module Site
    Public Const BaseUrl As String = "http://127.0.0.1:8090/"
    Public Const ConnectionString As String = "server=127.0.0.1;port=3307;database=inventory;uid=inventory;pwd=inventory;SslMode=Disabled"
    ''' <summary>
    ''' Page swaps StaffID=1 for the staff it is given; the other values stay.
    ''' </summary>
    Public Const PageQuery As String = "LangID=2&StaffID=1&StaffRoleID=1&InvenID=1"

    ' Inventories 1-3; staff 1 (all permissions) and 2 (none); prefinish Tomato Sauce (P1: a Bottle holds 500 g,
    ' a Case 6000 g) and Dough (P2, Tray 1000 g), whose grams take 2 g of Tomato and 1 g of Flour; 10 kg of each raw in inventory 1.
    Public Sub Reset()
        ' The schema script is read two folders above the test binaries, and it and all seed rows
        ' go in one Execute call, so they run in that order.
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "db", "schema.sql")) &
            "INSERT INTO productlevel VALUES (1, 'Head Office'), (2, 'Kitchen'), (3, 'Store');" &
            "INSERT INTO staffrole VALUES (1, 'Manager', 1, 1, 1, 1), (2, 'Clerk', 0, 0, 0, 0);" &
            "INSERT INTO staffs VALUES (1, 1, 'Ann', 'Admin'), (2, 2, 'Bob', 'Clerk');" &
            "INSERT INTO materials VALUES (10, 'P1', 'Tomato Sauce', 1), (11, 'P2', 'Dough', 1), (20, 'R1', 'Tomato', 0), (21, 'R2', 'Flour', 0);" &
            "INSERT INTO materialunit VALUES (10, 1, 'Bottle', 1, 500, 0, 1), (10, 2, 'Case', 1, 6000, 0, 0), (11, 1, 'Tray', 1, 1000, 0, 1)," &
            " (20, 1, 'Kg', 1, 1000, 0, 1), (21, 1, 'Kg', 1, 1000, 0, 1);" &
            "INSERT INTO prefinishrecipe VALUES (10, 20, 2), (11, 21, 1);" &
            "INSERT INTO materialstock VALUES (1, 20, 10000), (1, 21, 10000);")
    End Sub

    Public Function Connect() As MySqlConnection
        Dim cnn As New MySqlConnection(ConnectionString)
        cnn.Open()
        Return cnn
    End Function

    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cnn As MySqlConnection = Connect()
            Call New CDBUtil().Execute(sql, cnn, values)
        End Using
    End Sub

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cnn As MySqlConnection = Connect()
            ' First column of the first row in the server's type, so COUNT(*) comes back as a Long
            ' (2L in the tests); an empty result throws instead of giving Nothing.
            Return New CDBUtil().List(sql, cnn, values).Rows(0)(0)
        End Using
    End Function

    ' A document of staff 1 in shop 1 for inventory 1, dated today, in that status, with lines (materialID, amount in unit 1).
    Public Function SavedDocument(ByVal status As Integer, ByVal ParamArray lines() As Integer) As Integer
        Exec("INSERT INTO document (ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, DocumentDate, InventoryID, InsertStaffID) VALUES (1, 12, 1, @p0, CURDATE(), 1, 1)", status)
        ' The new document is taken as the highest id, which holds because the assembly attribute
        ' turns off parallel tests.
        Dim id As Integer = CInt(Scalar("SELECT MAX(DocumentID) FROM document"))
        ' lines holds pairs: SavedDocument(1, 10, 1, 11, 2) adds 1 of material 10 and 2 of
        ' material 11.
        For i As Integer = 0 To lines.Length - 1 Step 2
            ' @p2 fills both OrderAmount and Amount, and the unit is always 1.
            Exec("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, OrderAmount, Amount, UnitLargeID) VALUES (@p0, 1, @p1, @p2, @p2, 1)", id, lines(i), lines(i + 1))
        Next
        Return id
    End Function

    Public Function Stock(ByVal inventoryID As Integer, ByVal materialID As Integer) As Decimal
        ' COALESCE turns a missing stock row into 0, as for inventory 2 before anything moves
        ' there.
        Return CDec(Scalar("SELECT COALESCE(SUM(SmallAmount), 0) FROM materialstock WHERE InventoryID = @p0 AND MaterialID = @p1", inventoryID, materialID))
    End Function
End Module

' A signed-in user's browser: GET a page, post back a control with the page's fields as a browser sends them.
Public Class Browser
    ''' <summary>
    ''' One client with a cookie container keeps the sign-in cookie for every later request.
    ''' </summary>
    Private ReadOnly client As HttpClient
    Public Html As String = ""
    ''' <summary>
    ''' The address of the last response after any redirects; PostBack posts to it and Query reads
    ''' it.
    ''' </summary>
    Public Url As Uri

    Public Sub New(Optional ByVal signIn As Boolean = True)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer})
        ' Signing in through login.aspx sets the forms cookie; with signIn False the browser stays
        ' anonymous.
        If signIn Then Open("login.aspx?UserName=tester")
    End Sub

    Public Function Open(ByVal path As String) As Browser
        ' .Result blocks until the response arrives, so calls run strictly in sequence.
        Return Send(client.GetAsync(BaseUrl & path).Result)
    End Function

    Public Function Page(ByVal query As String, Optional ByVal staffID As Integer = 1) As Browser
        ' Page("", 2) opens PrefinishDocument.aspx?&LangID=2&StaffID=2&StaffRoleID=1&InvenID=1.
        Return Open("Inventory/PrefinishDocument.aspx?" & query & "&" & PageQuery.Replace("StaffID=1", "StaffID=" & staffID))
    End Function

    Public Function Document(ByVal documentID As Integer, Optional ByVal action As Integer = 2) As Browser
        Return Page("Action=" & action & "&DocumentID=" & documentID & "&DocumentShopID=1")
    End Function

    ' The attributes of the element with that id.
    Public Function Tag(ByVal id As String) As String
        ' The first opening tag whose id matches exactly, attributes included, or an empty text
        ' when none does.
        Return Regex.Match(Html, "<\w+[^>]*\bid=""" & id & """[^>]*>").Value
    End Function

    ' fields: name, value, name, value, ...
    Public Function PostBack(ByVal eventTarget As String, ByVal ParamArray fields() As String) As Browser
        Dim form As New Dictionary(Of String, String)
        ' Collects the inputs, selects and textareas of the last page, as a browser gathers a
        ' form's fields.
        For Each tag As Match In Regex.Matches(Html, "<(?<t>input)\b(?<a>[^>]*)>|<(?<t>select|textarea)\b(?<a>[^>]*)>(?<c>.*?)</\k<t>>", RegexOptions.Singleline)
            Dim attrs As String = tag.Groups("a").Value
            Dim name As String = Attr(attrs, "name")
            ' Unnamed and disabled fields are not sent, nor checkbox, submit and button inputs,
            ' which a browser sends only when checked or clicked; a caller adds those through
            ' fields.
            If name = "" OrElse attrs.Contains("disabled") OrElse Regex.IsMatch(attrs, "type=""(checkbox|submit|button)""") Then Continue For
            Dim value As String = Attr(attrs, "value")
            If tag.Groups("t").Value = "select" Then
                Dim options As MatchCollection = Regex.Matches(tag.Groups("c").Value, "<option([^>]*)>")
                If options.Count = 0 Then Continue For
                value = ""
                For Each opt As Match In options
                    ' Keeps the first option's value until a selected one appears, and an empty
                    ' first value lets the next option take its place; for options a and b with b
                    ' selected, value goes a then b.
                    If value = "" OrElse opt.Groups(1).Value.Contains("selected") Then value = Attr(opt.Groups(1).Value, "value")
                    If opt.Groups(1).Value.Contains("selected") Then Exit For
                Next
            ElseIf tag.Groups("t").Value = "textarea" Then
                ' Drops the line breaks that open the text and decodes its entities.
                value = Net.WebUtility.HtmlDecode(tag.Groups("c").Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
            End If
            form(name) = value
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            ' Caller fields replace collected ones of the same name or add new ones.
            form(fields(i)) = fields(i + 1)
        Next
        ' Names the control posting back, as ASP.NET's __doPostBack does, with an empty argument.
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = ""
        ' Hidden fields such as the view state go back with the form, since they were collected as
        ' inputs.
        Return Send(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Send(ByVal response As HttpResponseMessage) As Browser
        Html = response.Content.ReadAsStringAsync().Result
        Url = response.RequestMessage.RequestUri
        ' A failing status fails the test with the address and page text.
        Assert.True(response.IsSuccessStatusCode, Url.ToString & ": " & Html)
        Return Me
    End Function

    Private Shared Function Attr(ByVal attrs As String, ByVal name As String) As String
        Return Net.WebUtility.HtmlDecode(Regex.Match(attrs, "\b" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' The text of the element with that id (its value, for an input).
    Public Function Text(ByVal id As String) As String
        ' An element with a closing tag of the same name gives its decoded inner text.
        Dim tag As Match = Regex.Match(Html, "<(\w+)[^>]*\bid=""" & id & """([^>]*)>(.*?)</\1>", RegexOptions.Singleline)
        If tag.Success Then Return Net.WebUtility.HtmlDecode(tag.Groups(3).Value)
        ' Inputs have no closing tag, so their value attribute is read instead.
        Return Attr(Regex.Match(Html, "<input[^>]*\bid=""" & id & """[^>]*>").Value, "value")
    End Function

    ' The selected value of a list, and all its values.
    Public Function Selected(ByVal id As String) As String
        ' Matches the attribute order ASP.NET renders, selected before value; no selection gives
        ' an empty text.
        Return Regex.Match(SelectHtml(id), "<option selected=""selected"" value=""([^""]*)""").Groups(1).Value
    End Function

    Public Function Options(ByVal id As String) As String()
        Return Regex.Matches(SelectHtml(id), "value=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function SelectHtml(ByVal id As String) As String
        Return Regex.Match(Html, "<select[^>]*\bid=""" & id & """.*?</select>", RegexOptions.Singleline).Value
    End Function

    Public Function Query(ByVal name As String) As String
        Return Web.HttpUtility.ParseQueryString(Url.Query)(name)
    End Function
End Class

Namespace ClsWebInventory

    ''' <summary>
    ''' One inventory row from the productlevel table, filled by ShopList from the ProductLevelID
    ''' and ProductLevelName columns.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String = ""
    End Class

    Public Class PropertyValue_Data
        ''' <summary>
        ''' Read from the first property row by GetPropertyValue; it stays 0 when that table has no
        ''' rows.
        ''' </summary>
        Public HasPrefinishFeature As Integer
    End Class

    ''' <summary>
    ''' Text shown and Value returned for one drop-down entry; DropDownListDate puts an entry with
    ''' Value -1 at the top of each list.
    ''' </summary>
    Public Class DropDownListDate_Data
        Public Text As String = ""
        Public Value As Integer
    End Class

    ''' <summary>
    ''' Text and Value pair for a list; Documents.Status fills its Value with DocumentStatus codes.
    ''' </summary>
    Public Class ListItem_Data
        Public Text As String = ""
        Public Value As Integer
    End Class

    Public Class Staff_Data
        Public StaffFirstName As String = ""
        Public StaffLastName As String = ""
    End Class

    Public Class Shops

        ' The inventories that a staff role is set to work in.
        Public Shared Function InventoryDefault(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffRoleID As Integer, ByVal list As List(Of Shop_Data), ByRef resultText As String) As Boolean
            ' Appends to the caller's list rather than replacing it, and always returns True
            ' without setting resultText. DISTINCT matters because documenttypeinventory can hold
            ' one row for each document type, so one inventory can appear several times for the
            ' same role.
            list.AddRange(ShopList(db, cnn, "SELECT DISTINCT p.ProductLevelID, p.ProductLevelName FROM documenttypeinventory d " &
                "JOIN productlevel p ON p.ProductLevelID = d.InventoryID WHERE d.StaffRoleID = @p0 ORDER BY p.ProductLevelID", staffRoleID))
            Return True
        End Function

        Public Shared Function GetPropertyValue(ByVal db As CDBUtil, ByVal cnn As MySqlConnection) As PropertyValue_Data
            Dim data As New PropertyValue_Data
            Dim dt As DataTable = db.List("SELECT HasPrefinishFeature FROM property", cnn)
            ' Only the first row is read; with no row the default of 0 is returned.
            If dt.Rows.Count > 0 Then data.HasPrefinishFeature = dt.Rows(0)("HasPrefinishFeature")
            Return data
        End Function

        ' Every inventory for the head office (inventory 1), else only that inventory.
        Public Shared Function GetInventoryView(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' The @p0 = 1 test is true for every row when invID is 1, so the ProductLevelID filter
            ' is bypassed. For example, invID 3 gives only inventory 3, while invID 1 gives all of
            ' them.
            Return ShopList(db, cnn, "SELECT ProductLevelID, ProductLevelName FROM productlevel WHERE @p0 = 1 OR ProductLevelID = @p0 ORDER BY ProductLevelID", invID)
        End Function

        Public Shared Function GetToInventoryView(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal fromInvID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' Lists every inventory except the source one, as targets for a move. A fromInvID that
            ' matches no row, such as 0, lists them all.
            Return ShopList(db, cnn, "SELECT ProductLevelID, ProductLevelName FROM productlevel WHERE ProductLevelID <> @p0 ORDER BY ProductLevelID", fromInvID)
        End Function

        Private Shared Function ShopList(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal sql As String, ByVal id As Integer) As List(Of Shop_Data)
            Dim list As New List(Of Shop_Data)
            ' The one id fills @p0 wherever it appears in the query, and GetInventoryView uses it
            ' twice.
            For Each row As DataRow In db.List(sql, cnn, id).Rows
                list.Add(New Shop_Data With {.ProductLevelID = row("ProductLevelID"), .ProductLevelName = row("ProductLevelName")})
            Next
            Return list
        End Function

        ' Each list starts with a Value -1 item, "no date".
        Public Class DropDownListDate

            Public Shared Function Year(ByVal langID As Integer, ByVal yearsBack As Integer, ByVal yearsAhead As Integer) As List(Of DropDownListDate_Data)
                ' The years run from yearsBack before the current year to yearsAhead after it. For
                ' example, yearsBack 2 and yearsAhead 1 give "-" and then four years, each with
                ' the year itself as Value.
                Return Items(Now.Year - yearsBack, Now.Year + yearsAhead, Nothing)
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                ' The month names are always English, whatever langID is. MonthNames holds 13
                ' entries, the last one empty, but only the first 12 are read, so Value 1 gets
                ' names(0).
                Return Items(1, 12, CultureInfo.GetCultureInfo("en-US").DateTimeFormat.MonthNames)
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                ' Days 1 to 31 are given for every month, so nothing here stops a day such as 31
                ' from being paired with a shorter month.
                Return Items(1, 31, Nothing)
            End Function

            Private Shared Function Items(ByVal first As Integer, ByVal last As Integer, ByVal names() As String) As List(Of DropDownListDate_Data)
                Dim list As New List(Of DropDownListDate_Data)
                ' Because the placeholder comes first, the real entries start at list index 1.
                list.Add(New DropDownListDate_Data With {.Text = "-", .Value = -1})
                For i As Integer = first To last
                    ' The names are read at i - 1, so when names is given it must hold at least
                    ' last entries and first must be 1 or more.
                    list.Add(New DropDownListDate_Data With {.Text = If(names Is Nothing, i.ToString, names(i - 1)), .Value = i})
                Next
                Return list
            End Function
        End Class
    End Class

    Public Class InventoryUtil
        Public Shared Function GetLangText(ByVal list As List(Of pRoMiSeLanguage.Language_Data), ByVal index As Integer, ByVal defaultText As String) As String
            ' An index past the end of the list, or an entry whose Lang is empty, falls back to
            ' defaultText.
            If index < list.Count AndAlso list(index).Lang <> "" Then Return list(index).Lang
            Return defaultText
        End Function
    End Class

    Public Class Documents

        ' The button disables itself when clicked; its postback script still runs after this.
        ' View state keeps the attribute across postbacks, so the text is put in once.
        Public Shared Sub ClickOnceButton(ByVal page As Page, ByVal button As HtmlButton)
            ' InStr returns 0 when the text is absent, so the prefix is added only once. It goes
            ' in front of any existing script so the button disables before that script runs. When
            ' no onclick is set, the attribute becomes just the disabling text.
            If InStr(button.Attributes("onclick"), "this.disabled=true;") = 0 Then button.Attributes("onclick") = "this.disabled=true;" & button.Attributes("onclick")
        End Sub

        ''' <summary>
        ''' These Values are the DocumentStatus codes that POSInventoryPOROModule tests: 0 working,
        ''' 1 saved, 2 approved and 99 cancelled. The texts are English for any langID.
        ''' </summary>
        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            Dim list As New List(Of ListItem_Data)
            list.Add(New ListItem_Data With {.Value = 0, .Text = "Working"})
            list.Add(New ListItem_Data With {.Value = 1, .Text = "Saved"})
            list.Add(New ListItem_Data With {.Value = 2, .Text = "Approved"})
            list.Add(New ListItem_Data With {.Value = 99, .Text = "Cancelled"})
            Return list
        End Function
    End Class

    Public Class Staffs
        Public Shared Function StaffInfo(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffID As Integer, ByVal data As Staff_Data, ByRef resultText As String) As Boolean
            ' When no staff row matches, the method returns False with the ID in resultText and
            ' leaves data unchanged.
            Dim dt As DataTable = db.List("SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID = @p0", cnn, staffID)
            If dt.Rows.Count = 0 Then
                resultText = "No staff " & staffID
                Return False
            End If
            data.StaffFirstName = dt.Rows(0)("StaffFirstName")
            data.StaffLastName = dt.Rows(0)("StaffLastName")
            Return True
        End Function
    End Class

    Public Class UtilityFunction
        ' Numeric formats with the decimals set in the property row.
        Public Sub FormatParam(ByVal format As FormatClass, ByVal langID As Integer, ByVal cnn As MySqlConnection)
            ' The method opens its own CDBUtil on the given connection. When the property table is
            ' empty, format keeps its earlier values.
            Dim dt As DataTable = New CDBUtil().List("SELECT QtyDecimal, MaterialQtyDecimal FROM property", cnn)
            If dt.Rows.Count = 0 Then Return
            ' The stored decimal count becomes a .NET numeric format string. For example,
            ' QtyDecimal 2 gives "N2", which shows 1234.5 as 1,234.50 under an en-US culture.
            format.QtyFormat = "N" & dt.Rows(0)("QtyDecimal")
            format.MaterialQtyFormat = "N" & dt.Rows(0)("MaterialQtyDecimal")
        End Sub
    End Class

End Namespace

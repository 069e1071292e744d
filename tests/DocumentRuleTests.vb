' The rules that the jobs rest on, through the module as the page calls it.
Public Class DocumentRuleTests
    Implements IDisposable

    ''' <summary>
    ''' Opened after Reset has rebuilt the data, shared by every module call in one test and closed
    ''' in Dispose; xUnit makes a new instance for each test.
    ''' </summary>
    Private ReadOnly cnn As MySqlConnection
    Private text As String = ""

    Public Sub New()
        Reset()
        cnn = Connect()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Close()
    End Sub

    ''' <summary>
    ''' Only the shop varies between tests; the other constructor arguments stay fixed.
    ''' </summary>
    Private Function Documents(Optional ByVal shopID As Integer = 1) As POSInventoryPOROModule.POSInventoryPOROModule
        Return New POSInventoryPOROModule.POSInventoryPOROModule(New CDBUtil, cnn, 1, shopID, 2)
    End Function

    Private Function Load(ByVal documentID As Integer) As PrefinishDocument_Data
        Dim data As New PrefinishDocument_Data
        ' Asserting here makes a failed load stop the test at the load itself.
        Assert.True(Documents().PrefinishDocument_LoadPrefinishDocument(documentID, 1, 0, 0, data, text))
        Return data
    End Function

    <Fact>
    Public Sub Save_NumbersRunPerShop_AndOnlyAnOpenDocumentIsSavedOrCancelled()
        Dim data As PrefinishDocument_Data = Nothing
        ' Each pair is the shop to create in and the number expected after saving: shop 1 gives 1
        ' then 2, and shop 2 starts again at 1.
        For Each shopAndNumber As Integer() In {({1, 1}), ({1, 2}), ({2, 1})}
            data = New PrefinishDocument_Data
            Assert.True(Documents(shopAndNumber(0)).PrefinishDocument_NewDocument(1, Today, 0, 0, data, text))
            Assert.True(Documents().PrefinishDocument_SaveDocumentDataIntoDB(data, 1, 0, Today, Nothing, "", "", text))
            Assert.Equal(shopAndNumber(1), data.PrefinishDocument.DocumentNumber)
        Next
        ' Resaving the shop-2 document with 3 keeps its number 1 and stores 3 as the transfer-to
        ' inventory.
        Assert.True(Documents().PrefinishDocument_SaveDocumentDataIntoDB(data, 1, 3, Today, Nothing, "", "", text))
        Assert.Equal(1, data.PrefinishDocument.DocumentNumber)
        Assert.Equal(3, data.PrefinishDocument.DocumentToInventoryID)

        ' Once cancelled the document has status 99, and neither a second save nor a second cancel
        ' is accepted.
        Assert.True(Documents().PrefinishDocument_CancelDocument(data, 1, text))
        Assert.False(Documents().PrefinishDocument_SaveDocumentDataIntoDB(data, 1, 0, Today, Nothing, "", "", text))
        Assert.False(Documents().PrefinishDocument_CancelDocument(data, 1, text))
        Assert.Equal(99, data.PrefinishDocument.DocumentStatus)
    End Sub

    <Fact>
    Public Sub Lines_AreChangedByIndex_AndOnlyOnAnOpenDocument()
        Dim id As Integer = SavedDocument(1, 10, 1, 11, 1)
        Dim data As PrefinishDocument_Data = Load(id)
        ' Index 2 lies past the two lines, so nothing changes; index 1 is the second line, whose
        ' amount becomes 3, giving amounts 1 and 3.
        Assert.False(Documents().PrefinishDocument_UpdateDocDetail(data, 2, 10, 9, 9, 1, text))
        Assert.True(Documents().PrefinishDocument_UpdateDocDetail(data, 1, 11, 3, 3, 1, text))
        Assert.Equal({1D, 3D}, data.PrefinishDocument.DocDetailList.Select(Function(d) d.Amount))

        ' No WHERE is needed, since after Reset this is the only document.
        Exec("UPDATE document SET DocumentStatus = 2")
        data = Load(id)
        Assert.False(Documents().PrefinishDocument_AddMaterialInDocDetail(data, 10, 1, 1, 1, 0, True, text))
        Assert.False(Documents().PrefinishDocument_DeleteDocDetail({data.PrefinishDocument.DocDetailList(0).DocDetailID}, data, text))
        ' Reloading shows that the refused add and delete left both lines in place.
        Assert.Equal(2, Load(id).PrefinishDocument.DocDetailList.Count)
    End Sub

    <Fact>
    Public Sub StockCheck_ListsTheShortRawMaterials_InSmallUnits()
        Exec("UPDATE materialstock SET SmallAmount = 5000")
        Dim id As Integer = SavedDocument(1, 11, 1)
        ' Worked: 1 Case of Tomato Sauce is 6000 g needing 2 g of Tomato each, 12000 g against
        ' 5000 in stock, while the 1 Tray of Dough needs only 1000 g of Flour, so Tomato alone is
        ' listed.
        Exec("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, OrderAmount, Amount, UnitLargeID) VALUES (@p0, 1, 10, 1, 1, 2)", id)
        Dim lacking As New List(Of MaterialTransferAndCurrentAmount_Data)
        Assert.False(Documents().PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(Load(id), lacking))
        Dim tomato As MaterialTransferAndCurrentAmount_Data = Assert.Single(lacking)
        Assert.Equal("Tomato", tomato.MaterialName)
        Assert.Equal(12000D, tomato.TransferAmount)
        Assert.Equal(5000D, tomato.CurrentAmount)
    End Sub

    <Fact>
    Public Sub Approve_TakesOnlyASavedDocument_SoStockMovesOnce()
        ' 1 Bottle of sauce is 500 g needing 1000 g of Tomato, so inventory 1 drops from 10000 to
        ' 9000 and gains 500 g of sauce.
        Dim id As Integer = SavedDocument(1, 10, 1)
        Assert.True(Documents().PrefinishDocument_ApproveDocumentData(Load(id), Today, 1, text))
        ' The reloaded document is now approved, so a second approve is refused and the figures
        ' below show a single move.
        Assert.False(Documents().PrefinishDocument_ApproveDocumentData(Load(id), Today, 1, text))
        Assert.Equal(9000D, Stock(1, 20))
        Assert.Equal(500D, Stock(1, 10))
    End Sub
End Class

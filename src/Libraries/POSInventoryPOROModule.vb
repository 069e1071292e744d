Namespace POSInventoryPOROModule

    ' Prefinish documents (type 12): their header, lines, approval and stock moves, for one staff in one inventory.
    Public Class POSInventoryPOROModule
        ''' <summary>
        ''' Every load, template check, numbering query and insert here is limited to this
        ''' DocumentTypeID, so a document of another type reads as not found.
        ''' </summary>
        Private Const PrefinishDocumentTypeID As Integer = 12
        ' A line's amount in small units; the lines with their units; those of document @p0 of shop @p1.
        Private Const LineSmallAmount As String = "dd.Amount * u.UnitSmallRatio / u.UnitLargeRatio"
        ''' <summary>
        ''' The join matches both MaterialID and UnitLargeID, so each line meets the unit row of the
        ''' unit it was entered in.
        ''' </summary>
        Private Const LinesWithUnit As String = " FROM docdetail dd JOIN materialunit u ON u.MaterialID = dd.MaterialID AND u.UnitLargeID = dd.UnitLargeID"
        Private Const OfDocument As String = " WHERE dd.DocumentID = @p0 AND dd.ShopID = @p1"
        ' The raw materials that a document's lines take by their recipes, against the stock of inventory @p2.
        Private Const RawMaterialNeedSql As String = "SELECT r.MaterialID, m.MaterialCode, m.MaterialName, SUM(" & LineSmallAmount & " * r.SmallAmount) AS TransferAmount," &
            " COALESCE(MAX(s.SmallAmount), 0) AS CurrentAmount" & LinesWithUnit &
            " JOIN prefinishrecipe r ON r.PrefinishMaterialID = dd.MaterialID JOIN materials m ON m.MaterialID = r.MaterialID" &
            " LEFT JOIN materialstock s ON s.InventoryID = @p2 AND s.MaterialID = r.MaterialID" & OfDocument & " GROUP BY r.MaterialID, m.MaterialCode, m.MaterialName"

        Private ReadOnly db As CDBUtil
        Private ReadOnly cnn As MySqlConnection
        Private ReadOnly staffID As Integer
        ''' <summary>
        ''' This value is the ShopID written on new documents and the inventory used for PAR
        ''' lookups. It is fixed for the object's life.
        ''' </summary>
        Private ReadOnly invID As Integer

        ''' <summary>
        ''' All queries and transactions run through this one db and cnn. The statements inside
        ''' InTransaction rely on sharing the connection.
        ''' </summary>
        Public Sub New(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffID As Integer, ByVal invID As Integer, ByVal langID As Integer)
            Me.db = db
            Me.cnn = cnn
            Me.staffID = staffID
            Me.invID = invID
        End Sub

#Region "Permissions and document type"
        Public Function StaffCanPODocument() As Boolean
            Return RolePermission("CanPODocument")
        End Function

        Public Function StaffCanApproveDocument() As Boolean
            Return RolePermission("CanApproveDocument")
        End Function

        Public Function StaffCanCancelDocument() As Boolean
            Return RolePermission("CanCancelDocument")
        End Function

        Public Function CanEditMultipleDocDetail() As Boolean
            Return RolePermission("CanEditMultipleDocDetail")
        End Function

        Private Function RolePermission(ByVal column As String) As Boolean
            ' The column name is placed into the SQL text, and only the four fixed names above are
            ' passed. The result is False for an unknown staff and otherwise the role's flag.
            Dim dt As DataTable = db.List("SELECT r." & column & " FROM staffs s JOIN staffrole r ON r.StaffRoleID = s.StaffRoleID WHERE s.StaffID = @p0", cnn, staffID)
            Return dt.Rows.Count > 0 AndAlso CBool(dt.Rows(0)(0))
        End Function

        Public Function HasTemplateForThisDocumentType(ByVal documentTypeID As Integer) As Boolean
            ' A non-cancelled template from any shop counts.
            Return db.List("SELECT DocumentID FROM document WHERE DocumentTypeID = @p0 AND IsTemplate = 1 AND DocumentStatus <> 99", cnn, documentTypeID).Rows.Count > 0
        End Function

        Public Function GetDocumentTypePropertyData(ByVal documentTypeID As Integer) As DocumentTypeProperty_Data
            Dim data As New DocumentTypeProperty_Data
            ' When the type has no row, both flags stay False.
            Dim dt As DataTable = db.List("SELECT NewDocumentOnlyFromTemplate, HasOrderAmountDocumentForPrefinish FROM documenttype WHERE DocumentTypeID = @p0", cnn, documentTypeID)
            If dt.Rows.Count > 0 Then
                data.NewDocumentOnlyFromTemplate = CBool(dt.Rows(0)(0))
                data.HasOrderAmountDocumentForPrefinish = CBool(dt.Rows(0)(1))
            End If
            Return data
        End Function
#End Region

#Region "Inventories"
        ' The inventories set for the role and document type; none set, none listed.
        Public Function ListInventoryName(ByVal staffRoleID As Integer, ByVal documentTypeID As Integer, ByVal list As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
            ' staffRoleID fills @p0 and documentTypeID fills @p1, following the ParamArray order.
            Return InventoryList("SELECT p.ProductLevelID, p.ProductLevelName FROM documenttypeinventory d JOIN productlevel p ON p.ProductLevelID = d.InventoryID" &
                " WHERE d.StaffRoleID = @p0 AND d.DocumentTypeID = @p1 ORDER BY p.ProductLevelID", list, staffRoleID, documentTypeID)
        End Function

        ' The inventories set for the document type, but fromInvID.
        Public Function ListInventoryViewForSelectInventory(ByVal fromInvID As Integer, ByVal documentTypeID As Integer, ByVal list As List(Of ListInventory_Data), ByRef resultText As String) As Boolean
            ' Here @p0 is the document type and @p1 is the excluded inventory, the reverse of the
            ' parameter order. DISTINCT removes the repeats when several roles set the same
            ' inventory.
            Return InventoryList("SELECT DISTINCT p.ProductLevelID, p.ProductLevelName FROM documenttypeinventory d JOIN productlevel p ON p.ProductLevelID = d.InventoryID" &
                " WHERE d.DocumentTypeID = @p0 AND d.InventoryID <> @p1 ORDER BY p.ProductLevelID", list, documentTypeID, fromInvID)
        End Function

        Private Function InventoryList(ByVal sql As String, ByVal list As List(Of ListInventory_Data), ByVal ParamArray values() As Object) As Boolean
            ' The values are passed on as @p0, @p1 and so on by position. Rows are appended to the
            ' caller's list, and the method always returns True.
            For Each row As DataRow In db.List(sql, cnn, values).Rows
                list.Add(New ListInventory_Data With {.InventoryID = row("ProductLevelID"), .InventoryName = row("ProductLevelName")})
            Next
            Return True
        End Function
#End Region

#Region "Document"
        ' The staff's newest working (status 0) document of the type, its IDs set on doc.
        Public Function SearchWorkingDocumentForThisStaff(ByVal workingStaffID As Integer, ByVal documentTypeID As Integer, ByRef isWorking As Boolean, ByVal doc As Document_Data, ByRef resultText As String) As Boolean
            ' The newest document is the one with the highest DocumentID, and templates are
            ' skipped. When none matches, isWorking is False, doc is left unchanged, and the
            ' result is still True.
            Dim dt As DataTable = db.List("SELECT DocumentID, ShopID FROM document WHERE InsertStaffID = @p0 AND DocumentTypeID = @p1 AND DocumentStatus = 0 AND IsTemplate = 0" &
                " ORDER BY DocumentID DESC LIMIT 1", cnn, workingStaffID, documentTypeID)
            isWorking = dt.Rows.Count > 0
            If isWorking Then
                doc.DocumentID = dt.Rows(0)("DocumentID")
                doc.DocumentShopID = dt.Rows(0)("ShopID")
            End If
            Return True
        End Function

        Public Function PrefinishDocument_LoadPrefinishDocument(ByVal documentID As Integer, ByVal documentShopID As Integer, ByVal oldDocumentID As Integer, ByVal oldDocumentShopID As Integer, ByVal data As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' The d.* row supplies the header columns read into doc below.
            Dim dt As DataTable = db.List("SELECT d.*, t.DocumentTypeName, t.HasOrderAmountDocumentForPrefinish FROM document d JOIN documenttype t ON t.DocumentTypeID = d.DocumentTypeID" &
                " WHERE d.DocumentID = @p0 AND d.ShopID = @p1 AND d.DocumentTypeID = @p2", cnn, documentID, documentShopID, PrefinishDocumentTypeID)
            If dt.Rows.Count = 0 Then
                resultText = "The document was not found."
                Return False
            End If
            Dim row As DataRow = dt.Rows(0)
            ' New objects are built and assigned into data below, so any Document_Data reference
            ' taken before this call becomes stale. Each change method therefore re-reads
            ' data.PrefinishDocument after Reload.
            Dim doc As New Document_Data With {.DocumentID = documentID, .DocumentShopID = documentShopID, .DocumentTypeName = row("DocumentTypeName"),
                .DocumentNumber = row("DocumentNumber"), .DocumentStatus = row("DocumentStatus"), .DocumentDate = row("DocumentDate"),
                .DocumentInventoryID = row("InventoryID"), .DocumentToInventoryID = row("ToInventoryID"), .DocumentRefNumber = row("DocumentRefNumber"),
                .DocumentNote = row("DocumentNote"), .InsertStaffID = row("InsertStaffID"), .UpdateStaffID = row("UpdateStaffID"),
                .ApproveDocStaffID = row("ApproveStaffID"), .CancelStaffID = row("CancelStaffID")}
            ' DueDate is the only header column tested for DBNull before it is read.
            If Not IsDBNull(row("DueDate")) Then doc.DueDate = row("DueDate")
            ' The order copy carries the IDs and status but none of the other header fields.
            Dim order As New Document_Data With {.DocumentID = documentID, .DocumentShopID = documentShopID, .DocumentStatus = doc.DocumentStatus}
            ' One query fills both lists in the same loop, so index i in one list is the same line
            ' as index i in the other.
            For Each line As DataRow In db.List("SELECT dd.DocDetailID, dd.MaterialID, m.MaterialCode, m.MaterialName, dd.OrderAmount, dd.Amount, dd.UnitLargeID, u.UnitLargeName" &
                    LinesWithUnit & " JOIN materials m ON m.MaterialID = dd.MaterialID" & OfDocument & " ORDER BY dd.DocDetailID", cnn, documentID, documentShopID).Rows
                doc.DocDetailList.Add(Detail(line, "Amount"))
                order.DocDetailList.Add(Detail(line, "OrderAmount"))
            Next
            data.PrefinishDocument = doc
            data.OrderAmountForPrefinishDocument = order
            data.HasOrderAmountPrefinishDocument = CBool(row("HasOrderAmountDocumentForPrefinish"))
            Return True
        End Function

        ''' <summary>
        ''' amountColumn decides which column becomes Amount; every other field is read the same
        ''' way.
        ''' </summary>
        Private Shared Function Detail(ByVal line As DataRow, ByVal amountColumn As String) As DocDetail_Data
            Return New DocDetail_Data With {.DocDetailID = line("DocDetailID"), .MaterialID = line("MaterialID"), .MaterialCode = line("MaterialCode"),
                .MaterialName = line("MaterialName"), .Amount = line(amountColumn), .UnitID = line("UnitLargeID"), .UnitName = line("UnitLargeName")}
        End Function

        Private Function Reload(ByVal data As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' Re-reads the document by its current IDs; zeros are passed for the old IDs.
            Return PrefinishDocument_LoadPrefinishDocument(data.PrefinishDocument.DocumentID, data.PrefinishDocument.DocumentShopID, 0, 0, data, resultText)
        End Function

        ' A new document of the staff's shop for inventoryID.
        Public Function PrefinishDocument_NewDocument(ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal toInventoryID As Integer, ByVal documentStatus As Integer, ByVal data As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' ShopID comes from the constructor's invID, not from inventoryID. No DocumentNumber
            ' is written here; the first save assigns it.
            db.Execute("INSERT INTO document (ShopID, DocumentTypeID, DocumentStatus, DocumentDate, InventoryID, ToInventoryID, InsertStaffID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                cnn, invID, PrefinishDocumentTypeID, documentStatus, documentDate.Date, inventoryID, toInventoryID, staffID)
            ' LAST_INSERT_ID is tracked per connection, so it must run on the same cnn straight
            ' after the insert to get the new DocumentID.
            Return PrefinishDocument_LoadPrefinishDocument(CInt(db.List("SELECT LAST_INSERT_ID()", cnn).Rows(0)(0)), invID, 0, 0, data, resultText)
        End Function

        Public Function PrefinishDocument_NewDocumentFromTemplate(ByVal inventoryID As Integer, ByVal documentDate As Date, ByVal toInventoryID As Integer, ByVal documentStatus As Integer, ByVal templateDocumentID As Integer, ByVal templateShopID As Integer, ByVal data As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            ' The template must be of type 12 and flagged IsTemplate; its status is not checked.
            If db.List("SELECT DocumentID FROM document WHERE DocumentID = @p0 AND ShopID = @p1 AND DocumentTypeID = @p2 AND IsTemplate = 1", cnn, templateDocumentID, templateShopID, PrefinishDocumentTypeID).Rows.Count = 0 Then
                resultText = "The template was not found."
                Return False
            End If
            If Not PrefinishDocument_NewDocument(inventoryID, documentDate, toInventoryID, documentStatus, data, resultText) Then Return False
            ' @p0 and @p1 select the template's lines, while @p2 and @p3 are the new document. The
            ' ORDER BY inserts rows in template order, so the loaded lines, sorted by DocDetailID,
            ' follow that order.
            db.Execute("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, OrderAmount, Amount, UnitLargeID) SELECT @p2, @p3, MaterialID, OrderAmount, Amount, UnitLargeID" &
                " FROM docdetail WHERE DocumentID = @p0 AND ShopID = @p1 ORDER BY DocDetailID", cnn, templateDocumentID, templateShopID, data.PrefinishDocument.DocumentID, data.PrefinishDocument.DocumentShopID)
            ' A second load is needed because PrefinishDocument_NewDocument loaded the document
            ' before it had lines.
            Return Reload(data, resultText)
        End Function

        ' Saves the header of a working or saved document, which is then saved (status 1); the first save numbers it.
        Public Function PrefinishDocument_SaveDocumentDataIntoDB(ByVal data As PrefinishDocument_Data, ByVal inventoryID As Integer, ByVal toInventoryID As Integer, ByVal documentDate As Date, ByVal dueDate As Date, ByVal note As String, ByVal refNumber As String, ByRef resultText As String) As Boolean
            Dim doc As Document_Data = data.PrefinishDocument
            ' Approved and cancelled documents, and unloaded ones at -1, stop here.
            If Not IsOpen(doc, resultText) Then Return False
            Dim number As Integer = doc.DocumentNumber
            If number = 0 Then
                ' The next number is the highest number for this type in the shop plus 1. For
                ' example, a shop whose numbers end at 7 gets 8, and a shop with none gets 1. A
                ' number once set is kept on later saves.
                number = db.List("SELECT COALESCE(MAX(DocumentNumber), 0) + 1 FROM document WHERE DocumentTypeID = @p0 AND ShopID = @p1", cnn, PrefinishDocumentTypeID, doc.DocumentShopID).Rows(0)(0)
            End If
            ' Placeholders are bound by argument position, so @p9 can appear before @p7 in the
            ' text. A dueDate equal to Nothing is written as NULL, and CObj gives both branches of
            ' If the type Object.
            db.Execute("UPDATE document SET InventoryID = @p0, ToInventoryID = @p1, DocumentDate = @p2, DocumentNote = @p3, DocumentRefNumber = @p4, UpdateStaffID = @p5," &
                " DocumentNumber = @p6, DocumentStatus = 1, DueDate = @p9 WHERE DocumentID = @p7 AND ShopID = @p8",
                cnn, inventoryID, toInventoryID, documentDate.Date, note, refNumber, staffID, number, doc.DocumentID, doc.DocumentShopID, If(dueDate = Nothing, DBNull.Value, CObj(dueDate.Date)))
            Return Reload(data, resultText)
        End Function

        ' Cancels a working, saved or approved document; an approved one has its stock moves undone.
        Public Function PrefinishDocument_CancelDocument(ByVal data As PrefinishDocument_Data, ByVal cancelStaffID As Integer, ByRef resultText As String) As Boolean
            Dim doc As Document_Data = data.PrefinishDocument
            ' Only statuses 0, 1 and 2 pass; 99 (already cancelled) and -1 (not loaded) are
            ' refused.
            If doc.DocumentStatus < 0 OrElse doc.DocumentStatus > 2 Then
                resultText = "This document can not be cancelled."
                Return False
            End If
            ' The stock reversal and the status change commit or roll back together. Because of
            ' AndAlso, Reload runs only after a commit.
            Return InTransaction(Sub()
                                     ' The test uses the status as last loaded. Sign -1 applies
                                     ' the recorded moves negated, so a move of -23 for raw
                                     ' material X puts 23 back; the move rows themselves stay.
                                     If doc.DocumentStatus = 2 Then ApplyStockMoves(doc, -1)
                                     db.Execute("UPDATE document SET DocumentStatus = 99, CancelStaffID = @p0 WHERE DocumentID = @p1 AND ShopID = @p2", cnn, cancelStaffID, doc.DocumentID, doc.DocumentShopID)
                                 End Sub, resultText) AndAlso Reload(data, resultText)
        End Function

        Private Shared Function IsOpen(ByVal doc As Document_Data, ByRef resultText As String) As Boolean
            If doc.DocumentStatus = 0 OrElse doc.DocumentStatus = 1 Then Return True
            resultText = "Only a working or saved document can be changed."
            Return False
        End Function
#End Region

#Region "Lines"
        ' The prefinish material of the code, with the amount and unit of its line on doc.
        Public Function Material_GetPrefinishMaterialByCode(ByVal materialCode As String, ByVal doc As Document_Data, ByVal list As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
            ' Every prefinish material with the code is added to the caller's list. Find takes the
            ' first line on doc with that material.
            For Each row As DataRow In db.List("SELECT MaterialID, MaterialName FROM materials WHERE MaterialCode = @p0 AND IsPrefinish = 1", cnn, materialCode).Rows
                Dim material As New ListMaterialDetail_Data With {.MaterialID = row("MaterialID"), .MaterialName = row("MaterialName")}
                Dim line As DocDetail_Data = doc.DocDetailList.Find(Function(d) d.MaterialID = material.MaterialID)
                If line IsNot Nothing Then
                    material.AddAmount = line.Amount
                    material.AddUnitLargeID = line.UnitID
                End If
                list.Add(material)
            Next
            ' With no match, the method returns False and resultText is set to "No Data".
            If list.Count = 0 Then resultText = "No Data"
            Return list.Count > 0
        End Function

        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal doc As Document_Data, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal showStock As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim list As New List(Of MaterialUnitForDocDetail_Data)
            ' Lists every unit of the material, ordered by UnitLargeID, with the ratios that
            ' LineSmallAmount uses and IsDefault marking the default unit.
            For Each row As DataRow In db.List("SELECT * FROM materialunit WHERE MaterialID = @p0 ORDER BY UnitLargeID", cnn, materialID).Rows
                list.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = row("UnitLargeID"), .UnitLargeName = row("UnitLargeName"), .UnitLargeRatio = row("UnitLargeRatio"),
                    .UnitSmallRatio = row("UnitSmallRatio"), .DefaultPrice = row("DefaultPrice"), .IsDefault = CBool(row("IsDefault"))})
            Next
            Return list
        End Function

        ' The material's standard PAR in this inventory, in small units (column PARSmallAmount); no row where none is set.
        Public Function PrefinishDocument_ListMaterialStandardPARDataTable(ByVal materialID As Integer) As DataTable
            ' Uses the inventory given to the constructor, not the document's inventory.
            Return db.List("SELECT PARSmallAmount FROM prefinishstandardpar WHERE InventoryID = @p0 AND MaterialID = @p1", cnn, invID, materialID)
        End Function

        ' Adds a line; with updateExisting, a material already on the document has that line updated instead.
        Public Function PrefinishDocument_AddMaterialInDocDetail(ByVal data As PrefinishDocument_Data, ByVal materialID As Integer, ByVal orderAmount As Decimal, ByVal amount As Decimal, ByVal unitID As Integer, ByRef noRow As Integer, ByVal updateExisting As Boolean, ByRef resultText As String) As Boolean
            Dim doc As Document_Data = data.PrefinishDocument
            If Not IsOpen(doc, resultText) Then Return False
            ' When updateExisting is False, noRow is -1 and the method always inserts, so a
            ' material can appear on several lines. When it is True, the first line with the
            ' material is updated.
            noRow = If(updateExisting, doc.DocDetailList.FindIndex(Function(d) d.MaterialID = materialID), -1)
            If noRow >= 0 Then Return PrefinishDocument_UpdateDocDetail(data, noRow, materialID, orderAmount, amount, unitID, resultText)
            db.Execute("INSERT INTO docdetail (DocumentID, ShopID, MaterialID, OrderAmount, Amount, UnitLargeID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                cnn, doc.DocumentID, doc.DocumentShopID, materialID, orderAmount, amount, unitID)
            ' The count before the reload is where the new line loads when its DocDetailID sorts
            ' last. For example, a document with 3 lines returns noRow 3.
            noRow = doc.DocDetailList.Count
            Return Reload(data, resultText)
        End Function

        ' Changes the line at index of the document's DocDetailList.
        Public Function PrefinishDocument_UpdateDocDetail(ByVal data As PrefinishDocument_Data, ByVal index As Integer, ByVal materialID As Integer, ByVal orderAmount As Decimal, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As Boolean
            Dim doc As Document_Data = data.PrefinishDocument
            If Not IsOpen(doc, resultText) Then Return False
            ' The index is checked against the list as last loaded, so data must be current.
            If index < 0 OrElse index >= doc.DocDetailList.Count Then
                resultText = "The line is not on this document."
                Return False
            End If
            ' The row is found by DocDetailID alone, taken from this document's loaded lines. The
            ' update can also change the line's material.
            db.Execute("UPDATE docdetail SET MaterialID = @p0, OrderAmount = @p1, Amount = @p2, UnitLargeID = @p3 WHERE DocDetailID = @p4",
                cnn, materialID, orderAmount, amount, unitID, doc.DocDetailList(index).DocDetailID)
            Return Reload(data, resultText)
        End Function

        Public Function PrefinishDocument_DeleteDocDetail(ByVal docDetailIDs() As Integer, ByVal data As PrefinishDocument_Data, ByRef resultText As String) As Boolean
            Dim doc As Document_Data = data.PrefinishDocument
            If Not IsOpen(doc, resultText) Then Return False
            ' Each ID is deleted on its own, and an ID not on this document matches no row. An
            ' empty array still reloads.
            For Each docDetailID As Integer In docDetailIDs
                db.Execute("DELETE FROM docdetail WHERE DocDetailID = @p0 AND DocumentID = @p1 AND ShopID = @p2", cnn, docDetailID, doc.DocumentID, doc.DocumentShopID)
            Next
            Return Reload(data, resultText)
        End Function
#End Region

#Region "Approve"
        ' The raw materials that the lines take and the document's inventory lacks go into list; True where none is short.
        Public Function PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(ByVal data As PrefinishDocument_Data, ByVal list As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
            ' Uses the document's own inventory. The result is True only when nothing was
            ' appended, so a list that is not empty on entry gives False.
            Dim doc As Document_Data = data.PrefinishDocument
            For Each row As DataRow In db.List(RawMaterialNeedSql, cnn, doc.DocumentID, doc.DocumentShopID, doc.DocumentInventoryID).Rows
                ' Only a need greater than the stock is listed. For example, a need of 23 against
                ' a stock of 20 is listed, while a need equal to the stock passes.
                If CDec(row("TransferAmount")) > CDec(row("CurrentAmount")) Then
                    list.Add(New MaterialTransferAndCurrentAmount_Data With {.MaterialID = row("MaterialID"), .MaterialCode = row("MaterialCode"),
                        .MaterialName = row("MaterialName"), .TransferAmount = row("TransferAmount"), .CurrentAmount = row("CurrentAmount")})
                End If
            Next
            Return list.Count = 0
        End Function

        ' A document dated after today is not approved; else newDocumentDate is its date.
        Public Function Document_CheckValidDateForApproveDocument(ByVal doc As Document_Data, ByRef newDocumentDate As Date, ByRef resultText As String) As Boolean
            ' The date part is compared with the local Today. On failure, newDocumentDate is left
            ' unchanged.
            If doc.DocumentDate.Date > Today Then
                resultText = "A document dated after today can not be approved."
                Return False
            End If
            newDocumentDate = doc.DocumentDate
            Return True
        End Function

        ' Approves a saved document: its raw materials out of its inventory, the prefinish goods into
        ' the transfer-to inventory where one is set, else into its own.
        Public Function PrefinishDocument_ApproveDocumentData(ByVal data As PrefinishDocument_Data, ByVal documentDate As Date, ByVal approveStaffID As Integer, ByRef resultText As String) As Boolean
            Dim doc As Document_Data = data.PrefinishDocument
            If doc.DocumentStatus <> 1 Then
                resultText = "Only a saved document can be approved."
                Return False
            End If
            ' A ToInventoryID of 0 or less means no target, so the goods go into the document's
            ' own inventory.
            Dim goodsInventoryID As Integer = If(doc.DocumentToInventoryID > 0, doc.DocumentToInventoryID, doc.DocumentInventoryID)
            Return InTransaction(Sub()
                                     ' The document date is replaced by the date passed in. Stock
                                     ' is not checked again here; that is done only by the
                                     ' separate check method.
                                     db.Execute("UPDATE document SET DocumentStatus = 2, ApproveStaffID = @p0, ApproveDate = NOW(), DocumentDate = @p1 WHERE DocumentID = @p2 AND ShopID = @p3",
                                         cnn, approveStaffID, documentDate.Date, doc.DocumentID, doc.DocumentShopID)
                                     ' Writes one negative move for each raw material, taken from
                                     ' the document's inventory. @p2 serves as both the stock
                                     ' inventory in the query and the InventoryID of the move.
                                     db.Execute("INSERT INTO documentstockmove (DocumentID, ShopID, InventoryID, MaterialID, SmallAmount) SELECT @p0, @p1, @p2, MaterialID, -TransferAmount FROM (" &
                                         RawMaterialNeedSql & ") needs", cnn, doc.DocumentID, doc.DocumentShopID, doc.DocumentInventoryID)
                                     ' Writes one positive move for each prefinish material, its
                                     ' lines summed in small units, into goodsInventoryID.
                                     db.Execute("INSERT INTO documentstockmove (DocumentID, ShopID, InventoryID, MaterialID, SmallAmount) SELECT @p0, @p1, @p2, dd.MaterialID, SUM(" &
                                         LineSmallAmount & ")" & LinesWithUnit & OfDocument & " GROUP BY dd.MaterialID", cnn, doc.DocumentID, doc.DocumentShopID, goodsInventoryID)
                                     ' Runs last because it applies every recorded move of the
                                     ' document, so the moves must already be written.
                                     ApplyStockMoves(doc, 1)
                                 End Sub, resultText) AndAlso Reload(data, resultText)
        End Function

        ' Adds the document's recorded stock moves to the stock, times sign.
        Private Sub ApplyStockMoves(ByVal doc As Document_Data, ByVal sign As Integer)
            ' Inserts a stock row, or adds to an existing one when the table's unique key already
            ' holds that inventory and material. sign scales each move; for example, -1 turns a
            ' move of +36 into -36.
            db.Execute("INSERT INTO materialstock (InventoryID, MaterialID, SmallAmount) SELECT InventoryID, MaterialID, @p2 * SmallAmount FROM documentstockmove" &
                " WHERE DocumentID = @p0 AND ShopID = @p1 ON DUPLICATE KEY UPDATE SmallAmount = materialstock.SmallAmount + VALUES(SmallAmount)", cnn, doc.DocumentID, doc.DocumentShopID, sign)
        End Sub

        Private Function InTransaction(ByVal work As Action, ByRef resultText As String) As Boolean
            ' Every statement runs on the same cnn, so all of them fall inside this transaction.
            ' Only MySqlException is caught and rolled back, with its message put into resultText.
            db.Execute("START TRANSACTION", cnn)
            Try
                work()
                db.Execute("COMMIT", cnn)
                Return True
            Catch ex As MySqlException
                db.Execute("ROLLBACK", cnn)
                resultText = ex.Message
                Return False
            End Try
        End Function
#End Region

    End Class

End Namespace

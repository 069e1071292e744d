Namespace POSInventoryPOROModule

    Public Class PrefinishDocument_Data
        ''' <summary>
        ''' Holds the lines with the dd.Amount column as Amount.
        ''' </summary>
        Public PrefinishDocument As New Document_Data
        ' Lines beside PrefinishDocument's, one for one, with the order amount as Amount.
        Public OrderAmountForPrefinishDocument As New Document_Data
        ''' <summary>
        ''' Copied at each load from the document type's HasOrderAmountDocumentForPrefinish column.
        ''' </summary>
        Public HasOrderAmountPrefinishDocument As Boolean
    End Class

    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentTypeName As String = ""
        Public DocumentNumber As Integer
        ''' <summary>
        ''' Stays -1 until a load sets it. IsOpen and the cancel check both reject -1, so an
        ''' unloaded document cannot be changed.
        ''' </summary>
        Public DocumentStatus As Integer = -1
        Public DocumentDate As Date
        ''' <summary>
        ''' Keeps the default Date when the column is NULL. On save, the default Date is written
        ''' back as NULL.
        ''' </summary>
        Public DueDate As Date
        Public DocumentInventoryID As Integer
        Public DocumentToInventoryID As Integer
        Public DocumentRefNumber As String = ""
        Public DocumentNote As String = ""
        Public InsertStaffID As Integer
        Public UpdateStaffID As Integer
        Public ApproveDocStaffID As Integer
        Public CancelStaffID As Integer
        ''' <summary>
        ''' Loaded in DocDetailID order, and the line methods address lines by their index in this
        ''' list.
        ''' </summary>
        Public DocDetailList As New List(Of DocDetail_Data)
    End Class

    Public Class DocDetail_Data
        Public DocDetailID As Integer
        Public MaterialID As Integer
        Public MaterialCode As String = ""
        Public MaterialName As String = ""
        ''' <summary>
        ''' Measured in the line's own unit (UnitID), not in small units.
        ''' </summary>
        Public Amount As Decimal
        Public UnitID As Integer
        Public UnitName As String = ""
    End Class

    Public Class DocumentTypeProperty_Data
        Public NewDocumentOnlyFromTemplate As Boolean
        Public HasOrderAmountDocumentForPrefinish As Boolean
    End Class

    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String = ""
    End Class

    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String = ""
        ''' <summary>
        ''' A line's small amount is Amount * UnitSmallRatio / UnitLargeRatio for the unit row it
        ''' uses.
        ''' </summary>
        Public UnitLargeRatio As Decimal
        Public UnitSmallRatio As Decimal
        Public DefaultPrice As Decimal
        Public IsDefault As Boolean
    End Class

    Public Class ListMaterialDetail_Data
        Public MaterialID As Integer
        Public MaterialName As String = ""
        ' The amount and unit of the material's line on the document, 0 where it has none.
        Public AddAmount As Decimal
        Public AddUnitLargeID As Integer
    End Class

    ' A raw material that a document's lines take, in small units: the amount needed and the stock.
    Public Class MaterialTransferAndCurrentAmount_Data
        Public MaterialID As Integer
        Public MaterialCode As String = ""
        Public MaterialName As String = ""
        ''' <summary>
        ''' Both amounts are in small units. TransferAmount is summed over all lines, and
        ''' CurrentAmount is 0 when the inventory has no stock row for the material.
        ''' </summary>
        Public TransferAmount As Decimal
        Public CurrentAmount As Decimal
    End Class

End Namespace

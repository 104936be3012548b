' Types the data managers use unqualified.

' Customers' UPC label layouts (tblCustomers.UpcLabelTypeId), numbered as DataManagerPrinting.GetUPCText
' numbers the same layouts.
Public Enum EnumUPCType As Integer
    Name_Price_Customer_Pulldate = 0
    Name_Slot_Price_Comment_Pulldate = 1
    Name_Price_Comment_Pulldate_6LeadingUPC = 2
    Name_Slot_Price_Comment_Pulldate_6LeadingUPC = 3
    Name_Slot_Price_Comment_CodeCompanyCode = 4
    Name_Grower_Comment_Pulldate_QuantityCases = 5
    Name_Price_Slot_Pulldate = 6
    Name_Retail_Price_Slot_Pulldate = 7
    DraverenRainbow_Style = 8
    Name_Retail_Slot_Comment_Pulldate = 10
End Enum

' [Settings.Accounting].PurchaseOrdersInvoiceMode: 0 creates the account payable when the shipment is
' received, 1 when the order is invoiced (audited).
Public Enum PurchaseOrdersInvoiceMode As Integer
    ShipmentRecieve = 0
    InvoiceOnDate = 1
End Enum

' tblCustomerGroups.PullDateType: JulianDay prints the pull date as a Julian day.
Public Enum PullDateTypeEnum As Integer
    JulianDay = 1
End Enum

' tblCustomers.StoreCategory: AwaitingCooler stores get the depot prices.
Public Enum CustomerStoreCategory As Integer
    AwaitingCooler = 1
End Enum

' Trace log of the queries the managers run.
Public Class Logs
    Public Shared Sub InsertLog(ByVal Text As String)
        System.Diagnostics.Trace.WriteLine(Text, "JalriNo.DataAccess.Datasets")
    End Sub
End Class

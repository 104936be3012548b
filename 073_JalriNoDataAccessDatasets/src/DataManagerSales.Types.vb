' Types that DataManagerSales' methods take
' (order filters on tblOrders.IsMultiStoreOrder, tblOrdersAndCharges rows, InvoiceTypeId filters
' with -1 for all, payment conditions, the DML action of CreateDMLCommand, and the CSFI prebook text
' record built by GetCSFIPrebookOrderScript).
Partial Public Class DataManagerSales

    ' Compared with tblOrders.IsMultiStoreOrder; All drops the filter.
    Public Enum OrderStructureType As Integer
        All = -1
        SingleStoreOrder = 0
        MultiStoreOrder = 1
    End Enum

    ' Same numbering as JalriNo.Accounting.BusinessEntities.InvoiceType; All drops the filter.
    Public Enum InvoiceType As Integer
        All = -1
        Invoice = 0
        DebitNote = 1
        CreditNote = 2
    End Enum

    ' One row of tblOrdersAndCharges.
    Public Structure OrderCharges
        Public OrderId As Integer
        Public ChargeId As Integer
        Public ChargeAmount As Decimal
        Public AmounType As Integer
    End Structure

    ' tblCustomers.PaymentConditionId, in the order of the names printed with it.
    Public Enum PaymentConditions As Integer
        Cash = 0
        CertifiedCheck = 1
        WireTransfer = 2
        NET10 = 3
        NET15 = 4
        NET30 = 5
        NET45 = 6
        NET60 = 7
    End Enum

    ' The statement CreateDMLCommand builds.
    Public Enum DML As Integer
        [SELECT]
        INSERT
    End Enum

    Public Enum FileType
        P
        G
        S
    End Enum

    Public Enum BoxType
        F
        SF
    End Enum

    Public Enum TypeRecord
        PREB
        EST
    End Enum

    Public Enum Status
        NORMAL
    End Enum

    ' One line of a CSFI prebook order file.
    Public Structure CSFIPrebookOrder
        Public CompanyCode As String
        Public FileType As FileType
        Public DateFile As Date
        Public Number As String
        Public LineNo As Integer
        Public CreationDate As Date
        Public ModificationDate As Date
        Public DueDate As Date
        Public DueDay As String
        Public CustomerCode As String
        Public PONumber As Long
        Public Salesperson As String
        Public ShipTo As String
        Public BoxSubType As String
        Public CodeGrower As String
        Public CodeFlower As String
        Public CodeColor As String
        Public CCOD As String
        Public BoxType As BoxType
        Public UnitsperBox As Integer
        Public Boxes As Integer
        Public OriginalNumberBoxes As Integer
        Public FlowerPricePerUnit As Double
        Public BoxChargePerBox As Double
        Public OtherCharges1PerBox As Double
        Public OtherCharges2PerBox As Double
        Public OtherCharges3PerBox As Double
        Public OtherCharges4PerBox As Double
        Public TotalPerBox As Double
        Public Comments As String
        Public LabelType As String
        Public ProductName As String
        Public LabelInfo1 As String
        Public LabelInfo2 As String
        Public LabelInfo3 As String
        Public SleeveType As String
        Public Food As String
        Public UPC As String
        Public CodeMiscellaneous As String
        Public SlotNumber As String
        Public Bouquetinformation As Boolean
        Public ModificationsOnly As String
        Public DateModificationAfter As Date
        Public SpecifyFOB As Boolean
        Public FOB As Double
        Public TypeRecord As TypeRecord
        Public Status As Status
        Public CSFIOperator As Integer
        Public InvLevelCharge1PerBox As Double
        Public InvLevelCharge2PerBox As Double
        Public InvLevelCharge3PerBox As Double
        Public InvLevelCharge4PerBox As Double
        Public DeliveryDate As String
        Public OrderType As String
        Public ColorName As String
    End Structure

End Class

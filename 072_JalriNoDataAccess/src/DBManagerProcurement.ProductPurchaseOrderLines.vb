' Reads the purchase order lines of one order and turns each database row into a
' ProductPurchaseOrderLine. GetProductPurchaseOrderLines runs the query, adding customer and
' farm-line values through subqueries, and passes each row to LoadProductPOLine. LoadProductPOLine
' copies the row's columns and also calls DBManagerProducts for the product, the UPC data and the
' full-equivalent boxes. It calls DBManagerSettings to choose how the product, UPC data and
' customer name are resolved. Columns that some result sets lack are handled through schema checks
' or Try blocks that fall back to defaults.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Company.Common
Imports JalriNo.SupplyChain.DataAccess
Imports GalviNor.Core

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "ProductPurchaseOrderLines"

    ''' <summary>
    ''' Expects the reader to already be on a row. It builds new DBManagerProducts and
    ''' DBManagerSettings objects on every call, so the settings are read again for each line.
    ''' </summary>
    Private Function LoadProductPOLine(ByVal DataReader As IDataReader) As ProductPurchaseOrderLine
        Dim POLine As New ProductPurchaseOrderLine()
        Dim dbProducts As New DBManagerProducts(ConnString)

        POLine.Id = Cast(DataReader("POLineId"), TypeCode.Int32)
        POLine.PurchaseOrderId = Cast(DataReader("FlowerOrderId"), TypeCode.Int32)
        POLine.FarmSubLineId = Cast(DataReader("FarmSubLineId"), TypeCode.Int32)

        'This is not a thin recipe, it is part of a combo (PurchaseOrderLine), not necessary the first recipe component, ComponentId = RecipeId when the recipe is not a combo
        'So I need to read it from the components of the combo
        Dim dbSettings = New DBManagerSettings(ConnString)
        ' A value of 0 takes the product and the UPC, pull date and retail price from the row's
        ' own columns. Any other value looks them up through the combo component.
        Dim ActiveProductModel = CInt(dbSettings.GetProductsSettings()("ActiveProductModel"))
        ' When true, the customer name further down is built as account number plus customer name.
        Dim AllowConcatenateAccountAndCustomerIncludeCombo = CType(dbSettings.GetProcurementSettings()("AllowConcatenateAccountAndCustomer"), Boolean)

        ' Looks for a column named ComponentId in the reader's schema. Result sets without it
        ' always resolve the product from RecipeId.
        Dim ComponentIdExist = DataReader.GetSchemaTable.Select("ColumnName = 'ComponentId'").Count() = 1
        If ComponentIdExist Then
            ' The component is used only when the model is non-zero and ComponentId has a value.
            ' Otherwise RecipeId is used.
            If ActiveProductModel = 0 OrElse IsDBNull(DataReader("ComponentId")) Then
                POLine.Product = dbProducts.GetThinProduct(CInt(DataReader("RecipeId")))
            Else
                'For filter on orderpurchase lines view when Combo (if you filter for which component has the OrderPurchase line then)
                POLine.Product = dbProducts.GetThinProduct(CInt(DataReader("ComponentId")))
            End If
        Else 'For TransferOrder lines
            POLine.Product = dbProducts.GetThinProduct(CInt(DataReader("RecipeId")))
        End If

        POLine.Name = DataReader("Name").ToString().Trim()
        ' Unlike Name, BoxCode goes through CStr and not ToString, so this column is expected to
        ' hold a non-null value.
        POLine.BoxCode = CStr(DataReader("BoxCode")).Trim()
        POLine.Boxes = Cast(DataReader("Boxes"), TypeCode.Int32)
        POLine.Pack = Cast(DataReader("Pack"), TypeCode.Int32)
        POLine.Stems = Cast(DataReader("Stems"), TypeCode.Int32)
        ' boxesTo comes from the farm-line subquery in GetProductPurchaseOrderLines. If reading it
        ' fails for any reason, BoxesTo is set to 0.
        Try
            POLine.BoxesTo = Cast(DataReader("BoxesTo"), TypeCode.Int32)
        Catch ex As Exception
            POLine.BoxesTo = 0
        End Try
        ' A null CostUnit becomes 0, while CostPerUnit on the next lines is assigned with no null
        ' check.
        If IsDBNull(DataReader("CostUnit")) Then
            POLine.CostUnit = 0
        Else
            POLine.CostUnit = DataReader("CostUnit")
        End If

        POLine.CostPerUnit = DataReader("CostPerUnit")
        POLine.Cost = Cast(DataReader("Cost"), TypeCode.Double)
        ' Sets IsCombo on the product object returned by GetThinProduct, so the row's value
        ' replaces whatever that call set.
        POLine.Product.IsCombo = Cast(DataReader("IsCombo"), TypeCode.Boolean)
        POLine.LabelsPrinted = Cast(DataReader("LabelsPrinted"), TypeCode.Int32)
        POLine.DateLabelsPrinted = Cast(DataReader("DateLabelsPrinted"), TypeCode.DateTime)
        POLine.OrderId = Cast(DataReader("OrderId"), TypeCode.Int32)
        POLine.ForeignOrderId = Cast(DataReader("ForeignOrderId"), TypeCode.Int32)
        POLine.CustomerId = Cast(DataReader("CustomerId"), TypeCode.Int32)
        POLine.CustomerOwnerId = Cast(DataReader("CustomerOwnerId"), TypeCode.Int32)
        POLine.DateInspected = Cast(DataReader("DateInspected"), TypeCode.DateTime)
        POLine.BoxesReceived = Cast(DataReader("BoxesReceived"), TypeCode.Int32)
        POLine.BoxesToInspect = Cast(DataReader("BoxesToInspect"), TypeCode.Int32)
        POLine.BoxesTemperature = Cast(DataReader("BoxesTemperature"), TypeCode.Double)
        POLine.BoxesInspected = Cast(DataReader("BoxesInspected"), TypeCode.Int32)
        POLine.InspectedBy = Cast(DataReader("InspectedBy"), TypeCode.String)
        POLine.RelatedLineId = Cast(DataReader("RelatedLineId"), TypeCode.Int32)
        POLine.SlotNumber = Cast(DataReader("SlotNumber"), TypeCode.String)

        If ActiveProductModel = 0 Then
            POLine.UPCNumber = Cast(DataReader("UPCNumber"), TypeCode.String)
            POLine.PullDate = Cast(DataReader("PullDate"), TypeCode.String)
            POLine.RetailPrice = Cast(DataReader("RetailPrice"), TypeCode.String)

        Else
            Dim ComponentUPC As DataTable
            'For filter on orderpurchase lines view when Combo (if you filter for which component has the OrderPurchase line then)
            If ComponentIdExist Then
                If DataReader("ComponentId") Is DBNull.Value Then
                    ' A null ComponentId falls back to RecipeId for the UPC lookup, matching the
                    ' product choice above.
                    ComponentUPC = dbProducts.GetComboComponentUPCNewProductModel(CInt(DataReader("RecipeId")))
                Else
                    ComponentUPC = dbProducts.GetComboComponentUPCNewProductModel(CInt(DataReader("ComponentId")))
                End If
            Else 'For TransferOrder lines
                ComponentUPC = dbProducts.GetComboComponentUPCNewProductModel(CInt(DataReader("RecipeId")))
            End If
            ' When the table has several rows, each pass overwrites the three values, so the last
            ' row wins. For example, with three component rows the third row's UPC is kept.
            If ComponentUPC.Rows.Count > 0 Then
                For Each row As DataRow In ComponentUPC.Rows
                    POLine.UPCNumber = row("UPC").ToString()
                    POLine.PullDate = row("PullDate").ToString()
                    POLine.RetailPrice = row("RetailPrice").ToString()
                Next
            Else
                POLine.UPCNumber = String.Empty
                POLine.PullDate = String.Empty
                POLine.RetailPrice = String.Empty
            End If

        End If


        ' Any value left empty by the lookup above, or by an empty table, is filled from the row's
        ' own column. With model 0 this reads the same columns a second time.
        If String.IsNullOrEmpty(POLine.UPCNumber) Then
            POLine.UPCNumber = Cast(DataReader("UPCNumber"), TypeCode.String)
        End If
        If String.IsNullOrEmpty(POLine.PullDate) Then
            POLine.PullDate = Cast(DataReader("PullDate"), TypeCode.String)
        End If
        If String.IsNullOrEmpty(POLine.RetailPrice) Then
            POLine.RetailPrice = Cast(DataReader("RetailPrice"), TypeCode.String)
        End If

        POLine.Reference = Cast(DataReader("Reference"), TypeCode.String)
        Try
            ' A null CustomerCode, or any error while reading it, gives an empty string.
            POLine.CustomerCode = IIf(DataReader("CustomerCode") IsNot DBNull.Value, Cast(DataReader("CustomerCode"), TypeCode.String), "")
        Catch
            POLine.CustomerCode = ""
        End Try
        Try
            POLine.BoxesInTransit = Cast(DataReader("BoxesInTransit"), TypeCode.Int32)
        Catch ex As Exception
            POLine.BoxesInTransit = 0
        End Try
        'It is necessary to calcuate the full equivalent only when boxcode is different of "" 
        If (POLine.BoxCode <> "") Then
            POLine.FullBoxes = dbProducts.GetFullEquivalentBoxes(POLine.Boxes, POLine.BoxCode).Value
        Else
            POLine.FullBoxes = 0
        End If

        ' A null value leaves VendorFlowerInventoryId unassigned, so it keeps the default of the
        ' ProductPurchaseOrderLine type.
        If DataReader("VendorFlowerInventoryId") IsNot DBNull.Value Then
            POLine.VendorFlowerInventoryId = Cast(DataReader("VendorFlowerInventoryId"), TypeCode.Int32)
        End If
        Try
            ' A missing or unreadable standing-order column gives -1.
            POLine.StandingOrderLineId = Cast(DataReader("ProductPurchaseStandingOrderLineId"), TypeCode.Int32)
        Catch ex As Exception
            POLine.StandingOrderLineId = -1
        End Try
        Try
            POLine.Comments = Cast(DataReader("Comments"), TypeCode.String)
        Catch ex As Exception
            POLine.Comments = ""
        End Try

        Try
            ' With the setting on, account "100" and customer "North" give "100 - North". Any
            ' failure, such as a missing column, gives an empty name.
            If AllowConcatenateAccountAndCustomerIncludeCombo = True Then
                POLine.CustomerName = Cast(DataReader("AccountNumber"), TypeCode.String) + Cast(" - ", TypeCode.String) + Cast(DataReader("Customer"), TypeCode.String)
            Else
                POLine.CustomerName = Cast(DataReader("Customer"), TypeCode.String)
            End If

        Catch ex As Exception
            POLine.CustomerName = ""
        End Try
        Try

            ' The value is converted as a string, and -1 is used when reading it fails.
            POLine.OriginalRecipeId = Cast(DataReader("OriginalRecipeId"), TypeCode.String)
        Catch ex As Exception
            POLine.OriginalRecipeId = -1
        End Try
        Try
            ' Both a null value and a read failure give 0.
            POLine.FOBLocationId = IIf(DataReader("FOBLocationId") Is DBNull.Value, 0, Cast(DataReader("FOBLocationId"), TypeCode.Int16))
        Catch
            POLine.FOBLocationId = 0
        End Try
        ' Collects the reader's column names so that optional columns can be tested without
        ' catching exceptions. Contains on this array compares names with case sensitivity.
        Dim columnNames = Enumerable.Range(0, DataReader.FieldCount).Select(Function(i) DataReader.GetName(i)).ToArray()

        ' Freight and LandedCostPerUnit are set to Nothing when the column is absent or null.
        If columnNames.Contains("Freight") AndAlso DataReader("Freight") IsNot DBNull.Value Then
            POLine.Freight = Cast(DataReader("Freight"), TypeCode.Double)
        Else
            POLine.Freight = Nothing
        End If

        If columnNames.Contains("LandedCostPerUnit") AndAlso DataReader("LandedCostPerUnit") IsNot DBNull.Value Then
            POLine.LandedCostPerUnit = Cast(DataReader("LandedCostPerUnit"), TypeCode.Double)
        Else
            POLine.LandedCostPerUnit = Nothing
        End If

        If columnNames.Contains("ProductOrderLinesIdentifier") AndAlso DataReader("ProductOrderLinesIdentifier") IsNot DBNull.Value Then
            ' The value is parsed from its string form, so a non-null value must be in a valid
            ' Guid format or Parse throws.
            POLine.ProductOrderLinesIdentifier = Guid.Parse(DataReader("ProductOrderLinesIdentifier").ToString())
        Else
            POLine.ProductOrderLinesIdentifier = Nothing
        End If

        Return POLine
    End Function


    ''' <summary>
    ''' Returns the lines whose FlowerOrderId equals OrderId, in ascending POLineId order. The list
    ''' is empty when no lines match.
    ''' </summary>
    Public Function GetProductPurchaseOrderLines(ByVal OrderId As Integer) As List(Of ProductPurchaseOrderLine)
        Dim Conn As New SqlConnection(Me.ConnString)
        Dim Cmd As New SqlCommand
        Dim SQL As String
        Dim DataReader As SqlDataReader = Nothing
        Dim POLines = New List(Of ProductPurchaseOrderLine)

        ' SELECT * supplies the line columns. The subqueries add CustomerOwnerId, Customer,
        ' AccountNumber and boxesTo, which LoadProductPOLine reads by name.
        SQL = "SELECT *, CustomerOwnerId = (SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId), "
        SQL += "Customer = (SELECT Name FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId),"
        SQL += "AccountNumber = (SELECT AccountNumber FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId),"
        SQL += "boxesTo = (SELECT boxes  FROM tblFarmLines WHERE SubLineId  =  tblProductOrderLines.FarmSubLineId) "
        ' OrderId is an Integer, so its text form is added straight into the statement.
        SQL += " FROM tblProductOrderLines WHERE FlowerOrderId = " + OrderId.ToString() + " ORDER BY POLineId ASC "
        Conn.Open()

        Cmd.Connection = Conn
        Cmd.CommandText = SQL

        Try
            DataReader = Cmd.ExecuteReader()

            'Fill the List Purchase Order Line
            While DataReader.Read()
                Dim PurchaseOrderLine As ProductPurchaseOrderLine = New ProductPurchaseOrderLine()
                ' The object created on the line before is replaced by the one LoadProductPOLine
                ' returns.
                PurchaseOrderLine = LoadProductPOLine(DataReader)
                POLines.Add(PurchaseOrderLine)
            End While

        Catch ex As Exception
            ' Any failure, including one in a single line, is passed to the caller rather than
            ' returning a partial list.
            Throw
        Finally
            ' The Finally block runs both after success and after the rethrow. It closes the
            ' reader if it is still open, then disposes the connection and the command.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try

        Return POLines
    End Function

#End Region


End Class

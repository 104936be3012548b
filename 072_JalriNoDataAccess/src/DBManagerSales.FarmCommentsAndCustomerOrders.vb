' Maps sale order lines from a data reader and runs two small SQL lookups against the sales
' tables. The line mapper reads one row from a reader the caller already has open. It fetches the
' product through a products data manager and calls GetFarmComments for each line, so every mapped
' row also makes its own database round trips on fresh connections. GetSaleOrderIdsByCustomerId
' returns the order ids of a customer whose due date is today or later. Both query methods open
' their own connection and close the reader, connection and command in Finally.
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports System.Data.SqlClient
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Infra.ServiceBus
Imports GalviNor.Core
Imports Newtonsoft.Json
Imports GalviNor.CrossCutting.Helpers
Imports System.Data.Common

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "[ Fetch ]"

    ''' <summary>
    ''' Builds one SaleOrderLine from the reader's current row, so the caller must already have
    ''' called Read. Name and BoxCode go through CStr directly, and CStr on a DBNull throws; the
    ''' nullable columns use Cast, TryParse or an explicit DBNull check.
    ''' </summary>
    Private Function LoadSaleOrderLineWithOutStoreQuantities(ByVal DataReader As IDataReader) As SaleOrderLine
        Dim saleOrderLine As New SaleOrderLine
        Dim dbManagerProducts As New DBManagerProducts(ConnString)
        saleOrderLine.Id = DataReader("LineId")
        saleOrderLine.OrderId = DataReader("OrderId")
        saleOrderLine.Pack = DataReader("Pack")
        saleOrderLine.PackUnit = DataReader("PackUnit")
        saleOrderLine.Price = DataReader("Price")
        saleOrderLine.ProductName = CStr(DataReader("Name")).Trim
        saleOrderLine.BoxCode = CStr(DataReader("BoxCode")).Trim
        saleOrderLine.Boxes = DataReader("Boxes")
        ' When BoxSizeCode is null, the property keeps the entity's default.
        If Not DataReader.Item("BoxSizeCode") Is DBNull.Value Then
            saleOrderLine.BoxSizeCode = CStr(DataReader.Item("BoxSizeCode")).Trim
        End If
        saleOrderLine.BoxesProduced = DataReader("BoxesProduced")
        saleOrderLine.BoxesAssigned = DataReader("BoxesAssigned")
        ' The product is loaded by RecipeId. Its IsCombo flag drives the UPC label load just below
        ' and the component loop at the end, so Product must be set before either of them.
        saleOrderLine.Product = dbManagerProducts.GetThinProduct(DataReader("RecipeId"))
        saleOrderLine.SKU = Cast(DataReader("Slot"), Global.System.TypeCode.String, False).Trim
        saleOrderLine.UPCBox = LoadUPCLabel(DataReader, saleOrderLine.Product.IsCombo)
        saleOrderLine.VendorCode = Cast(DataReader("VendorCode"), Global.System.TypeCode.String, False).ToString
        saleOrderLine.CustomerPackUnit = Cast(DataReader("CustomerPackUnit"), Global.System.TypeCode.Int32, False)
        ' Runs a separate query on a new connection for each line while the caller's reader is
        ' still open.
        saleOrderLine.FarmComments = Me.GetFarmComments(saleOrderLine.Id)
        saleOrderLine.ExternalSequenceNumber = Cast(DataReader("ExternalSequenceNumber"), Global.System.TypeCode.Int32, False)
        saleOrderLine.Comments = Cast(DataReader("Comments"), Global.System.TypeCode.String, False)
        saleOrderLine.UPCLabelType = Cast(DataReader("UPCLabelType"), Global.System.TypeCode.String, False)
        saleOrderLine.MiscCode = Cast(DataReader("MiscCode"), Global.System.TypeCode.String, False)
        saleOrderLine.UPCText1 = Cast(DataReader("UPCText1"), Global.System.TypeCode.String, False)
        saleOrderLine.FoodCode = Cast(DataReader("FoodCode"), Global.System.TypeCode.String, False)
        saleOrderLine.LastDateModified = Cast(DataReader("LastDateModified"), Global.System.TypeCode.DateTime, False)
        ' A null FullBoxes is written as 0 explicitly rather than left to the Cast helper.
        If Not DataReader.Item("FullBoxes") Is DBNull.Value Then
            saleOrderLine.FullBoxes = Cast(DataReader("FullBoxes"), Global.System.TypeCode.Decimal, False)
        Else
            saleOrderLine.FullBoxes = 0D
        End If


        If Not DataReader.Item("BoxesToProduced") Is DBNull.Value Then
            saleOrderLine.BoxesToProduced = DataReader("BoxesToProduced")
        End If

        If Not DataReader.Item("SleeveCode") Is DBNull.Value Then
            saleOrderLine.SleeveCode = DataReader.Item("SleeveCode").ToString
        End If

        ' Any failure reading or assigning ParentKitId yields -1. One such failure is the column
        ' being absent from the caller's query.
        Try
            saleOrderLine.ParentKitId = DataReader.Item("ParentKitId")
        Catch ex As Exception
            saleOrderLine.ParentKitId = -1
        End Try

        saleOrderLine.OriginalRecipeId = Cast(DataReader("OriginalRecipeId"), Global.System.TypeCode.Int32, False)
        saleOrderLine.OriginalRecipeIsCombo = Cast(DataReader("OriginalRecipeIsCombo"), Global.System.TypeCode.Boolean, False)
        ' These progress counters are read through DBManagerCommon.TryParse rather than Cast, so
        ' their handling of null or bad values comes from that helper.
        saleOrderLine.BoxesPlanned = DBManagerCommon.TryParse(DataReader("BoxesPlanned"), Global.System.TypeCode.Int32, False)
        saleOrderLine.BoxesInProcess = DBManagerCommon.TryParse(DataReader("BoxesInProcess"), Global.System.TypeCode.Int32, False)
        saleOrderLine.BoxesPending = DBManagerCommon.TryParse(DataReader("BoxesPending"), Global.System.TypeCode.Int32, False)
        saleOrderLine.TotalUnits = DBManagerCommon.TryParse(DataReader("TotalUnits"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.UnitsPlanned = DBManagerCommon.TryParse(DataReader("UnitsPlanned"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.UnitsInProcess = DBManagerCommon.TryParse(DataReader("UnitsInProcess"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.UnitsProduced = DBManagerCommon.TryParse(DataReader("UnitsProduced"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.UnitsAssigned = DBManagerCommon.TryParse(DataReader("UnitsAssigned"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.UnitsPending = DBManagerCommon.TryParse(DataReader("UnitsPending"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.TotalFullBoxes = DBManagerCommon.TryParse(DataReader("TotalFullBoxes"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.FullBoxesPlanned = DBManagerCommon.TryParse(DataReader("FullBoxesPlanned"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.FullBoxesInProcess = DBManagerCommon.TryParse(DataReader("FullBoxesInProcess"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.FullBoxesProduced = DBManagerCommon.TryParse(DataReader("FullBoxesProduced"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.FullBoxesAssigned = DBManagerCommon.TryParse(DataReader("FullBoxesAssigned"), Global.System.TypeCode.Decimal, False)
        saleOrderLine.FullBoxesPending = DBManagerCommon.TryParse(DataReader("FullBoxesPending"), Global.System.TypeCode.Decimal, False)


        ' For combos, the full product is reloaded to get its RecipeComponents. One
        ' ProductSpecification is added per component, in the order the components are listed.
        If saleOrderLine.Product.IsCombo Then
            Dim i As Integer = 0
            Dim p As Product = dbManagerProducts.GetProduct(saleOrderLine.Product.Id)
            saleOrderLine.UPCProducts = New List(Of Products.BusinessEntities.ProductSpecification)

            ' i is the component's zero-based position, passed to
            ' LoadComboProductComponentUPCLabel to pick that component's label from the same row.
            ' For example, the third component gets index 2.
            For Each cmp As ThinRecipeComponent In p.RecipeComponents

                Dim cProduct As New ThinProduct
                Dim pSpec As New Products.BusinessEntities.ProductSpecification
                Dim recipeTemp = cmp.Recipe
                FillFromThinObject(recipeTemp, cProduct)
                ' Pack is overwritten with the component quantity, so each copied thin product
                ' reports how many of that component the combo holds.
                cProduct.Pack = cmp.Quantity

                pSpec.Product = cProduct
                pSpec.UPCLabel = LoadComboProductComponentUPCLabel(DataReader, i)

                i += 1
                saleOrderLine.UPCProducts.Add(pSpec)

            Next

        End If

        Return saleOrderLine


    End Function

    ''' <summary>
    ''' Concatenates every distinct non-null Comments value in tblFarmLines for the line, each
    ''' trimmed, with no separator. For example, "Red " and "Blue" become "RedBlue", in whatever
    ''' order the server returns them, since there is no ORDER BY. Returns an empty string when
    ''' nothing matches.
    ''' </summary>
    Public Function GetFarmComments(ByVal OrderLineId As Integer) As String

        Dim DR As SqlDataReader = Nothing
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand


        Dim sQry As String = "SELECT DISTINCT Comments FROM tblFarmLines WHERE LineId = @LineId"
        sQry &= " AND Comments IS NOT NULL "


        ' Open sits outside the Try, so a connection failure propagates to the caller instead of
        ' producing an empty string.
        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = sQry
        Cmd.Parameters.Add("@LineId", SqlDbType.Int).Value = OrderLineId
        Dim ans As String = ""


        Try
            DR = Cmd.ExecuteReader
            While DR.Read
                ans &= DR("Comments").ToString.Trim
            End While
        Catch ex As Exception
            ' On a query or read error, any text already gathered is discarded. The caller cannot
            ' tell this empty result from a line with no comments.
            ans = ""
        Finally
            ' The reader is closed and disposed only if it was created and is still open.
            If Not (DR Is Nothing) Then
                If Not DR.IsClosed Then
                    DR.Close()
                    DR.Dispose()
                End If
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return ans

    End Function

    ''' <summary>
    ''' Returns the ids of the customer's orders due today or later, sorted by InvoiceId ascending.
    ''' The list is empty when no orders match and Nothing when the query fails, so callers must
    ''' check for Nothing. As in GetFarmComments, a failure in Open is thrown rather than caught.
    ''' </summary>
    Public Function GetSaleOrderIdsByCustomerId(ByVal CustomerId As Integer) As List(Of Integer)

        Dim DR As SqlDataReader = Nothing
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim sQry As String
        Dim ans As New List(Of Integer)

        sQry = " SELECT OrderId FROM tblOrders "

        sQry &= " WHERE CustomerId = @CustomerId"
        sQry &= " AND DueDate >= @DueDate"

        sQry &= " ORDER BY InvoiceId ASC "


        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = sQry
        Cmd.Parameters.Add("@CustomerId", SqlDbType.Int).Value = CustomerId
        ' Now.Date is midnight of the local date. An order due at any time today passes the >=
        ' test; one due yesterday does not.
        Cmd.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = Now.Date
        Try
            DR = Cmd.ExecuteReader
            While DR.Read
                ans.Add(CInt(DR("OrderId")))
            End While
        Catch ex As Exception
            ' Returning Nothing here, rather than an empty list, is what lets callers tell a
            ' failure apart from a customer with no current orders.
            ans = Nothing
        Finally
            If Not (DR Is Nothing) Then
                If Not DR.IsClosed Then
                    DR.Close()
                    DR.Dispose()
                End If
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try
        Return ans

    End Function

#End Region
End Class

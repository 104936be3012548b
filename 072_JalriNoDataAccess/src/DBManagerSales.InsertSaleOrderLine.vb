Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports System.Security.Cryptography
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Integration.Core
Imports GalviNorAzure.CrossCutting
Imports Newtonsoft.Json
Imports LZStringCSharp
Partial Public Class DBManagerSales
    Inherits DBManagerCommon
    ''' <summary>
    ''' Insert a new sale order line
    ''' </summary>
    ''' <param name="SaleOrderLine">SaleorderLine object</param>
    ''' <param name="Command">sql command object to use in the database transaction</param>
    Private Function InsertSaleOrderLine(ByVal SaleOrderId As Integer, ByVal SaleOrderLine As SaleOrderLine, ByVal Command As SqlCommand) As SaleOrderLine
        Dim SQL As String
        Dim UPCLabelBox As UPCLabel
        Dim UPCLabel As UPCLabel
        Dim productName As String
        Dim lineId As Int32
        Dim ManagerVendors As DBManagerVendors
        ' Only used near the end, to ask VendorIsPartner whether the line's default vendor is a
        ' partner before the IsThirdParty change is logged.
        ManagerVendors = New DBManagerVendors(Me.connectionString)
        Dim result As Integer
        Dim canCreateNewLine As Short

        'Clone the Object
        SaleOrderLine = SaleOrderLine.DeepClone

        productName = SaleOrderLine.ProductName.Trim

        'Get UPC Values for box and flower records
        If SaleOrderLine.Product IsNot Nothing Then
            ' A line without a product gets a box label whose fields are all Nothing.
            ' GetLenghtCorrectedField returns null or empty text unchanged, so these values reach
            ' FormatSQLString as Nothing.
            UPCLabelBox = GetSaleOrderLineUPCBox(SaleOrderLine)
        Else
            UPCLabelBox = New UPCLabel()
            UPCLabelBox.Name = Nothing
            UPCLabelBox.Number = Nothing
            UPCLabelBox.PullDate = Nothing
            UPCLabelBox.RetailPrice = Nothing
        End If

        ' The name is uppercased and capped at 50 characters, so a 60-character name keeps its
        ' first 50. The trimmed value from above is replaced here. GetLenghtCorrectedField may
        ' shorten it further to the Name column's width.
        If SaleOrderLine.ProductName.Length > 50 Then
            productName = SaleOrderLine.ProductName.ToUpper().Substring(0, 50)
        Else
            productName = SaleOrderLine.ProductName.ToUpper
        End If

        'Check If Item has a Line number and if it's already in the Order
        If SaleOrderLine.ExternalSequenceNumber <> -1 Then
            ' The duplicate check runs only for lines that carry an external sequence number,
            ' meaning anything other than -1. It throws only when a row with the same OrderId and
            ' ExternalSequenceNumber exists and canCreateNewLine is nonzero.
            canCreateNewLine = GetAccessToCreateNewLineForBulkFlower(SaleOrderId)
            ' Parameters are cleared so nothing left on the shared command is sent with this
            ' query. When no row matches, ExecuteScalar returns Nothing and itemNumber has no
            ' value.
            Command.Parameters.Clear()
            Command.CommandText = String.Format("SELECT LineId FROM tblOrderLines WHERE OrderId = {0} AND ExternalSequenceNumber = {1} ", SaleOrderId, SaleOrderLine.ExternalSequenceNumber)
            Dim itemNumber As Integer? = Command.ExecuteScalar()
            If itemNumber.HasValue And canCreateNewLine Then
                Throw New Exception(String.Format("Error trying to insert item {0} in sale Order {1}. Item Already Exists.", SaleOrderLine.ExternalSequenceNumber, SaleOrderId))
            End If
        End If

        'Get next ID for the record
        lineId = GetNextID("tblOrderLines", "LineId", Command)

        ' lineId comes from GetNextID on the same command. It is both the LineId column value and,
        ' after the insert, SaleOrderLine.Id, which keys every child record saved below.
        SQL = "INSERT INTO tblOrderLines "
        ' The VALUES list built below must follow this column order exactly. Any column added here
        ' needs a matching value appended at the same position.
        SQL &= "(OrderId, LineId, ProductId, RecipeId, Name, BoxCode, Slot, UPCBox, PullDateBox, RetailPriceBox, Boxes, Pack, PackUnit, Price, IsCombo, Stems, Roses, UPC, RetailPrice, PullDate, UPCName, UPCComments, CustomerPackUnit, ParentKitId "
        SQL &= ", ProductKitComponentId, VendorCode, SleeveCode, BoxesProjected, ExternalSequenceNumber, UPCLabelType, MiscCode, UPCText1, FoodCode, Comments, IsRecipeCompleted, OriginalRecipeId, CustomerUnitOfMeasure, GoalUnits, IntegrationCode "
        SQL &= ", InitialBoxesProjected, DateApproved, ApprovedBy, CustomerReference, CustomerComments, CostUnit, AlternativeUPCName, CustomerPrice , LastDateModified, LastExternalModificationDate, DueUP, DateAssigned, DefaultVendorId, JulianDate, PullDateTitle, ProductIdentifier "
        ' ProductCategoryId and UnitOfMeasure are listed only when the line has a category. The
        ' values for them are appended under the same condition near the end.
        If SaleOrderLine.ProductCategory Is Nothing Then
            SQL &= ") VALUES "
        Else
            SQL &= ", ProductCategoryId, UnitOfMeasure) VALUES "
        End If
        SQL &= "(" & SaleOrderId.ToString
        SQL &= "," & lineId.ToString
        If SaleOrderLine.Product IsNot Nothing Then
            ' Following the column order, the product type id fills ProductId and the product's
            ' own id fills RecipeId. Both are NULL when there is no product.
            SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.Product.ProductType.Id)
            SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.Product.Id)
        Else
            SQL &= ",NULL"
            SQL &= ",NULL"
        End If
        ' Each text value is cut to its column's width, which GetLenghtCorrectedField reads from
        ' INFORMATION_SCHEMA. That call overwrites Command.CommandText, so the statement is kept
        ' in SQL and assigned to the command only once it is complete.
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "Name", productName))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "BoxCode", SaleOrderLine.BoxCode.ToUpper))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "Slot", SaleOrderLine.SKU))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCBox", UPCLabelBox.Number))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "PullDateBox", UPCLabelBox.PullDate))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "RetailPriceBox", UPCLabelBox.RetailPrice))
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.Boxes)
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.Pack)
        ' The PackUnit enum is stored as its integer value.
        SQL &= "," & DBManagerCommon.FormatSQLString(CInt(SaleOrderLine.PackUnit))
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.Price)
        If SaleOrderLine.Product IsNot Nothing Then
            ' In VB, CInt(True) is -1, so Math.Abs maps True to 1 and False to 0 for the IsCombo
            ' bit.
            SQL &= "," & Math.Abs(CInt(SaleOrderLine.Product.IsCombo)).ToString
            SQL &= "," & GetStems(SaleOrderLine.Product, Command).ToString
            SQL &= "," & GetRoseStems(SaleOrderLine.Product, Command).ToString
            ' The line's UPC label is kept in UPCLabel because it is reused as the default product
            ' specification label further down. Without a product every label field is an empty
            ' string.
            UPCLabel = GetSaleOrderLineUPC(SaleOrderLine, Nothing)
        Else
            SQL &= ",0"
            SQL &= ",0"
            SQL &= ",0"
            UPCLabel = New UPCLabel()
            UPCLabel.Comments = ""
            UPCLabel.Number = ""
            UPCLabel.Name = ""
            UPCLabel.PullDate = ""
            UPCLabel.RetailPrice = ""
        End If
        SQL &= "," & DBManagerCommon.FormatSQLString(UPCLabel.Number)
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "RetailPrice", UPCLabel.RetailPrice))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "PullDate", UPCLabel.PullDate))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCName", UPCLabel.Name))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCComments", UPCLabel.Comments))
        ' The CustomerPackUnit column is 1 only for CustomerUnit lines and NULL for every other
        ' pack unit.
        SQL &= "," & IIf(SaleOrderLine.CustomerPackUnit = CustomerPackUnit.CustomerUnit, "1", "NULL")
        ' For ParentKitId, ProductKitComponentId, BoxesProjected, ExternalSequenceNumber,
        ' OriginalRecipeId and GoalUnits, -1 means no value and is written as NULL.
        If SaleOrderLine.ParentKitId <> -1 Then
            SQL &= "," & SaleOrderLine.ParentKitId.ToString
        Else
            SQL &= ",NUll"
        End If
        If SaleOrderLine.ProductKitComponentId <> -1 Then
            SQL &= "," & SaleOrderLine.ProductKitComponentId.ToString
        Else
            SQL &= ",NUll"
        End If
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "VendorCode", SaleOrderLine.VendorCode))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "SleeveCode", SaleOrderLine.SleeveCode))
        If SaleOrderLine.BoxesProjected <> -1 Then
            SQL &= "," & SaleOrderLine.BoxesProjected.ToString
        Else
            SQL &= ",NUll"
        End If
        SQL &= "," & IIf(SaleOrderLine.ExternalSequenceNumber <> -1, SaleOrderLine.ExternalSequenceNumber.ToString, "NULL")
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCLabelType", SaleOrderLine.UPCLabelType))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "MiscCode", SaleOrderLine.MiscCode))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "UPCText1", SaleOrderLine.UPCText1))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "FoodCode", SaleOrderLine.FoodCode))
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "Comments", SaleOrderLine.Comments))
        ' Same Abs trick as IsCombo: True becomes 1, False becomes 0.
        SQL &= "," & Math.Abs(CInt(SaleOrderLine.IsRecipeCompleted)).ToString
        If SaleOrderLine.OriginalRecipeId <> -1 Then
            SQL &= "," & SaleOrderLine.OriginalRecipeId.ToString
        Else
            SQL &= ",NUll"
        End If
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.CustomerUnitOfMeasure)
        SQL &= "," & IIf(SaleOrderLine.GoalUnits <> -1, DBManagerCommon.FormatSQLString(SaleOrderLine.GoalUnits), "NULL")
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "IntegrationCode", SaleOrderLine.IntegrationCode))
        ' InitialBoxesProjected receives the line's Boxes when SaveInitialBoxesProjected is False
        ' and 0 when it is True. For example, 12 boxes with the flag off stores 12.
        SQL &= "," & IIf(Not SaleOrderLine.SaveInitialBoxesProjected, DBManagerCommon.FormatSQLString(SaleOrderLine.Boxes), "0")
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.DateApproved)
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.ApprovedBy)
        ' VB string comparison treats Nothing as "", so both Nothing and empty text for the
        ' reference and the comments are stored as NULL.
        SQL &= If(SaleOrderLine.CustomerReference <> "", "," & DBManagerCommon.FormatSQLString(SaleOrderLine.CustomerReference), ",NUll")
        SQL &= If(SaleOrderLine.CustomerComments <> "", "," & DBManagerCommon.FormatSQLString(SaleOrderLine.CustomerComments), ",NUll")
        ' A CostUnit of -1 falls back to the pack unit. For example, CostUnit -1 with a PackUnit
        ' whose integer value is 2 stores 2.
        If SaleOrderLine.CostUnit = -1 Then
            SQL &= "," & DBManagerCommon.FormatSQLString(CInt(SaleOrderLine.PackUnit))
        Else
            SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.CostUnit)
        End If
        SQL &= "," & DBManagerCommon.FormatSQLString(GetLenghtCorrectedField(Command, "tblOrderLines", "AlternativeUPCName", SaleOrderLine.AlternativeUPCName))
        SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.CustomerPrice)
        ' Nullable dates and ids are formatted only when they hold a value. Otherwise NULL is
        ' written.
        SQL &= If(SaleOrderLine.LastDateModified.HasValue, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.LastDateModified), ",NUll")
        SQL &= If(SaleOrderLine.LastExternalModificationDate.HasValue, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.LastExternalModificationDate), ",NUll")
        SQL &= If(SaleOrderLine.DueUP.HasValue, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.DueUP), ",NUll")
        SQL &= If(SaleOrderLine.DateAssigned.HasValue, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.DateAssigned), ",NUll")
        SQL &= If(SaleOrderLine.DefaultVendorId.HasValue, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.DefaultVendorId), ",NUll")
        SQL &= If(SaleOrderLine.JulianDate IsNot Nothing, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.JulianDate), ",NUll")
        SQL &= If(SaleOrderLine.PullDateTitle IsNot Nothing, "," & DBManagerCommon.FormatSQLString(SaleOrderLine.PullDateTitle), ",NUll")
        ' ProductIdentifier is turned into a string first, so it goes through FormatSQLString as
        ' text.
        SQL &= If(SaleOrderLine.ProductIdentifier.HasValue, "," & DBManagerCommon.FormatSQLString(Convert.ToString(SaleOrderLine.ProductIdentifier)), ",NUll")
        ' These two values exist only when the column list above included ProductCategoryId and
        ' UnitOfMeasure.
        If SaleOrderLine.ProductCategory IsNot Nothing Then
            SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.ProductCategory.Id)
            SQL &= "," & DBManagerCommon.FormatSQLString(SaleOrderLine.UnitOfMeasure)
        End If
        SQL &= ")"
        Command.CommandText = SQL
        Command.ExecuteNonQuery()
        ' Id is set only after the insert succeeds, and every later step uses it as the parent
        ' line id.
        SaleOrderLine.Id = lineId


        If SaleOrderLine.Product IsNot Nothing Then
            'Update LastDateSold on combo or recipe
            If SaleOrderLine.Product.IsCombo Then
                SQL = "UPDATE tblCombos SET "
                SQL &= " LastDateSold = GETDATE() "
                SQL &= " WHERE ComboId = " & SaleOrderLine.Product.Id.ToString & ";"
                If Not SaleOrderLine.Product.ParentId = -1 Then
                    SQL &= "UPDATE tblCombos SET "
                    SQL &= " LastDateSold = GETDATE() "
                    SQL &= " WHERE ComboId = " & SaleOrderLine.Product.ParentId.ToString & ";"
                End If
            Else
                SQL = "UPDATE tblRecipes SET "
                SQL &= " LastDateSold = GETDATE() "
                SQL &= " WHERE RecipeId = " & SaleOrderLine.Product.Id.ToString
            End If
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
        End If
        ' A box record is saved only when one is attached with a non-empty BoxCode. Its LineId is
        ' set first, and the saved box replaces the one on the line.
        If SaleOrderLine.SaleOrderLineBox IsNot Nothing AndAlso SaleOrderLine.SaleOrderLineBox.BoxCode <> "" Then
            Dim SaleOrderBox As New SaleOrderLineBox
            SaleOrderLine.SaleOrderLineBox.LineId = SaleOrderLine.Id
            SaleOrderBox = SaveSaleOrderLineBox(SaleOrderLine.Id, SaleOrderLine.SaleOrderLineBox, Command)
            SaleOrderLine.SaleOrderLineBox = SaleOrderBox
        End If
        ' Insert order log change record
        If SaleOrderLine.Product IsNot Nothing Then
            ' The change log identifies the product as its category code, a dash and the id padded
            ' to five digits. For example, product 42 gives the code followed by "-00042".
            InsertOrderChange(SaleOrderId _
                                , SaleOrderLine.CreatedBy _
                                , "Addition" _
                                , "-" _
                                , SaleOrderLine.Boxes _
                                , GetProductCategoryCode(SaleOrderLine.Product.ProductType.Id) & "-" & Format(SaleOrderLine.Product.Id, "#00000") _
                                , SaleOrderLine.Id _
                                , -1 _
                                , Command)

            If SaleOrderLine.DefaultVendorId IsNot Nothing Then
                ' VendorIsPartner's answer is compared with False. When the default vendor is not
                ' a partner, a second IsThirdParty change is logged for the same line.
                result = ManagerVendors.VendorIsPartner(CInt(SaleOrderLine.DefaultVendorId))
                If result = False Then
                    InsertOrderChange(SaleOrderId _
                              , SaleOrderLine.CreatedBy _
                              , "IsThirdParty" _
                              , "-" _
                              , "True" _
                              , GetProductCategoryCode(SaleOrderLine.Product.ProductType.Id) & "-" & Format(SaleOrderLine.Product.Id, "#00000") _
                              , SaleOrderLine.Id _
                              , -1 _
                              , Command)
                End If
            End If
        Else
            ' Lines without a product log their product name in place of the category code and
            ' padded id.
            InsertOrderChange(SaleOrderId _
                                  , SaleOrderLine.CreatedBy _
                                  , "Addition" _
                                  , "-" _
                                  , SaleOrderLine.Boxes _
                                  , SaleOrderLine.ProductName _
                                  , SaleOrderLine.Id _
                                  , -1 _
                                  , Command)
        End If

        'Save ProductSpecifications of the line
        If SaleOrderLine.Product IsNot Nothing Then
            ' A non-combo line with no UPC specifications gets exactly one, built from the line's
            ' UPC label and a clone of its product.
            If Not SaleOrderLine.Product.IsCombo Then
                If SaleOrderLine.UPCProducts Is Nothing OrElse SaleOrderLine.UPCProducts.Count = 0 Then
                    SaleOrderLine.UPCProducts = New List(Of ProductSpecification)()
                    SaleOrderLine.UPCProducts.Add(New ProductSpecification())
                    SaleOrderLine.UPCProducts(0).UPCLabel = UPCLabel
                    SaleOrderLine.UPCProducts(0).Product = SaleOrderLine.Product.DeepClone
                End If
            End If
            If SaleOrderLine.UPCProducts IsNot Nothing Then
                For Each ps As ProductSpecification In SaleOrderLine.UPCProducts
                    ' Any specification whose sequence number is missing or not positive gets the
                    ' current maximum plus 1. The maximum is recomputed on each pass, so numbers
                    ' assigned earlier in the loop count. For example, 3, Nothing and 0 become 3,
                    ' 4 and 5. If no specification has a number, Max yields Nothing, If turns it
                    ' into 0, and numbering starts at 1.
                    If Not ps.SequenceNumber.HasValue OrElse ps.SequenceNumber <= 0 Then
                        ps.SequenceNumber = If(SaleOrderLine.UPCProducts.Select(Function(item) item.SequenceNumber).Max, 0) + 1
                    End If
                Next
            End If
            ' Specifications are saved only for lines that have a product.
            SaveOrderLinesProducts(SaleOrderLine, Command)
        End If

        'savegGuesstimateLineAndOrderLines record
        If SaleOrderLine.GuesstimateLineId <> -1 Then
            ' The link to a guesstimate line is written only when GuesstimateLineId is not -1.
            SQL = "INSERT INTO tblGuesstimateLinesAndOrderLines"
            SQL &= " (GuesstimateLineId, OrderLineId) VALUES"
            SQL &= " (" & SaleOrderLine.GuesstimateLineId.ToString
            SQL &= "," & SaleOrderLine.Id.ToString
            SQL &= ")"
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
        End If

        'Save Sub-Lines
        SaveOrderSubLines(SaleOrderId, SaleOrderLine.Id, SaleOrderLine.SubLines, Command)
        ' Sub-lines and line vendors are passed to their save methods on every insert, keyed by
        ' the new line id.
        SaveSaleOrderLineVendors(SaleOrderLine.Id, SaleOrderLine.OrderLineVendors, Command)

        'Save Order Line Third Parties
        If SaleOrderLine.OrderLineVendors IsNot Nothing AndAlso SaleOrderLine.OrderLineVendors.Count > 0 Then
            ' A GrowerAddition change is logged only when at least one line vendor was given. It
            ' uses the same product identifier as the Addition entry, or the product name when
            ' there is no product.
            InsertOrderChange(SaleOrderId _
                                   , SaleOrderLine.CreatedBy _
                                   , "GrowerAddition" _
                                   , "-" _
                                   , SaleOrderLine.OrderLineVendors _
                                   , If(SaleOrderLine.Product IsNot Nothing, GetProductCategoryCode(SaleOrderLine.Product.ProductType.Id) & "-" & Format(SaleOrderLine.Product.Id, "#00000"), SaleOrderLine.ProductName) _
                                   , SaleOrderLine.Id _
                                   , -1 _
                                   , Command)
        End If

        If SaleOrderLine.SaleOrderLineStores IsNot Nothing AndAlso SaleOrderLine.SaleOrderLineStores.Count > 0 Then
            ' Stores are saved only when the list has entries, and the saved list replaces the one
            ' on the line.
            SaleOrderLine.SaleOrderLineStores = SaveSaleOrderLineStores(SaleOrderLine.Id, SaleOrderLine.CreatedBy, SaleOrderLine.SaleOrderLineStores, Command)
        End If


        ' The returned line is the clone made at the start, now holding the new Id and the saved
        ' child records. The object the caller passed in is left unchanged.
        Return SaleOrderLine
    End Function


End Class

Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports System.Net.Mail
Imports System.IO
Partial Public Class DataManagerSales
    Inherits DataManagerCommon


    ''' <summary>
    ''' Builds the purchase order for a sales order. All inserts share one transaction: any failure
    ''' rolls everything back and returns False, and success returns True.
    ''' </summary>
    Public Function ConvertSaleToPurcharseOrder(ByVal OrderId As Integer, _
                                                ByVal VendorId As Integer, _
                                                ByVal Time As String, _
                                                ByVal BeforeShipping As Integer, _
                                                ByVal CompanyId As Integer, _
                                                ByVal CreatedBy As String) As Boolean
        Dim pm As New DataManagerProduction(DBNAME)
        Dim cn As New SqlConnection(DBNAME)
        Dim sql As String
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim dtLines As DataTable
        Dim dr As DataRow
        Dim Res As Boolean = False
        Dim FlowerOrderId As Integer
        Dim POId As Integer
        Dim dtFarmLines As DataTable
        Dim DueDate As Date
        Dim CustomerId As Integer
        Dim dread As SqlDataReader
        Dim CreatedDATE As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        cn.Open()
        dtFarmLines = GetFarmLines(OrderId)

        sql = " SELECT CustomerId,DueDate FROM tblOrders "
        sql &= " WHERE OrderId = " & OrderId.ToString
        cm = New SqlCommand(sql, cn)
        dread = cm.ExecuteReader
        If dread.Read Then
            CustomerId = dread.Item("CustomerId")
            DueDate = dread.Item("DueDate")
            ' The time of day is dropped before moving back, so a due date at 14:30 with
            ' BeforeShipping of 2 becomes midnight two days earlier. If no order row is found,
            ' DueDate and CustomerId keep their defaults.
            DueDate = DueDate.Date.AddDays(-BeforeShipping)
        End If
        dread.Close()
        dtLines = pm.GetOrderLines(OrderId)

        ' Both ids are read before the transaction starts, outside it.
        FlowerOrderId = GetNextID("tblFlowerOrders", "FlowerOrderId")
        POId = GetNextID("tblFlowerOrders", "POId")

        Dim Complete As Boolean
        Dim ProductVendorCode As String
        Dim SleeveCode As String

        Try
            tr = cn.BeginTransaction
            ' The command was created for the reader above. It must be given the transaction,
            ' because SqlCommand will not run on a connection with a pending transaction unless
            ' its Transaction is set.
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            ' These parameters stay on the command for every statement below; only CommandText
            ' changes. A Nothing value is sent as SQL NULL.
            cm.Parameters.Add("@TimeRequired", SqlDbType.NVarChar).Value = If(CObj(Time), DBNull.Value)
            cm.Parameters.Add("@DateCreated", SqlDbType.NVarChar).Value = CreatedDATE
            cm.Parameters.Add("@CreatedBy", SqlDbType.NVarChar).Value = If(CObj(CreatedBy), DBNull.Value)

#Region "EXISTINGORDER"

            ' The header and the tblFarmOrders row are written once per sales order, and later
            ' conversions of the same order only add lines. This check runs on its own connection,
            ' outside the transaction.
            Dim HasOrder As Boolean = HasPurchaseOrder(OrderId.ToString)
            If Not HasOrder Then
                sql = "INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId"
                sql &= ", DueDate, TimeRequired,DateCreated, POType, CreatedBy) VALUES ("
                sql &= FlowerOrderId.ToString & ","
                sql &= POId.ToString & ","
                sql &= CompanyId.ToString & ","
                sql &= VendorId.ToString & ",'"
                sql &= DueDate.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',"
                sql &= "@TimeRequired,"
                sql &= "@DateCreated,"
                sql &= "1,"
                sql &= "@CreatedBy"
                sql &= ")"

                cm.CommandText = sql
                cm.ExecuteNonQuery()


                sql = "INSERT INTO tblFarmOrders (OrderId, VendorId) VALUES ("
                sql &= OrderId.ToString & ","
                sql &= VendorId.ToString
                sql &= ")"

                cm.CommandText = sql
                cm.ExecuteNonQuery()
            End If


            Dim drFind() As DataRow
            Dim DrLineStems As Integer
            Dim TotalStemsSaved As Integer

            ' For each sale line, existing farm lines with the same LineId are summed, and a new
            ' farm line covers only what is left. For example, Pack 100 with farm lines of 60 and
            ' 30 leaves 10; farm lines totalling 100 leave 0, and the line is skipped.
            For Each dr In dtLines.Rows
                drFind = dtFarmLines.Select("LineId = " & dr.Item("LineId").ToString)
                DrLineStems = 0
                TotalStemsSaved = 0
                Complete = True
                Dim DefaultVendorId As Integer = 309
                If drFind.Length > 0 Then
                    For Each Row As DataRow In drFind
                        ' Both branches add the farm line's Pack, so this comparison does not
                        ' change the total.
                        If Row.Item("Pack") <> dr.Item("Pack") Then
                            DrLineStems = Row.Item("Pack")
                            TotalStemsSaved += DrLineStems
                        ElseIf Row.Item("Pack") = dr.Item("Pack") Then
                            DrLineStems = Row.Item("Pack")
                            TotalStemsSaved += DrLineStems
                        End If
                    Next
                    TotalStemsSaved = dr.Item("Pack") - TotalStemsSaved
                    ' With no existing farm lines the remainder stays 0 and Complete stays True,
                    ' so the full order Pack is used.
                    If TotalStemsSaved = 0 Then Complete = False
                End If
                ' A negative remainder, where farm lines already exceed the order Pack, also skips
                ' the line.
                If TotalStemsSaved >= 0 And Complete = True Then
                    ' Codes are looked up for DefaultVendorId, not the chosen VendorId. Missing
                    ' codes become empty strings.
                    GetProductVendorCode(dr.Item("RecipeId"), DefaultVendorId, ProductVendorCode, SleeveCode)
                    sql = "INSERT INTO tblFarmLines "
                    sql &= "(LineId, BoxCode, Boxes, Pack, Cost"
                    sql &= ", VendorId, DateCreated,CreatedBy, ProductCode, SleeveCode ) VALUES "
                    sql &= "("
                    sql &= CStr(dr.Item("LineId"))
                    ' Single quotes are doubled so the text stays inside its SQL literal.
                    sql &= ",'" & CStr(dr.Item("BoxCode")).Trim.Replace("'", "''") & "'"
                    sql &= "," & CStr(dr.Item("Boxes"))
                    ' A positive remainder is ordered; otherwise the whole order Pack is ordered.
                    If TotalStemsSaved > 0 Then
                        sql &= "," & TotalStemsSaved.ToString
                    Else
                        sql &= "," & CStr(dr.Item("Pack"))
                    End If
                    sql &= "," & CStr(dr.Item("Price"))
                    sql &= "," & VendorId.ToString & ","
                    sql &= "@DateCreated,"
                    sql &= "@CreatedBy,'"
                    sql &= ProductVendorCode.Replace("'", "''") & "','"
                    sql &= SleeveCode.Replace("'", "''") & "'"
                    sql &= ")"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()

                    ' The product line is linked to the farm line through SubLineId. The value is
                    ' GetNextID minus one, read after the farm line insert above.
                    Dim SubLineId As Integer = GetNextID("tblFarmLines", "SubLineId") - 1

                    sql = "INSERT INTO tblProductOrderLines "
                    sql &= "(FlowerOrderId,FarmSubLineId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes"
                    sql &= ", Pack, Stems,OrderId,CustomerId,Cost) VALUES "
                    If TotalStemsSaved > 0 Then
                        ' Partial remainders, and sales that already had a purchase order, attach
                        ' to FlowerOrderId - 1. Only a freshly inserted header uses FlowerOrderId
                        ' itself.
                        sql &= "(" & (FlowerOrderId - 1)
                    Else
                        If HasOrder Then
                            sql &= "(" & (FlowerOrderId - 1)
                        Else
                            sql &= "(" & FlowerOrderId.ToString
                        End If


                    End If
                    sql &= "," & SubLineId.ToString
                    sql &= "," & CStr(dr.Item("RecipeId"))
                    sql &= "," & CStr(dr.Item("ProductId"))
                    sql &= ",'" & CStr(dr.Item("Name")).Trim().Replace("'", "''") & "'"
                    sql &= "," & CStr(dr.Item("IsCombo"))
                    sql &= ",'" & CStr(dr.Item("BoxCode")).Trim.Replace("'", "''") & "'"
                    sql &= "," & CStr(dr.Item("Boxes"))
                    If TotalStemsSaved > 0 Then
                        sql &= "," & TotalStemsSaved.ToString
                    Else
                        sql &= "," & CStr(dr.Item("Pack"))
                    End If
                    sql &= "," & CStr(dr.Item("Stems"))
                    sql &= "," & OrderId.ToString
                    sql &= "," & CustomerId.ToString
                    sql &= "," & CStr(dr.Item("Price"))

                    sql &= ")"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                End If
            Next

#End Region

            tr.Commit()
            Res = True
        Catch ex As Exception
            ' Undoes every insert of this call, including the header.
            tr.Rollback()
            Res = False
        Finally
            cn.Close()
            tr.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Returns True when tblFarmOrders already has a row for the order. A failed query also returns
    ''' False.
    ''' </summary>
    Public Function HasPurchaseOrder(ByVal OrderId As Integer) As Boolean
        Dim Res As Boolean
        Dim sql As String
        Dim cn As New SqlConnection(DBNAME)
        Dim dm As New DataManagerProducts(DBNAME)
        Dim cm As SqlCommand

        cn.Open()
        sql = " SELECT OrderId FROM tblFarmOrders "
        sql &= " WHERE OrderId = " & OrderId.ToString
        cm = New SqlCommand(sql, cn)
        Try
            If cm.ExecuteScalar <> Nothing Then
                Res = True
            Else
                Res = False
            End If
        Catch ex As Exception
            Res = False
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Returns the farm lines already saved for the order's lines, ordered by LineId.
    ''' </summary>
    Public Function GetFarmLines(ByVal OrderId As Integer) As DataTable
        Dim sql As String
        sql = " SELECT * FROM tblFarmLines INNER JOIN tblOrderLines ON "
        sql &= " tblFarmLines.LineId = tblOrderLines.LineId "
        sql &= " WHERE tblOrderLines.OrderId = " & OrderId.ToString
        sql &= " ORDER BY tblOrderLines.LineId"
        Return GetDataTable(sql)
    End Function


    ''' <summary>
    ''' The outputs are reset first, so a missing row leaves empty strings rather than Nothing; the
    ''' inserts call Replace on them.
    ''' </summary>
    Private Sub GetProductVendorCode(ByVal RecipeId As Integer, ByVal VendorId As Integer, _
                                     ByRef ProductCode As String, ByRef SleeveCode As String)
        ProductCode = ""
        SleeveCode = ""
        Dim sql As String
        sql = " SELECT ProductCode, SleeveCode FROM tblDefaultVendorProductCodes "
        sql &= " WHERE RecipeId = " & RecipeId.ToString
        sql &= " AND VendorId = " & VendorId.ToString
        Dim dt As DataTable = GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            ProductCode = dt.Rows(0).Item("ProductCode")
            SleeveCode = dt.Rows(0).Item("SleeveCode")
        End If

    End Sub
    ''' <summary>
    ''' Writes one fixed-width prebook record per farm line of the listed orders to Test.txt under
    ''' path, with settings read from XmlPO.xml in the same folder. Returns a success message;
    ''' errors are rethrown after the writer is closed.
    ''' </summary>
    Public Function CreateCSFIOrderTextFile(ByVal FarmOrders As String, ByVal path As String) As String
        Dim dt As DataTable
        Dim sw As StreamWriter

        Try

            Dim FileName As String = path & "\Test.txt"
            ' File.OpenWrite does not truncate an existing file, so a shorter new file leaves the
            ' old bytes after its end.
            Dim fs As Stream = File.OpenWrite(FileName)

            sw = New StreamWriter(fs, System.Text.Encoding.UTF8)
            dt = GetFarmOrders(FarmOrders)
            Dim OrderId As Integer = -1
            Dim Index As Integer
            Dim PrebookScript As String
            Dim Prebook As CSFIPrebookOrder
            For Each dr As DataRow In dt.Rows
                ' Rows come ordered by OrderId, so one order's lines are consecutive. Line numbers
                ' restart at 1 for each new InvoiceId.
                If Not OrderId = CInt(dr.Item("InvoiceId")) Then
                    Index = 1
                    OrderId = dr.Item("InvoiceId")

                End If
                'FILLING PREBOOK ORDER OBJECT

                'Record Type Code
                Prebook.CompanyCode = ReadXml("CompanyCode", path) & Space(2)
                ' Only "P", "G" and lowercase "s" are mapped; any other value leaves FileType as
                ' it was.
                Select Case ReadXml("FileType", path)
                    Case "P"
                        Prebook.FileType = FileType.P
                    Case "G"
                        Prebook.FileType = FileType.G
                    Case "s"
                        Prebook.FileType = FileType.S
                End Select
                'Date Required for Prebooks and Estimates. Date to print on invoice.
                Prebook.DateFile = Date.Now
                'Order/Estimate Number.Order number must be unique and the same for all count records. Does not have to be sequential. 
                'The serial ID to be created by our system.        
                Prebook.Number = Space(6)
                'Incrementing number
                Prebook.LineNo = Index
                'Date Order Created
                Prebook.CreationDate = Date.Now
                'Date Last Modified after creation
                Prebook.ModificationDate = Date.Now
                'Required.Date Needed
                Prebook.DueDate = CStr(dr.Item("DueDate"))
                'Zero 2 sends the final day across.
                Prebook.DueDay = Space(1)
                '.Customer Number
                If dr.Item("AccountNumber") Is DBNull.Value Then
                    Prebook.CustomerCode = Space(5)
                Else
                    ' Text fields are padded so the Substring calls in GetCSFIPrebookOrderScript
                    ' never run past the end. The record keeps only the leading width.
                    Prebook.CustomerCode = dr.Item("AccountNumber") & Space(5)
                End If
                ' Required. Must be unique for each Invoice number. Zeros need to be on the left.
                If dr.Item("InvoiceId") Is DBNull.Value Then
                    Prebook.PONumber = 0
                Else
                    Prebook.PONumber = CStr(dr.Item("InvoiceId"))
                End If
                '   Seller.S.F.I.Code
                Prebook.Salesperson = ReadXml("Salesperson", path) & Space(2)
                'Destination.potential subcode for CSFI terminal 
                Prebook.ShipTo = Space(5)
                'Box Sub Type.Applicable title box code.
                Prebook.BoxSubType = Space(2)
                'CODE GROWER   2 Character Sender Id            
                Prebook.CodeGrower = Space(2)
                'Product. Fine types are defined when opening the file.  
                If dr.Item("ProductCode") Is DBNull.Value Then
                    Prebook.CodeFlower = Space(10)
                Else
                    Prebook.CodeFlower = dr.Item("ProductCode") & Space(2)
                End If
                '.Blank.
                If dr.Item("ProductCode") Is DBNull.Value Then
                    Prebook.CodeColor = Space(10)
                Else
                    ' The record reads CodeColor from position 2 for 2 characters, so ProductCode
                    ' needs at least two characters.
                    Prebook.CodeColor = dr.Item("ProductCode") & Space(2)
                End If
                'Blank.
                If dr.Item("ProductCode") Is DBNull.Value Then
                    Prebook.CCOD = Space(10)
                Else
                    ' The record reads CCOD from position 5 for 3 characters, so ProductCode must
                    ' be at least five characters long here.
                    Prebook.CCOD = dr.Item("ProductCode") & Space(3)
                End If
                ' Fixed box or F or SF for split fixed.Fixed and Split based on file.
                Prebook.BoxType = BoxType.F

                'Count or Weight, Required. C for Count, W for Weight.defined with C.  
                If dr.Item("Pack") Is DBNull.Value Then
                    Prebook.UnitsperBox = 0
                Else
                    Prebook.UnitsperBox = CInt(dr.Item("Pack"))
                End If

                '   Number of Boxes. Needs to be five digits with leading zeros. Number of Boxes.number of boxes. (Zeros fill the remanent space)
                If dr.Item("Boxes") Is DBNull.Value Then
                    Prebook.Boxes = 0
                Else
                    Prebook.Boxes = CInt(dr.Item("Boxes"))
                End If
                '   10 character code. Needs to be match to their system.blank.
                Prebook.Comments = Space(36)
                '2 character code. Need
                Prebook.LabelType = Space(2)
                '20 character label.name of flower
                If dr.Item("ComponentName") Is DBNull.Value Then
                    Prebook.ProductName = Space(20)
                Else
                    Prebook.ProductName = dr.Item("ComponentName") & Space(20)
                End If
                '12 Characters. Need character limit.pull date.
                If dr.Item("PullDate") Is DBNull.Value Then
                    Prebook.LabelInfo1 = Space(12)
                Else
                    Prebook.LabelInfo1 = dr.Item("PullDate") & Space(12)
                End If
                '12 Characters. Need character limit.retail price.
                If dr.Item("RetailPrice") Is DBNull.Value Then
                    Prebook.LabelInfo2 = Space(12)
                Else
                    Prebook.LabelInfo2 = dr.Item("RetailPrice") & Space(12)
                End If
                '20 Characters. Need character limit.blank.
                Prebook.LabelInfo3 = Space(20)
                '3 Character sleeve. If SFI available.
                If dr.Item("SleeveCode") Is DBNull.Value Then
                    Prebook.SleeveType = Space(3)
                Else
                    Prebook.SleeveType = dr.Item("SleeveCode") & Space(3)
                End If
                'Food. NA.
                If dr.Item("FoodType") Is DBNull.Value Then
                    Prebook.Food = Space(2)
                Else
                    Prebook.Food = dr.Item("FoodType") & Space(2)
                End If
                '14 Characters
                If dr.Item("UPC") Is DBNull.Value Then
                    Prebook.UPC = Space(14)
                Else
                    Prebook.UPC = dr.Item("UPC") & Space(14)
                End If
                '2 Character
                Prebook.CodeMiscellaneous = Space(2)
                '10 Characters. Need to set a char limit.slot number to split labels.
                If dr.Item("Slot") Is DBNull.Value Then
                    Prebook.SlotNumber = Space(10)
                Else
                    Prebook.SlotNumber = dr.Item("Slot") & Space(10)
                End If
                'Y or N.NA.
                Prebook.Bouquetinformation = True
                '1 Character.NA.
                Prebook.ModificationsOnly = Space(1)
                'Date.Date of change in usual form yyyymmdd.
                Prebook.DateModificationAfter = Date.Now
                'Specify FOB.Usually a Y.Y if you want specificFOB.
                Prebook.SpecifyFOB = True
                'F.O.B.  Price.FOB price (only if FOB flag is Y)
                Prebook.FOB = CDbl(ReadXml("FOB", path))
                'Type Record Code.
                'PREB if Prebook or order. EST if quote.
                Prebook.TypeRecord = TypeRecord.PREB
                'Order Status.NORMAL is fine but most people don’t use this field.
                Prebook.Status = Status.NORMAL
                'Operator CFSI 2400 series. NA.CSFI2434 operator code.
                Prebook.CSFIOperator = CInt(ReadXml("CSFIOperator", path))
                'Delivery or Arrival Date.
                Prebook.DeliveryDate = Space(6)
                'Order Type.
                Prebook.OrderType = Space(2)
                'Color.Flower color name.
                If dr.Item("ComponentName") Is DBNull.Value Then
                    Prebook.ColorName = Space(30)
                Else
                    Prebook.ColorName = dr.Item("ComponentName") & Space(30)
                End If
                PrebookScript = GetCSFIPrebookOrderScript(Prebook)
                sw.WriteLine(PrebookScript)
                Index += 1
            Next

            sw.Close()
            Return "The file is generated with success!"

        Catch e As Exception
            sw.Close()
            Throw e
        Finally
            dt.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Concatenates the fields in file order. Each field's width is fixed by its Substring length
    ''' or number format, and the caller must supply strings at least that long.
    ''' </summary>
    Public Function GetCSFIPrebookOrderScript(ByVal Prebook As CSFIPrebookOrder) As String


        Dim All As String

        'Record Type Code
        All = Prebook.CompanyCode.Substring(0, 2)

        'File type
        All &= Prebook.FileType.ToString
        'Date Required for Prebooks and Estimates. Date to print on invoice.
        All &= Prebook.DateFile.ToString("yyyyMMdd")
        ' Very last 4 characters as you are doing now.
        All &= Prebook.DateFile.ToString("HHmm")
        'Order/Estimate Number.Order number must be unique and the same for all count records. Does not have to be sequential. 
        'The serial ID to be created by our system.        
        All &= Prebook.Number.Substring(0, 6)
        'Line No   
        All &= Prebook.LineNo.ToString("000").Substring(0, 3)
        'Date Order Created
        All &= Prebook.CreationDate.ToString("yyyyMMdd")
        'Date Last Modified after creation
        All &= Prebook.ModificationDate.ToString("yyyyMMdd")
        'Required.Date Needed
        All &= Prebook.DueDate.ToString("yyyyMMdd")
        'Zero 2 sends the final day across.
        All &= Prebook.DueDay.Substring(0, 1)
        '.Customer Number
        All &= Prebook.CustomerCode.Substring(0, 5)
        ' Required. Must be unique for each Invoice number. Zeros need to be on the left.
        All &= Prebook.PONumber.ToString("0000000000").Substring(0, 10)
        '   Seller.S.F.I.Code
        All &= Prebook.Salesperson.Substring(0, 2)
        'Destination.potential subcode for CSFI terminal 
        All &= Prebook.ShipTo.Substring(0, 5)
        'Blank
        All &= Space(1)
        'Box Sub Type.Applicable title box code.
        All &= Prebook.BoxSubType.Substring(0, 2)
        'CODE GROWER   2 Character Sender Id            
        All &= Prebook.CodeGrower.Substring(0, 2)
        'Product. Fine types are defined when opening the file.  
        All &= Prebook.CodeFlower.Substring(0, 2)
        '.Blank.
        All &= Prebook.CodeColor.Substring(2, 2)
        'Blank.
        All &= Prebook.CCOD.Substring(5, 3)
        ' Fixed box or F or SF for split fixed.Fixed and Split based on file.
        All &= Prebook.BoxType.ToString
        'Count or Weight, Required. C for Count, W for Weight.defined with C.  
        All &= Prebook.UnitsperBox.ToString("0000").Substring(0, 4)
        '   Number of Boxes. Needs to be five digits with leading zeros. Number of Boxes.number of boxes. (Zeros fill the remanent space)
        All &= Prebook.Boxes.ToString("000").Substring(0, 3)
        'Original Number Boxes
        All &= Prebook.OriginalNumberBoxes.ToString("000").Substring(0, 3)
        'Flower Price Per Unit
        All &= Prebook.FlowerPricePerUnit.ToString("0#.00").Replace(".", "")
        'Box Charge Per Box
        All &= Prebook.BoxChargePerBox.ToString("0#.00").Replace(".", "")
        '1-4 Other Charges Per Box
        All &= Prebook.OtherCharges1PerBox.ToString("0#.00").Replace(".", "")
        All &= Prebook.OtherCharges2PerBox.ToString("0#.00").Replace(".", "")
        All &= Prebook.OtherCharges3PerBox.ToString("0#.00").Replace(".", "")
        All &= Prebook.OtherCharges4PerBox.ToString("0#.00").Replace(".", "")
        'Total Per Box
        All &= Prebook.TotalPerBox.ToString("000#.00").Replace(".", "")
        '   10 character code. Needs to be match to their system.blank.
        All &= Prebook.Comments.Substring(0, 36)
        '2 character code. Need
        All &= Prebook.LabelType.Substring(0, 2)
        'Filler
        All &= Space(12)
        '20 character label.name of flower
        All &= Prebook.ProductName.Substring(0, 20)
        '12 Characters. Need character limit.pull date.
        All &= Prebook.LabelInfo1.Substring(0, 12)
        '12 Characters. Need character limit.retail price.
        All &= Prebook.LabelInfo2.Substring(0, 12)
        '20 Characters. Need character limit.blank.
        All &= Prebook.LabelInfo3.Substring(0, 20)
        '3 Character sleeve. If SFI available.
        All &= Prebook.SleeveType.Substring(0, 3)
        'Food. NA.
        All &= Prebook.Food.Substring(0, 1)
        '14 Characters
        All &= Prebook.UPC.Substring(0, 14)
        '2 Character
        All &= Prebook.CodeMiscellaneous.Substring(0, 2)
        '10 Characters. Need to set a char limit.slot number to split labels.        
        All &= Prebook.SlotNumber.Substring(0, 10)
        'Y or N.NA.      
        If Prebook.Bouquetinformation Then
            All &= "Y"
        Else
            All &= "N"
        End If
        'Filler (10 zeros). NA.        
        All &= Space(10)
        '1 Character.NA.
        All &= Prebook.ModificationsOnly.Substring(0, 1)
        'Date.Date of change in usual form yyyymmdd.
        All &= Prebook.DateModificationAfter.ToString("yyyyMMdd")
        'Reserved for future use.Filler blank.reserved for future use.
        All &= Space(12)
        'Line Number.0 for carriage returns.
        All &= Prebook.LineNo.ToString("000").Substring(0, 3)
        'Filler. Blanks.Filler.
        All &= Space(6)
        'Number of Boxes.Unit Quantity.
        All &= Prebook.Boxes.ToString("000").Substring(0, 3)
        'Filler. Blanks.filler.
        All &= Space(6)
        'Specify FOB.Usually a Y.Y if you want specificFOB.
        If Prebook.SpecifyFOB Then
            All &= "Y"
        Else
            All &= "N"
        End If
        'F.O.B.  Price.FOB price (only if FOB flag is Y)
        All &= Prebook.FOB.ToString("0#.000").Replace(".", "")
        'Type Record Code.
        'PREB if Prebook or order. EST if quote.
        All &= Prebook.TypeRecord.ToString
        'Order Status.NORMAL is fine but most people don’t use this field.
        All &= Prebook.Status.ToString
        'Operator CFSI 2400 series. NA.CSFI2434 operator code.
        All &= Prebook.CSFIOperator.ToString("000").Substring(0, 3)
        'Filler blank. NA.
        All &= Space(1)
        'Inventory Level Charges 1-4 per Box. NA.
        All &= Prebook.InvLevelCharge1PerBox.ToString("000#.0000").Replace(".", "")
        All &= Prebook.InvLevelCharge2PerBox.ToString("000#.0000").Replace(".", "")
        All &= Prebook.InvLevelCharge3PerBox.ToString("000#.0000").Replace(".", "")
        All &= Prebook.InvLevelCharge4PerBox.ToString("000#.0000").Replace(".", "")
        'Delivery or Arrival Date.
        All &= Prebook.DeliveryDate.Substring(0, 6)
        'Order Type.
        All &= Prebook.OrderType.Substring(0, 2)
        '.CCOD.First 4 digits of PO.
        All &= Prebook.CCOD.Substring(0, 4)
        'Food.NA.Leave blank.
        All &= Prebook.Food.Substring(0, 2)
        'Color.Flower color name.
        All &= Prebook.ColorName.Substring(0, 30)
        'Customer PO.PO # including the leading zero.(Same as Above).
        All &= Prebook.PONumber.ToString("00000000").Substring(0, 8)
        'Filler. Blanks.Blank.
        All &= Space(18)
        Return All
    End Function

    ''' <summary>
    ''' Non-numeric parts of the comma list are dropped. If none parse, the IN list is empty and SQL
    ''' Server rejects the query.
    ''' </summary>
    Public Function GetFarmOrders(ByVal OrderIds As String) As DataTable
        Dim sql As String
        Dim SafeIds As New List(Of String)
        For Each IdPart As String In OrderIds.Split(","c)
            Dim Id As Integer
            If Integer.TryParse(IdPart.Trim, Id) Then SafeIds.Add(Id.ToString)
        Next
        sql = " SELECT  tblFarmLines.SubLineId, tblOrders.CompanyId, tblFarmLines.LineId, tblOrders.OrderId, tblOrders.InvoiceId, "
        sql &= " tblOrders.CustomerId, tblCustomers.Name AS Customer, tblOrders.DueDate, tblOrders.CutoffTime, tblOrderLines.RecipeId, "
        sql &= " tblFarmLines.ComponentId, tblOrderLines.ProductId, tblOrderLines.Slot, tblOrderLines.Price, tblOrderLines.Name, "
        sql &= " tblRecipes.Name AS ComponentName, tblOrderLines.UPCName AS UPCName, tblOrderLines.UPC AS UPC, "
        sql &= " tblOrderLines.PullDate AS PullDate, tblOrderLines.RetailPrice AS RetailPrice, tblFarmLines.BoxCode, "
        sql &= " tblFarmLines.Boxes, tblFarmLines.Pack, tblFarmLines.Cost, tblFarmLines.VendorId, tblVendors.Name AS Vendor, "
        sql &= " tblFarmLines.ProductCode, tblFarmLines.SleeveCode, tblFarmLines.DateAssigned, tblRecipes.ProductId AS ComponentProductId, "
        sql &= " tblOrderLines.BoxCode AS ShippingBox, tblOrderLines.Pack AS ShippingPack, tblOrderLines.IsCombo, tblOrderLines.Stems,"
        sql &= " tblFarmLines.DatePreBooked, tblOrders.PONumber AS OrderPONumber, tblCustomers.AccountNumber, "
        sql &= " tblOrderLines.PullDate AS ASPullDate, tblOrderLines.RetailPrice AS ProductVendorCode, "
        sql &= " tblFarmLines.FoodType, tblFarmLines.LabelType"
        sql &= " FROM tblFarmLines INNER JOIN"
        sql &= " tblOrderLines ON tblFarmLines.LineId = tblOrderLines.LineId INNER JOIN"
        sql &= " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN"
        sql &= " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId LEFT OUTER JOIN"
        sql &= " tblRecipes AS tblRecipes ON tblFarmLines.ComponentId = tblRecipes.RecipeId LEFT OUTER JOIN"
        sql &= " tblVendors ON tblFarmLines.VendorId = tblVendors.VendorId"
        sql &= " WHERE tblOrders.OrderId IN (" & String.Join(",", SafeIds) & ")"
        sql &= " ORDER BY tblOrders.OrderId"

        Return GetDataTable(sql)

    End Function
    ''' <summary>
    ''' Reloads XmlPO.xml on every call and returns the text of the first child of the last
    ''' /PO/ReadNode match. No match, or any error, gives Nothing.
    ''' </summary>
    Public Function ReadXml(ByVal ReadNode As String, ByVal path As String) As String
        Dim Value As String

        Try
            'Load the XML Document
            Dim doc As New Xml.XmlDocument()
            ' With no resolver, DTDs and external entities named in the file are not fetched.
            doc.XmlResolver = Nothing
            doc.Load(path & "\XmlPO.xml")
            'Selecting the node / tag to read
            Dim nodeList As Xml.XmlNodeList = doc.SelectNodes("/PO/" & ReadNode)
            Dim node As Xml.XmlNode
            'Reading each node of nodeList; the last one is kept
            For Each node In nodeList
                Value = node.ChildNodes.Item(0).InnerText
            Next
            ReadXml = Value
        Catch ex As Exception
        End Try
    End Function


End Class

' Builds printer command text for box labels from shipment label rows, and runs several
' transactional updates on procurement tables. GetFlowerOrderShipmentLabelDocuments loads the
' label rows and picks one of four layout builders by a type string. Each builder looks up the
' vendor's MID code once through GetVendorStandarCodeName, then emits one ^XA…^XZ block per row.
' Each write method opens its own connection and transaction, runs its statements on one reused
' command, commits on success or rolls back on an exception, and closes and disposes everything in
' Finally. They report failure differently: two return False, UpdateDateLabelsPrinted swallows it,
' and UpdateInvoiceProduct rethrows it.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

    ''' <summary>
    ''' Emits one rotated label per row, with ^XA opening and ^XZ closing each block, so the
    ''' returned string holds as many labels as the table has rows, in row order. An empty table
    ''' throws at Rows(0) before any text is built.
    ''' </summary>
    Public Function GetBoxLabelType3_2(ByVal dtFlowerOrderShipmentLabelDocument As DataTable) As String

        Dim BoxLabelText As String
        Dim CodeName As String

        ' The MID code comes only from the first row's VendorId and is printed on every label in
        ' the batch, so rows of any other vendor still show the first row's code.
        CodeName = GetVendorStandarCodeName(dtFlowerOrderShipmentLabelDocument.Rows(0)("VendorId"))

        For Each drLine As DataRow In dtFlowerOrderShipmentLabelDocument.Rows
            BoxLabelText &= "^XA" & vbCrLf
            BoxLabelText &= "^PR6,6^BY4,3,80" & vbCrLf

            ' A ^GB box whose thickness (95) exceeds half its width (80) prints solid; the Header
            ' at 390,060 uses ^FR, so it prints reversed, light on that dark band.
            BoxLabelText &= "^FO410,040 ^GB80,500,95^FS" & vbCrLf

            BoxLabelText &= "^FO220,045 ^GB65,143,100^FS" & vbCrLf
            BoxLabelText &= "^FO070,040 ^A0R,50,35^FD" & drLine("ProductName").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO045,040 ^A0R,30,30^FD" & drLine("Footer").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO110,040 ^A0R,65,35^FD" & drLine("GeneralInformation").ToString() & "^FS" & vbCrLf


            BoxLabelText &= "^FO390,060 ^A0R,110,100 ^FR^FD" & drLine("Header").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO255,370 ^A0R,050,20^FD" & drLine("InformationOFConsecutiveNumber").ToString() & "^FS" & vbCrLf
            ' ^BCR prints PurchaseOrderBoxId as a rotated Code 128 barcode with its human-readable
            ' line, using the module width and 80-dot height set by ^BY4,3,80 above.
            BoxLabelText &= "^FO325,080 ^BCR,,Y,N,N,N^FD" & drLine("PurchaseOrderBoxId").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO210,050 ^A0R,85,140 ^FR ^FD" & drLine("RackNumber").ToString() & "^FS" & vbCrLf
            ' AWBNumber and ShortAWBNumber are joined with no separator, e.g. "123" and "45" print
            ' as "12345".
            BoxLabelText &= "^FO210,220 ^A0R,50,35 ^FR ^FD" & drLine("AWBNumber").ToString() & drLine("ShortAWBNumber").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO170,040 ^A0R,45,35^FDMID - " & CodeName.Trim() & "^FS"




            BoxLabelText &= "^XZ" & vbCrLf
        Next

        Return BoxLabelText

    End Function

    ''' <summary>
    ''' Carries the same fields as type 3-2 but in normal orientation (^A0N, ^BC) and adds a HOUSE
    ''' line from HomeAWB.
    ''' </summary>
    Public Function GetBoxLabelType4_2(ByVal dtFlowerOrderShipmentLabelDocument As DataTable) As String


        Dim BoxLabelText As String
        Dim CodeName As String

        CodeName = GetVendorStandarCodeName(dtFlowerOrderShipmentLabelDocument.Rows(0)("VendorId"))
        For Each drLine As DataRow In dtFlowerOrderShipmentLabelDocument.Rows

            BoxLabelText &= "^XA" & vbCrLf
            BoxLabelText &= "^PR6,6^MCY^BY4,2,60" & vbCrLf
            BoxLabelText &= "^FO040,375^A0N,35,44^FD" & drLine("ProductName").ToString() & "^FS" & vbCrLf   '6,6 motivo de las otras etiquetas
            BoxLabelText &= "^FO040,410^A0N,30,35^FD" & drLine("Footer").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO040,335^A0N,36,50^FD" & drLine("GeneralInformation").ToString() & "^FS" & vbCrLf  '6,6 motivo de las otras etiquetas
            ' Box 770 wide, 110 high, thickness 100 is solid, so the Header placed inside it with
            ' ^FR prints reversed.
            BoxLabelText &= "^FO030,045^GB770,110,100^FS" & vbCrLf  'motivo de las otras etiquetas
            BoxLabelText &= "^FO040,050^A0N,120,150^FR^FD" & drLine("Header").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO600,225^A0N,25,35^FR^FD" & drLine("InformationOFConsecutiveNumber").ToString() & "^FS" & vbCrLf  '6,6 motivo de las otras etiquetas
            BoxLabelText &= "^FO200,160^BY4^BC,,Y,N,N,N^FD" & drLine("PurchaseOrderBoxId").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO030,170^GB130,85,85^FS" & vbCrLf
            BoxLabelText &= "^FO040,180^A0N,90,90^FR^FD" & drLine("RackNumber").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO040,270^A0N,30,35^FD" & drLine("AWBNumber").ToString() & drLine("ShortAWBNumber").ToString() & "^FS" & vbCrLf

            ' If the table has no HomeAWB column the DataRow indexer throws and the catch prints
            ' an empty "HOUSE:" field; a DBNull value also prints empty, because its ToString is
            ' empty text.
            Try
                If drLine("HomeAWB").ToString() Is Nothing Then
                    BoxLabelText &= "^FO400,270^A0N,30,35^FDHOUSE: ^FS" & vbCrLf
                Else
                    BoxLabelText &= "^FO400,270^A0N,30,35^FDHOUSE: " & drLine("HomeAWB").ToString() & "^FS" & vbCrLf
                End If

            Catch ex As Exception
                BoxLabelText &= "^FO400,270^A0N,30,35^FDHOUSE: ^FS" & vbCrLf

            End Try

            BoxLabelText &= "^FO040,300^A0N,30,35^FD" & CodeName.Trim() & "^FS" & vbCrLf


            BoxLabelText &= "^XZ" & vbCrLf
        Next

        Return BoxLabelText

    End Function

    ''' <summary>
    ''' Largest rotated layout; ^BY5,3,140 sets the defaults, and the barcode line overrides the
    ''' module width with its own ^BY4. This is also the fallback layout for unknown type strings.
    ''' </summary>
    Public Function GetBoxLabelType4_3(ByVal dtFlowerOrderShipmentLabelDocument As DataTable) As String

        Dim BoxLabelText As String
        Dim CodeName As String

        CodeName = GetVendorStandarCodeName(dtFlowerOrderShipmentLabelDocument.Rows(0)("VendorId"))

        For Each drLine As DataRow In dtFlowerOrderShipmentLabelDocument.Rows

            BoxLabelText &= "^XA" & vbCrLf
            BoxLabelText &= "^PR6,6^BY5,3,140" & vbCrLf

            BoxLabelText &= "^FO660,040 ^GB170,570,100^FS" & vbCrLf

            BoxLabelText &= "^FO635,060 ^A0R,180,120 ^FR^FD" & drLine("Header").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO510,070 ^BY4^BCR,,Y,N,N,N^FD" & drLine("PurchaseOrderBoxId").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO440,430 ^A0R,050,30^FR^FD" & drLine("InformationOFConsecutiveNumber").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO350,045 ^GB150,130,100^FS" & vbCrLf

            BoxLabelText &= "^FO385,180 ^A0R,060,30 ^FR ^FD" & drLine("AWBNumber").ToString() & drLine("ShortAWBNumber").ToString() & "^FS" & vbCrLf
            ' A missing HomeAWB column falls into the catch and prints "HOUSE:" with no value, as
            ' in type 4-2.
            Try
                If drLine("HomeAWB").ToString() Is DBNull.Value Then
                    BoxLabelText &= "^FO335,180 ^A0R,060,30 ^FR ^FDHOUSE:^FS" & vbCrLf
                Else
                    BoxLabelText &= "^FO335,180 ^A0R,060,30 ^FR ^FDHOUSE:" & drLine("HomeAWB").ToString() & "^FS" & vbCrLf

                End If
            Catch ex As Exception
                BoxLabelText &= "^FO335,180 ^A0R,060,30 ^FR ^FDHOUSE:^FS" & vbCrLf

            End Try

            BoxLabelText &= "^FO320,050 ^A0R,165,120 ^FR ^FD" & drLine("RackNumber").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO270,040 ^A0R,50,25^FD" & CodeName.Trim() & "^FS" & vbCrLf

            BoxLabelText &= "^FO180,040 ^A0R,90,33^FD" & drLine("GeneralInformation").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO120,040 ^A0R,70,33^FD" & drLine("ProductName").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO070,040 ^A0R,60,30^FD" & drLine("Footer").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^XZ" & vbCrLf
        Next

        Return BoxLabelText

    End Function

    ''' <summary>
    ''' Rotated layout in which ^GB0,750,3 draws a 3-dot vertical rule at x=275 between the lower
    ''' text lines and the header, barcode and rack block.
    ''' </summary>
    Public Function GetBoxLabelType4_5(ByVal dtFlowerOrderShipmentLabelDocument As DataTable) As String

        Dim BoxLabelText As String
        Dim CodeName As String

        CodeName = GetVendorStandarCodeName(dtFlowerOrderShipmentLabelDocument.Rows(0)("VendorId"))

        For Each drLine As DataRow In dtFlowerOrderShipmentLabelDocument.Rows

            BoxLabelText &= "^XA" & vbCrLf
            BoxLabelText &= "^PR6,6^MCY^BY4,3,130" & vbCrLf

            BoxLabelText &= "^FO080,050 ^A0R,80,60^FD" & drLine("ProductName").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^FO030,050 ^A0R,60,40^FD" & drLine("Footer").ToString() & "^FS " & vbCrLf

            BoxLabelText &= "^FO275,050 ^GB0,750,3^FS" & vbCrLf

            BoxLabelText &= "^FO220,050 ^A0R,50,40^FDMID - " & CodeName.Trim() & "^FS"

            BoxLabelText &= "^FO150,050 ^A0R,80,60^FD" & drLine("GeneralInformation").ToString() & "^FS" & vbCrLf


            BoxLabelText &= "^FO450,050 ^GB170,750,100^FS" & vbCrLf
            BoxLabelText &= "^FO425,050^A0R,180,160 ^FR ^FD" & drLine("Header").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO360,440^A0R,30,40 ^FR ^FD" & drLine("InformationOFConsecutiveNumber").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO280,350 ^BCR,,Y,N,N,N^FD" & drLine("PurchaseOrderBoxId").ToString() & "^FS" & vbCrLf

            ' Solid 155×190 box (thickness 100); RackNumber is drawn over it with ^FR, so it
            ' prints reversed.
            BoxLabelText &= "^FO285,050 ^GB155,190,100^FS" & vbCrLf
            BoxLabelText &= "^FO255,075^A0R,170,145 ^FR ^FD" & drLine("RackNumber").ToString() & "^FS" & vbCrLf
            BoxLabelText &= "^FO265,250^A0R,80,40^FR^FD" & drLine("AWBNumber").ToString() & drLine("ShortAWBNumber").ToString() & "^FS" & vbCrLf

            BoxLabelText &= "^XZ" & vbCrLf
        Next

        Return BoxLabelText

    End Function
    ''' <summary>
    ''' Returns the trimmed code of the vendor's 'MID' code type, taking the first row if several
    ''' match, or an empty string when none is found.
    ''' </summary>
    Public Function GetVendorStandarCodeName(ByVal VendorId As Integer) As String


        Dim dtVendors As DataTable

        Dim sSQL As String

        Dim CodeName As String = ""

        ' LTRIM drops leading spaces from the type code, and SQL Server's = comparison ignores
        ' trailing spaces, so ' MID ' still matches.
        sSQL = "SELECT tblVendorCodes.Code AS CodeName, tblCodeTypes.Code FROM tblVendorCodes INNER JOIN tblCodeTypes ON tblVendorCodes.CodeTypeId = tblCodeTypes.CodeTypeId WHERE VendorId = " & VendorId.ToString() & " AND LTRIM(tblCodeTypes.Code) = 'MID'"

        Try
            dtVendors = MyBase.GetDataTable(sSQL)
            If Not dtVendors Is Nothing AndAlso dtVendors.Rows.Count > 0 Then
                CodeName = dtVendors.Rows(0)("CodeName").ToString().Trim()
            End If
        Catch ex As Exception
            CodeName = ""
        End Try
        Return CodeName

    End Function
    ''' <summary>
    ''' All deletions share one transaction: an empty list commits nothing and returns True, and any
    ''' failure rolls back every deletion made so far and returns False.
    ''' </summary>
    Public Function DeleteProductPurchaseStandingOrders(ByVal PurchaseStandingOrderLineIds As List(Of Integer)) As Boolean

        Dim dbConn As SqlClient.SqlConnection
        Dim dbCmd As SqlCommand
        Dim dbTran As SqlTransaction
        Dim sSQL As String

        dbConn = New SqlClient.SqlConnection(ConnString)
        dbCmd = New SqlCommand

        Try
            dbConn.Open()
            dbTran = dbConn.BeginTransaction
            dbCmd.Connection = dbConn
            dbCmd.CommandType = CommandType.Text
            dbCmd.Transaction = dbTran

            '//***    DETALLE DE LA ORDEN

            For Each PurchaseStandingOrderLineId As Integer In PurchaseStandingOrderLineIds

                ' For each id the per-day rows of the line are removed first, then the line row
                ' itself.
                sSQL = " DELETE FROM tblProductPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLineId.ToString()
                dbCmd.CommandText = sSQL
                dbCmd.ExecuteNonQuery()
                sSQL = " DELETE FROM tblProductPurchaseStandingOrderLines WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLineId.ToString()
                dbCmd.CommandText = sSQL
                dbCmd.ExecuteNonQuery()

            Next

            dbTran.Commit()
            DeleteProductPurchaseStandingOrders = True

        Catch ex As Exception
            ' If Open or BeginTransaction threw, dbTran is still Nothing and there is nothing to
            ' roll back.
            If dbTran IsNot Nothing Then dbTran.Rollback()
            DeleteProductPurchaseStandingOrders = False
        Finally
            dbConn.Close()
            dbConn.Dispose()
            dbCmd.Dispose()
            If dbTran IsNot Nothing Then dbTran.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Rows are ordered by PurchaseOrderId then POLineId ascending, so labels print in that order.
    ''' The type string must match one of the four values exactly; anything else, including an empty
    ''' string, gets the 4-3 layout.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLabelDocuments(ByVal FlowerOrderShipmentId As Integer, ByVal PurchaseOrderId As Integer, ByVal PDFBoxLabelType As String) As String


        Dim BoxLabelText As String
        Dim dtFlowerOrderShipmentLabelDocument As DataTable
        Dim OrderByField As String = "PurchaseOrderId,POLineId"
        Dim OrderByAD As String = "ASC"

        dtFlowerOrderShipmentLabelDocument = GetFlowerOrderShipmentLabelDocument(FlowerOrderShipmentId, PurchaseOrderId, OrderByField, OrderByAD)

        If PDFBoxLabelType = "PDFBoxLabelType3-2" Then
            BoxLabelText = GetBoxLabelType3_2(dtFlowerOrderShipmentLabelDocument)
        ElseIf PDFBoxLabelType = "PDFBoxLabelType4-2" Then
            BoxLabelText = GetBoxLabelType4_2(dtFlowerOrderShipmentLabelDocument)
        ElseIf PDFBoxLabelType = "PDFBoxLabelType4-3" Then
            BoxLabelText = GetBoxLabelType4_3(dtFlowerOrderShipmentLabelDocument)
        ElseIf PDFBoxLabelType = "PDFBoxLabelType4-5" Then
            BoxLabelText = GetBoxLabelType4_5(dtFlowerOrderShipmentLabelDocument)
        Else
            ' For example "PDFBoxLabelType5-1" prints with the 4-3 layout.
            BoxLabelText = GetBoxLabelType4_3(dtFlowerOrderShipmentLabelDocument)
        End If


        Return BoxLabelText

    End Function
    ''' <summary>
    ''' Stamps DateLabelsPrinted on the shipment lines of one purchase order. The lines are read
    ''' before the transaction opens; an error is rolled back but not raised, so the caller gets no
    ''' sign of failure.
    ''' </summary>
    Public Sub UpdateDateLabelsPrinted(ByVal FlowerOrderShipmentId As Integer, ByVal PurchaseOrderId As Integer)

        Dim dbConn As SqlClient.SqlConnection
        Dim dbCmd As SqlCommand
        Dim dbTran As SqlTransaction
        Dim sSQL As String
        Dim FlowerOrderShipmentLineId As Integer
        Dim POLineId As Integer

        Dim dtFlowerOrderShipmentLines As New DataTable


        dtFlowerOrderShipmentLines = GetFlowerOrderShipmentLinesByPO(FlowerOrderShipmentId, PurchaseOrderId, "PurchaseOrderId", "ASC")

        dbConn = New SqlClient.SqlConnection(ConnString)
        dbCmd = New SqlCommand

        Try
            dbConn.Open()
            dbTran = dbConn.BeginTransaction
            dbCmd.Connection = dbConn
            dbCmd.CommandType = CommandType.Text
            dbCmd.Transaction = dbTran

            '//***    DETALLE DE LA ORDEN
            For Each drFlowerOrderShipmentLine As DataRow In dtFlowerOrderShipmentLines.Rows

                ' The parameter is overwritten with each row's own value, so each WHERE clause
                ' uses the shipment id stored on that line.
                FlowerOrderShipmentId = drFlowerOrderShipmentLine("FlowerOrderShipmentId")
                FlowerOrderShipmentLineId = drFlowerOrderShipmentLine("FlowerOrderShipmentLineId")
                POLineId = drFlowerOrderShipmentLine("POLineId")

                sSQL = " UPDATE tblFlowerOrderShipmentLines SET  DateLabelsPrinted = GETDATE()"
                sSQL &= " WHERE FlowerOrderShipmentLineId = " & FlowerOrderShipmentLineId.ToString() & " AND FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & " AND POLineId = " & POLineId.ToString()
                ' Only lines never stamped are updated, so printing the labels again keeps the
                ' first print date.
                sSQL &= " AND DateLabelsPrinted IS NULL "
                dbCmd.CommandText = sSQL
                dbCmd.ExecuteNonQuery()

            Next

            dbTran.Commit()


        Catch ex As Exception
            If dbTran IsNot Nothing Then dbTran.Rollback()

        Finally
            dbConn.Close()
            dbConn.Dispose()
            dbCmd.Dispose()
            If dbTran IsNot Nothing Then dbTran.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Voids an order in one transaction: it stamps the void date and user, sets Boxes to 0 on
    ''' every line of the order and writes a change-log row. It returns True on commit, or False
    ''' after a rollback.
    ''' </summary>
    Public Function CancelFlowerOrder(FlowerOrderId As Integer, UserName As String) As Boolean

        Dim dbConn As SqlClient.SqlConnection
        Dim dbCmd As SqlCommand
        Dim dbTran As SqlTransaction
        Dim sSQL As String

        dbConn = New SqlClient.SqlConnection(ConnString)
        dbCmd = New SqlCommand

        Try
            dbConn.Open()
            dbTran = dbConn.BeginTransaction
            dbCmd.Connection = dbConn
            dbCmd.CommandType = CommandType.Text
            dbCmd.Transaction = dbTran

            '//***    DETALLE DE LA ORDEN

            sSQL = " UPDATE tblFlowerOrders SET DateVoided = GETDATE(), VoidedBy = @VoidedBy WHERE FlowerOrderId = " & FlowerOrderId.ToString()
            dbCmd.CommandText = sSQL
            ' VoidedBy stores the trimmed user name, while the log row below is built from
            ' UserName as passed.
            dbCmd.Parameters.AddWithValue("@VoidedBy", UserName.Trim())
            dbCmd.ExecuteNonQuery()
            ' Cleared so later statements on the shared command carry no leftover @VoidedBy
            ' parameter.
            dbCmd.Parameters.Clear()

            sSQL = " UPDATE tblFlowerOrderLines SET Boxes = 0 WHERE FlowerOrderId = " & FlowerOrderId.ToString()
            dbCmd.CommandText = sSQL
            dbCmd.ExecuteNonQuery()


            ' Values map in column order: FlowerOrderId, ChangedBy = UserName, FieldName =
            ' 'Voided', OldValue = NULL, NewValue = 'Void', Product = NULL, LogDate = GETDATE().
            sSQL = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
            sSQL &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("

            sSQL += FormatSQLString(FlowerOrderId) + ","
            sSQL += FormatSQLString(UserName) + ","
            sSQL &= "'Voided'," & "NULL,"
            sSQL &= "'Void'," & "NULL,"
            sSQL &= "GETDATE()"
            sSQL &= ")"

            dbCmd.CommandText = sSQL
            dbCmd.ExecuteNonQuery()


            dbTran.Commit()
            CancelFlowerOrder = True

        Catch ex As Exception
            If dbTran IsNot Nothing Then dbTran.Rollback()
            CancelFlowerOrder = False
        Finally
            dbConn.Close()
            dbConn.Dispose()
            dbCmd.Dispose()
            If dbTran IsNot Nothing Then dbTran.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets InvoiceNumber on every flower order with the given poid and logs the old and new
    ''' numbers. Unlike the other write methods, it rethrows after rolling back, so the caller sees
    ''' the failure.
    ''' </summary>
    Public Sub UpdateInvoiceProduct(ByVal POId As String, ByVal NewInvoiceNumber As String, ByVal OldInvoiceNumber As String, ByVal UserFullName As String)

        Dim dbConn As SqlClient.SqlConnection
        Dim dbCmd As SqlCommand
        Dim dbTran As SqlTransaction
        Dim sSQL As String

        dbConn = New SqlClient.SqlConnection(ConnString)
        dbCmd = New SqlCommand

        Try
            dbConn.Open()
            dbTran = dbConn.BeginTransaction
            dbCmd.Connection = dbConn
            dbCmd.CommandType = CommandType.Text
            dbCmd.Transaction = dbTran

            sSQL = "UPDATE tblFlowerOrders SET "
            sSQL += "InvoiceNumber= " + FormatSQLString(NewInvoiceNumber)
            ' Convert.ToInt32 throws for a non-numeric POId such as "A12"; that happens inside the
            ' Try, so the transaction is rolled back and the exception reaches the caller.
            sSQL += " WHERE poid = " + FormatSQLString(Convert.ToInt32(POId))


            dbCmd.CommandText = sSQL
            dbCmd.ExecuteNonQuery()

            'Insert det log table FlowerOrderAndChanges
            Dim FlowerOrderId As Integer = GetFlowerOrderId(POId)

            ' Log values map as FlowerOrderId, ChangedBy = UserFullName, FieldName =
            ' 'InvoiceNumber', OldValue = OldInvoiceNumber as supplied by the caller, NewValue =
            ' NewInvoiceNumber, Product = NULL, LogDate = GETDATE().
            sSQL = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
            sSQL &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("

            sSQL += FormatSQLString(Convert.ToInt32(FlowerOrderId)) + ","
            sSQL += FormatSQLString(UserFullName) + ","
            sSQL &= "'InvoiceNumber',"

            sSQL += FormatSQLString(OldInvoiceNumber) + ","
            sSQL += FormatSQLString(NewInvoiceNumber) + ","

            'PRODUCT
            sSQL &= "NULL,"

            sSQL &= "GETDATE()"
            sSQL &= ")"

            dbCmd.CommandText = sSQL
            dbCmd.ExecuteNonQuery()

            dbTran.Commit()


        Catch ex As Exception
            If dbTran IsNot Nothing Then dbTran.Rollback()
            Throw ex

        Finally
            dbConn.Close()
            dbCmd.Dispose()
            dbConn.Dispose()
            If dbTran IsNot Nothing Then dbTran.Dispose()

        End Try

    End Sub


End Class

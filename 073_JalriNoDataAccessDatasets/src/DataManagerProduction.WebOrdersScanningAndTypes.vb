' Production data access in this part of the class runs stored procedures and inline SQL against
' ConnectionString and returns the results as booleans, scalars, DataTables or DataSets. It also
' builds printable label scripts by filling placeholders in a template, and it computes GS1-style
' barcode strings with a Mod-10 check digit. Methods share no fields of their own: each opens and
' closes its own connection, or hands the SQL to inherited helpers such as GetDataTable, GetScalar
' and GetDataTableInStoredProcedure. The shipping-label path chains three calls:
' GetShippingLabelPrinterModelScripts fetches the template, GetLabelOfInventoryTransferLines fills
' it, and GetInventoryTransferLines supplies the rows.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlError
Imports System.Drawing
Imports System.Linq

Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Enums
Imports GalviNor.Core
Imports GalviNor.Core.BusinessEntities
Imports GalviNor.Core.Services
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.BusinessEntities
Imports Newtonsoft.Json

Imports System.Xml
Imports GalviNor.Azure.EventGridV4
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess.DataManagers
Imports JalriNo.SupplyChain.DataAccess

#End Region

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

#Region "Collection Point"


    ''' <summary>
    ''' Passes the business units string and the group id to SaveProductionGroupBusinessUnits. It
    ''' returns True whenever the call completes and never returns False. On failure the caller gets
    ''' a plain Exception that carries only the original message, so the original exception type and
    ''' stack trace are lost.
    ''' </summary>
    Public Function SaveProductionGroupBusinessUnits(BusinessUnits As String, ProductionGroupId As Integer) As Boolean
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLComm As New SqlCommand
        Try
            SQLComm.Connection = SQLConn
            SQLComm.CommandType = CommandType.StoredProcedure
            SQLComm.CommandText = "SaveProductionGroupBusinessUnits"
            SQLComm.Parameters.AddWithValue("@BusinessUnits", BusinessUnits)
            SQLComm.Parameters.AddWithValue("@ProductionGroupId", ProductionGroupId)

            ' The connection is created closed, so this opens it on each call; the Finally block
            ' closes it whether or not the procedure failed.
            If (SQLComm.Connection.State = ConnectionState.Closed) Then SQLComm.Connection.Open()
            SQLComm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If (SQLComm.Connection.State = ConnectionState.Open) Then SQLComm.Connection.Close()
        End Try
    End Function


#End Region

#Region "Production Order Web"

    ''' <summary>
    ''' Runs RefreshUPCLabelPropertyValuesByOrderLineId inside its own transaction and reports the
    ''' outcome instead of throwing. The result is (True, empty) after a commit, or (False, the
    ''' error message) after a rollback.
    ''' </summary>
    Public Function RefreshUPCLabelPropertyValuesFromXmlByOrderLineId(orderLineId As Integer, Xml As String) As KeyValuePair(Of Boolean, String)
        Dim sqlConn As New SqlConnection(ConnectionString)
        Dim sqlComm As New SqlCommand()
        Dim sqTran As SqlTransaction

        Try
            ' The connection must be open before BeginTransaction. If Open itself fails, sqTran is
            ' still Nothing, and the Catch and Finally blocks skip rollback and disposal.
            sqlConn.Open()
            sqTran = sqlConn.BeginTransaction()
            sqlComm.Connection = sqlConn
            sqlComm.Transaction = sqTran
            sqlComm.CommandTimeout = 100
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandText = "RefreshUPCLabelPropertyValuesByOrderLineId"

            sqlComm.Parameters.AddWithValue("@OrderLineId", orderLineId)
            sqlComm.Parameters.AddWithValue("@XML", Xml)
            ' Any scalar the procedure returns is discarded; only success or failure matters to
            ' the caller.
            sqlComm.ExecuteScalar()
            sqTran.Commit()
            Return New KeyValuePair(Of Boolean, String)(True, String.Empty)
        Catch ex As Exception
            If sqTran IsNot Nothing Then sqTran.Rollback()
            Return New KeyValuePair(Of Boolean, String)(False, ex.Message)
        Finally
            sqlConn.Close()
            If sqTran IsNot Nothing Then sqTran.Dispose()
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the EXEC text from the integer boxId, which formats as digits only, so no quoting is
    ''' involved. A non-empty script is appended to the caller's ByRef scriptText rather than
    ''' replacing it, and the method returns True. An empty result leaves scriptText unchanged and
    ''' returns False.
    ''' </summary>
    Public Function GetAndValidateFloralRequestScript(boxId As Integer, ByRef scriptText As String) As Boolean
        Dim isValid As Object = False
        Dim floralRequestScript As Object = String.Empty
        floralRequestScript = GetScalar(String.Format("EXEC GetFloralRequestScript {0}", boxId.ToString())).ToString()
        If (Not String.IsNullOrEmpty(floralRequestScript)) Then
            scriptText += floralRequestScript
            isValid = True
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' Retrieve DataTable with Sotage Zones and Area Asigned
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllZonesAndAreas() As DataTable

        ' The LEFT JOINs keep zones that have no areas and areas that have no definitions; those
        ' rows carry NULL in the joined columns. CapicityPerRow multiplies Columns by Levels, so 4
        ' columns and 5 levels give 20, and it is NULL when no definition row exists.
        Dim query As String = "	SELECT tblStorageZones.ZoneId, tblStorageZones.Name As StorageName, tblStorageZones.IsPackingZone, tblStorageZoneAreaDefinition.StorageZoneAreaId ,
	LTRIM(tblStorageZoneAreas.Name) As Area,LTRIM(tblStorageZoneAreas.Rows) As Rows,tblStorageZoneAreaDefinition.Id AS StorageZoneAreaDefinitionId ,SequenceNumber,Columns,Levels 
    ,(Columns*Levels ) AS CapicityPerRow
	FROM  tblStorageZones
	LEFT JOIN tblStorageZoneAreas ON tblStorageZones.ZoneId = tblStorageZoneAreas.ZoneId
	LEFT JOIN tblStorageZoneAreaDefinition ON  tblStorageZoneAreas.ZoneAreaId = tblStorageZoneAreaDefinition.StorageZoneAreaId "

        Return GetDataTable(query)
    End Function

    ''' <summary>
    ''' Get Production Orders for KS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetKometSalesCompatibleProductionOrdersData(dtProductionOrdersInfo As DataTable) As DataSet
        ' GetProductionOrders receives the DataTable as a table-valued parameter and must return
        ' at least two result sets. The first two are renamed so callers can find them by name;
        ' with fewer than two, Tables(1) throws.
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLComm As New SqlCommand
        Dim params As New List(Of KeyValuePair(Of String, String))
        Dim SqlDa As SqlDataAdapter
        Dim DSResult As New DataSet

        Try
            SQLComm.Connection = SQLConn
            SQLComm.CommandType = CommandType.StoredProcedure
            SQLComm.CommandText = "GetProductionOrders"
            SQLComm.Parameters.AddWithValue("@ProductionOrderInfo", dtProductionOrdersInfo)

            If (SQLComm.Connection.State = ConnectionState.Closed) Then SQLComm.Connection.Open()

            SqlDa = New SqlDataAdapter(SQLComm)
            SqlDa.Fill(DSResult)
            DSResult.Tables(0).TableName = "ProductionOrdersInfo"
            DSResult.Tables(1).TableName = "LinesProductionOrdersInfo"
        Catch ex As Exception
            ' The caller receives a new Exception with only the message; the original type and
            ' stack are not kept.
            Throw New Exception(ex.Message)
        Finally
            If (SQLComm.Connection.State = ConnectionState.Open) Then SQLComm.Connection.Close()
            If SqlDa IsNot Nothing Then SqlDa.Dispose()
        End Try

        Return DSResult
    End Function

    ''' <summary>
    ''' Calls GetProductionOrdersWF with the same table-valued parameter as
    ''' GetKometSalesCompatibleProductionOrdersData, but keeps only the first result set. It returns
    ''' that set under the name ProductionOrdersInfo.
    ''' </summary>
    Public Function GetProductionOrdersWF(dtProductionOrdersInfo As DataTable) As DataTable
        Dim SentCostcoAsns As Boolean = False
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLComm As New SqlCommand
        Dim Params As New List(Of KeyValuePair(Of String, String))
        Dim SqlDa As SqlDataAdapter
        Dim DSResult As New DataSet

        Try
            SQLComm.Connection = SQLConn
            SQLComm.CommandType = CommandType.StoredProcedure
            SQLComm.CommandText = "GetProductionOrdersWF"
            SQLComm.Parameters.AddWithValue("@ProductionOrderInfo", dtProductionOrdersInfo)

            If (SQLComm.Connection.State = ConnectionState.Closed) Then SQLComm.Connection.Open()

            SqlDa = New SqlDataAdapter(SQLComm)
            SqlDa.Fill(DSResult)
            DSResult.Tables(0).TableName = "ProductionOrdersInfo"
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If (SQLComm.Connection.State = ConnectionState.Open) Then SQLComm.Connection.Close()
            If SqlDa IsNot Nothing Then SqlDa.Dispose()
        End Try

        Return DSResult.Tables(0)
    End Function

#End Region

#Region "MRP"

    Public Function GetDataUpcMRP(LineId As Integer) As DataTable
        Dim result As DataTable
        Dim sp As String = "MRPGetUpcProperities"

        result = GetDataTableInStoredProcedure(sp, New SqlParameter() {New SqlParameter("@lineId", LineId) _
                                                                   })

        Return result

    End Function

#End Region

#Region "Scanning"

    ''' <summary>
    ''' get gtin extesion digit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetGTINExtensionDigit(boxCode As String) As String
        ' ISNULL makes SQL return '00' when a matching box has no extension digit. A null boxCode
        ' is sent as an empty string so the parameter always has a value.
        Dim query = "SELECT ISNULL(GTINExtensionDigit, '00') AS GTINExtensionDigit FROM tblBoxes WHERE BoxCode = @BoxCode"
        Dim GTIN As Object
        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand(query, sqlConn)
                sqlComm.Parameters.AddWithValue("@BoxCode", If(boxCode, String.Empty))
                sqlConn.Open()
                GTIN = sqlComm.ExecuteScalar()
            End Using
        End Using
        Return If(IsDBNull(GTIN) Or Not IsNothing(GTIN), GTIN.ToString(), "00")
    End Function
    Public Function CreateLabelOfInventoryTransferLines(TransferLines As Object) As DataTable
        Dim result As DataTable
        Dim json As String = JsonConvert.SerializeObject(TransferLines)
        Dim spName As String = "CreateLabelOfInventoryTransferLines"

        result = GetDataTableInStoredProcedure(spName, New SqlParameter() {New SqlParameter("@jsonLines", json) _
                                                                   })

        Return result
    End Function
    ''' <summary>
    ''' Reads the label template from GetShippingLabelPrinterModelScripts, which takes no
    ''' parameters, and fills it through GetLabelOfInventoryTransferLines. An empty template yields
    ''' an empty result.
    ''' </summary>
    Public Function GetShippingLabelPrinterModelScripts(TransferLines As List(Of Integer)) As String
        Dim scripts As String = ""
        Dim scripShippingLabel As String = ""
        Dim json As String = JsonConvert.SerializeObject(TransferLines)
        Using sqlconn As New SqlConnection(ConnectionString)
            Using sqlcomm As New SqlCommand("GetShippingLabelPrinterModelScripts", sqlconn)
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Connection.Open()
                ' A NULL or missing scalar leaves scripShippingLabel as Nothing. VB compares
                ' Nothing as equal to "", so that case also skips filling.
                scripShippingLabel = sqlcomm.ExecuteScalar
                If scripShippingLabel <> "" Then
                    scripts = GetLabelOfInventoryTransferLines(TransferLines, scripShippingLabel)
                End If
            End Using
        End Using
        Return scripts
    End Function
    ''' <summary>
    ''' Fills a two-label template, with placeholders suffixed 1 and 2, from the transfer lines
    ''' taken in pairs. Each odd row (first, third, and so on) appends a fresh copy of Script and
    ''' fills its "1" placeholders. The following row fills the "2" placeholders of that same copy.
    ''' Replace acts on every occurrence, but earlier copies no longer contain the tags, so only the
    ''' newest copy changes.
    ''' </summary>
    Public Function GetLabelOfInventoryTransferLines(TransferLines As List(Of Integer), Script As String) As String
        Dim scripFinal As String = ""
        Dim rowScrip As Integer = 0
        Dim inventoryTransferLines As DataTable = GetInventoryTransferLines(TransferLines)

        ' rowScrip toggles between 0 and 1 to track which half of the current copy the row fills.
        ' With 3 rows, copy one gets rows 1 and 2, and copy two gets row 3 in its first half.
        For Each row As DataRow In inventoryTransferLines.Rows
            If rowScrip = 0 Then

                rowScrip = 1
                scripFinal = scripFinal + Script
                scripFinal = scripFinal.Replace("<CompanyCode1>", row("CompanyCode"))
                ' Formats use zero padding. A BoxId of 1234 becomes 0000001234, an ItemLine of 5
                ' becomes 05, and BoxItem 3 of Boxes 12 becomes 0003/0012.
                scripFinal = scripFinal.Replace("<BoxId1>", Format(row("BoxId"), "#0000000000"))
                scripFinal = scripFinal.Replace("<Customer1>", row("DestinationLocation"))
                scripFinal = scripFinal.Replace("<BoxCode1>", row("BoxCode"))
                scripFinal = scripFinal.Replace("<UnitsPerBox1>", row("TotalStems"))
                scripFinal = scripFinal.Replace("<Item1>", Format(row("ItemLine"), "#00"))
                scripFinal = scripFinal.Replace("<RangeBox1>", Format(row("BoxItem"), "#0000") & "/" & Format(row("Boxes"), "#0000"))
                scripFinal = scripFinal.Replace("<ProductCode1>", row("ProductCode"))
                ' Product name, PO number and description are always blanked, so these template
                ' fields print empty.
                scripFinal = scripFinal.Replace("<ProductName1>", "")
                scripFinal = scripFinal.Replace("<PONumber1>", "")
                scripFinal = scripFinal.Replace("<Description1>", "")
            Else

                rowScrip = 0

                scripFinal = scripFinal.Replace("<CompanyCode2>", row("CompanyCode"))
                scripFinal = scripFinal.Replace("<BoxId2>", Format(row("BoxId"), "#0000000000"))
                scripFinal = scripFinal.Replace("<Customer2>", row("DestinationLocation"))
                scripFinal = scripFinal.Replace("<BoxCode2>", row("BoxCode"))
                scripFinal = scripFinal.Replace("<UnitsPerBox2>", row("TotalStems"))
                scripFinal = scripFinal.Replace("<Item2>", Format(row("ItemLine"), "#00"))
                scripFinal = scripFinal.Replace("<RangeBox2>", Format(row("BoxItem"), "#0000") & "/" & Format(row("Boxes"), "#0000"))
                scripFinal = scripFinal.Replace("<ProductCode2>", row("ProductCode"))
                scripFinal = scripFinal.Replace("<ProductName2>", "")
                scripFinal = scripFinal.Replace("<PONumber2>", "")
                scripFinal = scripFinal.Replace("<Description2>", "")
            End If
        Next

        ' The "2" tags remain only when the row count is odd, which leaves the last copy
        ' half-filled. The script is cut at the start of that second-label block and closed with
        ' ^XZ, so only the filled label prints. For example, 3 rows print as two copies with the
        ' second truncated after row 3's label.
        If scripFinal.Contains("<CompanyCode2>") Then
            Dim Pos As Integer
            Pos = InStr(1, scripFinal, "^PR2 ^FO440,17^ASN,35,31^CI13^FR^FD<CompanyCode2>^FS")
            scripFinal = Mid(scripFinal, 1, Pos - 1)
            scripFinal = scripFinal + "^XZ"
        End If

        Return scripFinal
    End Function
    ''' <summary>
    ''' Sends the line ids as a JSON array, such as [5,9], to GetLabelOfInventoryTransferLines. Each
    ''' returned row must carry the columns read while filling the label template.
    ''' </summary>
    Public Function GetInventoryTransferLines(TransferLines As List(Of Integer)) As DataTable
        Dim result As DataTable
        Dim json As String = JsonConvert.SerializeObject(TransferLines)
        Dim spName As String = "GetLabelOfInventoryTransferLines"

        result = GetDataTableInStoredProcedure(spName, New SqlParameter() {New SqlParameter("@jsonLines", json) _
                                                                   })

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Gathers everything a box label prints, from UPC data and addresses to work-order and GS1
    ''' fields. Being a Structure, it is copied on assignment, so a changed copy does not affect the
    ''' original.
    ''' </summary>
    Public Structure BoxLabeInfo
        Public UPC As UPCLabelInfo
        Public Customer As DataManagerProducts.DBObject
        Public Carrier As DataManagerProducts.DBObject
        Public ShippingAddress As DataManagerCompanies.Address
        Public CompanyAddress As DataManagerCompanies.Address
        Public OrderId As Integer
        Public PONumber As String
        Public BoxId As Integer
        Public BoxCode As String
        Public Pack As Integer
        Public OrderBoxes As Integer
        Public LineBoxes As Integer
        Public Employee As String
        Public SlotNumber As String
        Public ProductName As String
        Public DueDate As Date
        Public VendorCode As String
        Public ShipMethodCode As String
        Public ExternalSequenceNumber As Integer
        Public OrderLineComments As String
        Public IntegrationCode As String
        Public SscNumber As String
        Public BoxesToProduce As Integer
        Public ProductionWorkOrderId As String
        Public WOEmployeeId As String
        Public WOEmployee As String
        Public WOEmployeeInitial As String
        Public GS1128 As String
        Public PONumberSubLine As String
        Public IntegrationCodeContainer As String
        Public WorkLine As String
        Public OrderSubComments As String
        Public ERPNo As String
        Public CompanyPrefix As String
    End Structure

    ''' <summary>
    ''' The fields mirror the Win32 DOC_INFO_1 layout of document name, output file and data type.
    ''' </summary>
    Private Structure DOC_INFO_1
        Public pDocName As String
        Public pOutputFile As String
        Public pDatatype As String
    End Structure

    ''' <summary>
    ''' Pairs a stem count with a code for a flower item.
    ''' </summary>
    Private Structure FlowersInformation
        Public Stems As Integer
        Public Code As String
    End Structure

    ''' <summary>
    ''' Pairs a quantity with a code for a hardgoods item.
    ''' </summary>
    Private Structure HardgoodsInformation
        Public Quantity As Integer
        Public Code As String
    End Structure

    ''' <summary>
    ''' The values are explicit, so reordering members does not change the stored integers.
    ''' </summary>
    Public Enum PaymentTypes As Integer
        PieceWork = 0
        Hourly = 1
    End Enum

    ''' <summary>
    ''' All is -1, outside the 0 to 2 range of the real assignment states.
    ''' </summary>
    Public Enum ProductionAssignationStatus As Integer
        All = -1
        PendingToAssign = 0
        PartiallyAssigned = 1
        TotallyAssigned = 2
    End Enum

    ''' <summary>
    ''' The values are explicit integers from 0 to 5, so inserting a member must not renumber the
    ''' existing ones.
    ''' </summary>
    Public Enum TaskTypes As Integer
        ChopAndDrop = 0
        HouseMade = 1
        Repack = 2
        Other = 3
        BoxInOut = 4
        VasesCD = 5
    End Enum

#Region "Orders To Print"

    ''' <summary>
    ''' Sends the printed orders as a table-valued parameter together with the user name to
    ''' SaveOrdersPrintedRecord, and runs it without reading any rows.
    ''' </summary>
    Public Function SaveOrdersPrintedRecord(dtProductionOrdersInfo As DataTable, PrintedBy As String)
        Dim res As Object
        Using SQLConn As New SqlConnection(ConnectionString)
            Using SQLComm As New SqlCommand("SaveOrdersPrintedRecord", SQLConn)
                SQLComm.CommandType = CommandType.StoredProcedure
                SQLComm.Parameters.AddWithValue("@ProductionOrderInfo", dtProductionOrdersInfo)
                SQLComm.Parameters.AddWithValue("@PrintedBy", PrintedBy)
                SQLComm.Connection.Open()
                SQLComm.ExecuteNonQuery()
            End Using
        End Using
        Return res
    End Function

#End Region

    ''' <summary>
    ''' Return Shipping Location by Product
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetShippingLocationByProduct(LineId As Integer) As String
        ' Returns the first column of the first row as a string. It returns an empty string when
        ' the procedure yields no rows.
        Dim Location As String = String.Empty
        Dim sqlSP As String = "GetShippingLocationByProduct"
        Dim resultShippingLocation As DataTable = GetDataTableInStoredProcedure(sqlSP, New SqlParameter() {New SqlParameter("@LineId", LineId) _
                          })

        Location = If(resultShippingLocation.Rows.Count > 0, System.Convert.ToString(resultShippingLocation.Rows(0)(0)), String.Empty)
        Return Location
    End Function


    ''' <summary>
    ''' Passes the orders as a JSON string with a 180-second timeout and returns the procedure's
    ''' first result set. Fill runs on a connection already opened by this method.
    ''' </summary>
    Public Function GetCentralProductionOrderInfo(JsonOrders As String) As DataTable
        Dim sqlDa As New SqlDataAdapter
        Dim dtOrderInfo As New DataTable

        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand("GetCentralProductionOrdersInfo", sqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandTimeout = 180
                sqlComm.Parameters.AddWithValue("@JsonOrders", JsonOrders)

                sqlConn.Open()
                sqlDa.SelectCommand = sqlComm
                sqlDa.Fill(dtOrderInfo)
            End Using
        End Using

        Return dtOrderInfo


    End Function

    ''' <summary>
    ''' Returns the first cell of the result for the line and ship date. If no row comes back it
    ''' returns 1, so the first label of a new line and date starts at 1.
    ''' </summary>
    Public Function GetLastSequenceLabel(LineId As Integer, ShipDate As String)
        Dim result As Integer
        Dim sqlDa As New SqlDataAdapter
        Dim dtResult As New DataTable

        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand("GetLastSequenceLabel", sqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandTimeout = 180
                sqlComm.Parameters.AddWithValue("@LineId", LineId)
                sqlComm.Parameters.AddWithValue("@ShipDate", ShipDate)

                sqlConn.Open()
                sqlDa.SelectCommand = sqlComm
                sqlDa.Fill(dtResult)
            End Using
        End Using

        result = If(dtResult.Rows.Count > 0, dtResult(0)(0), 1)
        Return result
    End Function

    ''' <summary>
    ''' Records which sequence number was printed for a box on a line and ship date. The procedure
    ''' is run through Fill, and any rows it returns are discarded.
    ''' </summary>
    Public Function SaveLogPrintShippingLabel(LineId As Integer, ShipDate As String, BoxId As Integer, LastSequence As Integer)
        Dim sqlDa As New SqlDataAdapter
        Dim dtResult As New DataTable

        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand("SaveLogShippingLabel", sqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandTimeout = 180
                sqlComm.Parameters.AddWithValue("@LineId", LineId)
                sqlComm.Parameters.AddWithValue("@Sequence", LastSequence)
                sqlComm.Parameters.AddWithValue("@BoxId", BoxId)
                sqlComm.Parameters.AddWithValue("@ShipDate", ShipDate)

                sqlConn.Open()
                sqlDa.SelectCommand = sqlComm
                sqlDa.Fill(dtResult)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the stored sequence for a box as an Integer, or 0 when the box has no logged
    ''' sequence.
    ''' </summary>
    Public Function GetSequenceByBoxId(BoxId As Integer)
        Dim sqlDa As New SqlDataAdapter
        Dim dtResult As New DataTable

        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand("GetSequenceByBoxId", sqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandTimeout = 180
                sqlComm.Parameters.AddWithValue("@BoxId", BoxId)

                sqlConn.Open()
                sqlDa.SelectCommand = sqlComm
                sqlDa.Fill(dtResult)
            End Using
        End Using

        If (dtResult.Rows.Count > 0) Then
            Return CInt(dtResult(0)(0))
        Else
            Return 0
        End If

    End Function

#Region "Margin"

    Public Function GetProductCostingGroupByComboId(comboId As Integer) As DataTable
        Dim sqlDa As New SqlDataAdapter
        Dim dtResult As New DataTable

        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand("[MarginOperation].[GetProductCostingGroupByComboIds]", sqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandTimeout = 180
                sqlComm.Parameters.AddWithValue("@ComboIds", comboId.ToString())

                sqlConn.Open()
                sqlDa.SelectCommand = sqlComm
                sqlDa.Fill(dtResult)
            End Using
        End Using

        Return dtResult
    End Function

    ''' <summary>
    ''' Joins the GUIDs into one comma-separated string, such as "guidA,guidB". An empty list sends
    ''' an empty string.
    ''' </summary>
    Public Function GetHardgoodCostingGroupByIdentifiers(HardgoodsIdentifiers As List(Of Guid)) As DataTable
        Dim sqlDa As New SqlDataAdapter
        Dim dtResult As New DataTable

        Using sqlConn As New SqlConnection(ConnectionString)
            Using sqlComm As New SqlCommand("[MarginOperation].[GetHardgoodCostingGroupByIdentifiers]", sqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.CommandTimeout = 180
                sqlComm.Parameters.AddWithValue("@HardgoodsIdentifiers", String.Join(",", HardgoodsIdentifiers))

                sqlConn.Open()
                sqlDa.SelectCommand = sqlComm
                sqlDa.Fill(dtResult)
            End Using
        End Using

        Return dtResult
    End Function

#End Region


    ''' <summary>
    ''' Concatenates the extension digit, company prefix and serial, then appends a Mod-10 check
    ''' digit. Weights 3,1,3,1 and so on apply from the leftmost digit. Only the first 17 digits are
    ''' weighted, and any non-digit character makes Integer.Parse throw.
    ''' </summary>
    Public Function GetBarCodeGS1(Serial As String, CompanyPrefix As String, ExtentionDigit As String, ApplicationIdentifier As String)
        Dim sum As Integer = 0
        Dim multipliers As Integer() = {3, 1, 3, 1, 3, 1, 3, 1, 3, 1, 3, 1, 3, 1, 3, 1, 3}
        Dim codeNumber As String = String.Format("{0}{1}{2}", ExtentionDigit, CompanyPrefix, Serial)
        Dim num, verificador As Integer
        For i As Integer = 0 To codeNumber.Length - 1
            Dim digit As Integer = Integer.Parse(codeNumber(i).ToString())
            If i < multipliers.Length Then
                sum += digit * multipliers(i)
            End If
        Next

        ' Rounds the sum up to the next multiple of 10 and takes the difference. For "123" the sum
        ' is 1×3 + 2×1 + 3×3 = 14, rounded up to 20, so the check digit is 6 and AI "(00)" yields
        ' "(00)1236". A sum of 20 gives a check digit of 0.
        num = ((sum + 9) \ 10) * 10
        verificador = num - sum

        Return String.Format("{0}{1}{2}", ApplicationIdentifier, codeNumber, verificador)
    End Function



    ''' <summary>
    ''' Holds the UPC number, price, name, pull date and comments printed on a UPC label, all as
    ''' strings.
    ''' </summary>
    Public Structure UPCLabelInfo
        Public UPCNumber, RetailPrice, ProductName, PullDate, UPCComments As String
    End Structure

    ''' <summary>
    ''' Builds a human-readable GS1-style string: (01), then the extension digit and the padded UPC,
    ''' then (15) with FormatDay, then (10) with Order.
    ''' </summary>
    Public Function GetNumberExtemsSC(GTINExtensionDigit As String, UPCNumber As String, ChecksumDigit As String, FormatDay As String, Order As String) As String
        Dim Script As String = String.Empty
        Dim Sscc As String = "(10)"
        ' The string ChecksumDigit is compared numerically with -1. Otherwise the first 11 trimmed
        ' UPC characters are padded to 11 digits and the supplied check digit is added. For
        ' example, extension "0", UPC "4567890123" and check digit "5" give
        ' "(01)0045678901235(15)".
        If ChecksumDigit <> -1 Then
            Script = "(01)" & GTINExtensionDigit & Format(System.Convert.ToDouble(Left(UPCNumber.Trim, 11)), "#00000000000") + ChecksumDigit.ToString + "(15)"
        Else
            ' With -1 the whole trimmed UPC is padded to 12 digits and no digit is added. For
            ' example, "123456789012" with extension "0" gives "(01)0123456789012(15)".
            Script = "(01)" & GTINExtensionDigit & Format(System.Convert.ToDouble(UPCNumber.Trim), "#000000000000") + "(15)"
        End If
        Script = Script + FormatDay + Sscc + Order
        Return Script
    End Function

End Class

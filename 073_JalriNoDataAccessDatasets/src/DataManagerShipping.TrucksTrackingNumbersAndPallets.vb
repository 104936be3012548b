' Provides SQL Server data access for shipping: truck records, box and tracking-number lookups,
' pallet and box moves, order locations, and shipping or label reports. Each method opens its own
' SqlConnection from the inherited ConnectionString, runs one command, a batch or a short
' transaction, and closes the connection in Finally or through Using, so no connection state is
' shared between calls. SaveTrackingNumberAndBoxId writes the rows in tblBoxesTrackingNumbers.
' IsTrackingNumberScanned, GetBoxIdByTrackingNumberScanned and GetOrderSubLinesInfo read those
' rows back. Error handling differs by method: the truck methods return False, the scalar lookups
' return "" or -1, and the rest rethrow.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess.Datasets.DataManagerCommon

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon


#Region "Truck"

    ''' <summary>
    ''' Inserts by column position with no column list, so the six values must match the table's
    ''' column order: TruckId, CompanyId, Name, Capacity, Comments, CarrierId. Returns False on any
    ''' failure, including a duplicate key or a Nothing Name, because Name.Trim throws.
    ''' </summary>
    Public Function InsertTruck(TruckId As Integer, CompanyId As Integer, Name As String, Capacity As Integer, Comments As String, CarrierId As Integer?) As Boolean

        Dim cn = New SqlConnection(ConnectionString)
        Dim cmd = New SqlCommand()
        Dim sql As String = ""

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql += "INSERT INTO tblTrucks"

            sql += " values(" & TruckId.ToString & "," & CompanyId.ToString() + ", @Name," & Capacity.ToString & ","
            cmd.Parameters.AddWithValue("@Name", Name.Trim())

            ' In VB, Nothing compares equal to "", so an empty or Nothing Comments stores SQL NULL
            ' rather than an empty string.
            If Comments <> "" Then
                sql = sql + "@Comments,"
                cmd.Parameters.AddWithValue("@Comments", Comments.Trim)
            Else
                sql += "NULL,"
            End If

            ' CarrierId closes the VALUES list, so each branch appends the final ")".
            If CarrierId.HasValue Then
                sql = sql + CarrierId.ToString + ")"
            Else
                sql += "NULL)"
            End If

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True even when no row matched, because the affected-row count is not checked. The
    ''' same holds for the other delete methods.
    ''' </summary>
    Public Function DeleteTruckById(TruckId As Integer) As Boolean

        Dim cn = New SqlConnection(ConnectionString)
        Dim cmd = New SqlCommand()
        Dim sql As String = ""

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql += "DELETE FROM tblTrucks WHERE TruckId = " & TruckId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The return type is not declared, so the result is an Object holding a Boolean.
    ''' </summary>
    Public Function DeleteTruckByName(Name As String)

        Dim cn = New SqlConnection(ConnectionString)
        Dim cmd = New SqlCommand()
        Dim sql As String = ""

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            ' LIKE treats % and _ in Name as wildcards, so one call can delete many trucks. A
            ' Nothing Name is sent as "", which matches only empty names.
            sql += "DELETE FROM tblTrucks where Name LIKE @Name"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@Name", If(Name, ""))
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    Public Function DeleteTrucksByCarrierId(CarrierId As Integer)

        Dim cn = New SqlConnection(ConnectionString)
        Dim cmd = New SqlCommand()
        Dim sql As String = ""

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql += "DELETE FROM tblTrucks where CarrierId = " & CarrierId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    Public Function DeleteTrucksByCompany(CompanyId As Integer) As Boolean

        Dim cn = New SqlConnection(ConnectionString)
        Dim cmd = New SqlCommand()
        Dim sql As String = ""

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql += "DELETE FROM tblTrucks where CompanyId = " & CompanyId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates only the fields that are supplied. Null nullables and empty or Nothing strings are
    ''' left unchanged.
    ''' </summary>
    Public Function UpdateTruckById(TruckId As Integer, CompanyId As Integer?, Name As String, Capacity As Integer?, Comments As String, CarrierId As Integer?) As Boolean


        Dim cn = New SqlConnection(ConnectionString)
        Dim cmd = New SqlCommand()
        Dim sql As String = ""

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            sql += "UPDATE tblTrucks SET"

            ' Each supplied field appends "column = value,", and the trailing comma is removed
            ' below.
            If CompanyId.HasValue Then
                sql = sql & " CompanyId = " & CompanyId.ToString & ","
            End If

            If Name <> "" Then
                sql = sql & " Name = @Name,"
                cmd.Parameters.AddWithValue("@Name", Name.Trim)
            End If

            If Capacity.HasValue Then
                sql = sql & " Capacity = " & Capacity.ToString & ","
            End If

            If Comments <> "" Then
                sql = sql & " Comments = @Comments,"
                cmd.Parameters.AddWithValue("@Comments", Comments.Trim)
            End If

            If CarrierId.HasValue Then
                sql = sql & " CarrierId = " & CarrierId.ToString & ","
            End If

            ' Left drops the last character, the trailing comma. Example: Capacity 10 and TruckId
            ' 5 give "UPDATE tblTrucks SET Capacity = 10 WHERE TruckId = 5". When no field is
            ' supplied, the character removed is the T of SET, the statement fails, and the method
            ' returns False.
            sql = Left(sql, sql.Length - 1) & " WHERE TruckId = " & TruckId.ToString

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Obtiene las referencias y los clientes tomando los Grupos(BuyerCode), Las Ordenes(SalesProgram) y fecha.
    ''' </summary>
    ''' <param name="DateShipment">Fecha del shipment</param>
    ''' <param name="CompanyCode">Código de la compañía separado por (,)</param>
    Public Function GetTVShipmentGroupsAndClientsByDate(DateShipment As String, CompanyCode As String) As DataTable

        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim da As SqlDataAdapter = New SqlDataAdapter
        Dim dt As DataTable = New DataTable
        ' The connection is opened before the Try, so a failed Open propagates to the caller
        ' without entering the Finally cleanup.
        cn.Open()

        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text

                ' The LEFT JOIN keeps dispatch orders that have no return row, but cliente IS NOT
                ' NULL drops rows with no client. Results are ordered so rows with the same
                ' reference are adjacent.
                Dim sql As String = "SELECT referencia,cliente FROM SI_GS_ORDEN_DESPACHO LEFT JOIN SI_GS_DESPACHO_DEV ON SI_GS_ORDEN_DESPACHO.IdOrdenDespacho = SI_GS_DESPACHO_DEV.IdOrdenDespacho WHERE SI_GS_ORDEN_DESPACHO.FechaVuelo BETWEEN @DateFrom AND @DateTo AND dimemp = @CompanyCode AND cliente IS NOT NULL ORDER BY referencia,cliente"

                .CommandText = sql
                ' The shipment day string gets " 00:00" and " 23:59" appended, so BETWEEN covers
                ' that single calendar day. The caller must pass only a date in a format the
                ' server can parse.
                .Parameters.AddWithValue("@DateFrom", DateShipment & " 00:00")
                .Parameters.AddWithValue("@DateTo", DateShipment & " 23:59")
                .Parameters.AddWithValue("@CompanyCode", If(CompanyCode, ""))
                da.SelectCommand = cmd
                da.Fill(dt)
            End With
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            da.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Crea el checklist web por medio del procedure GetShipmentCheckList.
    ''' </summary>
    ''' <param name="UserId">Usuario que hizo las ordenes</param> 
    ''' <param name="DateShipment">Fecha del shipment</param>
    ''' <param name="OrderTypes">Tipos de ordenes</param>
    ''' <param name="Groups">Grupos o carriers</param>
    ''' <param name="Customers">Clientes</param>
    ''' <param name="IncludeSpecification">Incluir y determinar el orden de las especificaciones</param>
    Public Function GetTVShipmentCheckList(UserId As String, DateShipment As String, OrderTypes As String, Groups As String, Customers As String, IncludeSpecification As Integer) As DataSet

        ' Returns a DataSet rather than a DataTable, so each result set produced by the stored
        ' procedure lands in its own table.
        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim da As SqlDataAdapter = New SqlDataAdapter
        Dim ds As DataSet = New DataSet
        cn.Open()

        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.StoredProcedure
                .CommandText = "GetShipmentCheckList"
                .Parameters.AddWithValue("@UserId", UserId)
                .Parameters.AddWithValue("@ShipmentDate", DateShipment)
                .Parameters.AddWithValue("@ShipmentGroup", Groups)
                .Parameters.AddWithValue("@SalesProgram", OrderTypes)
                .Parameters.AddWithValue("@Customers", Customers)
                ' The integer is sent as its string form, and the server converts it to the
                ' procedure's parameter type.
                .Parameters.AddWithValue("@IncludeSpecifications", IncludeSpecification.ToString)

                da.SelectCommand = cmd
                da.Fill(ds)
            End With
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            da.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Obtiene el UserId mediante una compañía.
    ''' </summary>
    ''' <param name="CompanyCode">Compañía</param>
    Public Function GetTVUserIdByCompanyCode(CompanyCode As String) As String

        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        cn.Open()

        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                ' ExecuteScalar returns the first column of the first row. With no matching user
                ' it returns Nothing, ToString throws, and the Catch returns "". Any other error
                ' also gives "".
                Dim sql As String = "SELECT UserId FROM System.Users WHERE UserName = @CompanyCode"

                .CommandText = sql
                .Parameters.AddWithValue("@CompanyCode", If(CompanyCode, ""))
                Dim result = .ExecuteScalar().ToString
                Return result
            End With
        Catch ex As Exception
            Return ""
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Obtiene la lista de cajas por Orden
    ''' </summary>
    ''' <param name="OrderId">Orden a buscar las cajas, puede recibir multiples ordenes separado por coma</param>
    Public Function GetDestinationPackList(OrderId As String) As DataTable
        ' The order list is sent as one quoted string argument, with single quotes doubled.
        ' Example: 12,15 becomes EXEC GetDataDestinationIdPacking '12,15'. GetDataTable is
        ' inherited from DataManagerCommon.
        Dim sql As String = String.Format("EXEC GetDataDestinationIdPacking '{0}'", Replace(OrderId, "'", "''"))
        Dim dt As DataTable
        Try
            dt = GetDataTable(sql)
        Catch ex As Exception
            Throw ex
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Looks up the box for a tracking number through the order sub-line tables, only among
    ''' inventory rows with Status = -1. It returns -1 when nothing matches, because
    ''' Nothing.ToString throws and the Catch returns the initial value.
    ''' </summary>
    Public Function GetBoxIdByTrackingNumber(TrackingId As String) As Long

        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim BoxId As Long = -1
        cn.Open()
        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                Dim sql As String = "SELECT TOP 1 BoxId 
                        FROM tblFinalProductInventory 
                        INNER JOIN tblOrdersubLines ON tblFinalProductInventory.lineid = tblOrdersubLines.lineid
                        INNER JOIN tblTrackingNumbersSublines  ON tblOrdersubLines.ordersublineid = tblTrackingNumbersSublines.OrdersubLineId
                        WHERE tblFinalProductInventory.Status = -1 and tblTrackingNumbersSublines.trackingNumber = @TrackingId "

                .CommandText = sql
                .Parameters.AddWithValue("@TrackingId", TrackingId)

                ' The scalar is turned into a string and then implicitly converted back to Long.
                BoxId = .ExecuteScalar().ToString

            End With
        Catch ex As Exception
            Return BoxId
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return BoxId

    End Function

    ''' <summary>
    ''' Verifica si un tracking number ya fue escaneado previamente.
    ''' </summary>
    Public Function IsTrackingNumberScanned(TrackingNumber As String) As Boolean

        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim BoxId As Long = -1
        cn.Open()
        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                ' Only the first selected column, BoxId, reaches ExecuteScalar. The other columns
                ' are ignored.
                Dim sql As String = "SELECT BoxId,TrackingNumber,DateScann FROM dbo.tblBoxesTrackingNumbers WHERE TrackingNumber = @TrackingNumber"

                .CommandText = sql
                .Parameters.AddWithValue("@TrackingNumber", TrackingNumber)

                BoxId = .ExecuteScalar().ToString

                ' A found row gives True unless its BoxId is -1. No row makes ExecuteScalar return
                ' Nothing, ToString throws, and the Catch gives False. A database error also gives
                ' False.
                If BoxId = -1 Then
                    Return False
                Else
                    Return True
                End If


            End With
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Records a box and tracking-number pair with the application server's local time as
    ''' DateScann. The two lookup methods below read this table. Errors are rethrown to the caller.
    ''' </summary>
    Public Sub SaveTrackingNumberAndBoxId(BoxId As Integer, TrackingNumber As String)

        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        cn.Open()

        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                Dim sql As String = "INSERT INTO [dbo].[tblBoxesTrackingNumbers](BoxId ,TrackingNumber ,DateScann)"
                sql &= " VALUES (@BoxId,@TrackingNumber,@DateScann)"

                .CommandText = sql
                .Parameters.Clear()
                .Parameters.AddWithValue("@BoxId", BoxId)
                .Parameters.AddWithValue("@TrackingNumber", TrackingNumber)
                .Parameters.AddWithValue("@DateScann", DateTime.Now)
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Throw ex
        Finally

            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns sub-lines of an order whose box and tracking number were both recorded by
    ''' SaveTrackingNumberAndBoxId, because the last join requires the same BoxId and TrackingNumber
    ''' pair.
    ''' </summary>
    Public Function GetOrderSubLinesInfo(OrderId As Integer, ZoneId As Integer, CustomerId As Integer) As DataTable

        Dim sql As String
        sql = " SELECT tblBoxesTrackingNumbers.*,tblOrdersubLines.* "
        sql &= " FROM "
        sql &= " tblOrdersubLines "
        sql &= " INNER JOIN tblTrackingNumbersSublines ON tblOrdersubLines.ordersublineid = tblTrackingNumbersSublines.OrdersubLineId "
        sql &= " INNER JOIN tblFinalProductInventory ON tblOrdersubLines.LineId = tblFinalProductInventory.LineId "
        sql &= " INNER JOIN tblBoxesTrackingNumbers ON tblBoxesTrackingNumbers.BoxId = tblFinalProductInventory.BoxId "
        sql &= "                                    AND tblBoxesTrackingNumbers.TrackingNumber = tblTrackingNumbersSublines.TrackingNumber"
        sql &= " WHERE OrderId = " + OrderId.ToString
        ' ZoneId is compared with the inventory Status column, the same column
        ' StoreBoxesByPalletId sets from its ZoneId.
        sql &= " AND tblFinalProductInventory.Status = " + ZoneId.ToString
        ' A CustomerId of -1 means no customer filter is applied.
        If CustomerId <> -1 Then
            sql &= " AND tblFinalProductInventory.CustomerID = " + CustomerId.ToString
        End If

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Esta funcion se utiliza para determinar si un tracking number ya fue escaneadxo 
    ''' para Shipping y obtener el BoxId
    ''' </summary>
    ''' <returns>BoxId, si el BoxId es -1 es un Tracking Number que no ha sido escaneado </returns>
    Public Function GetBoxIdByTrackingNumberScanned(TrackingId As String) As Long

        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim BoxId As Long = -1

        cn.Open()
        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                Dim sql As String = "SELECT BoxId FROM tblBoxesTrackingNumbers WHERE trackingNumber = @TrackingId "
                .CommandText = sql
                .Parameters.AddWithValue("@TrackingId", TrackingId)
                BoxId = .ExecuteScalar().ToString()
            End With
        Catch ex As Exception
            Return BoxId
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return BoxId
    End Function

    ''' <summary>
    ''' Counts distinct matches of this box on a pallet flagged IsBatch = 1, so the count is 0 or 1.
    ''' The text is built in an Object, and += concatenates strings. GetScalar is inherited, and its
    ''' result is parsed as Int32, so a null result would throw to the caller.
    ''' </summary>
    Public Function BoxBelongToBatch(BoxId As Integer) As Boolean
        Dim sql As Object = "SELECT COUNT(DISTINCT BoxId) FROM tblFinalProductInventory "
        sql += "INNER JOIN tblPallets ON tblPallets.PalletId = tblFinalProductInventory.PalletId "
        sql += String.Format("WHERE BoxId = {0} ", BoxId.ToString)
        sql += "AND tblPallets.IsBatch = 1 "

        Dim result As Object

        result = int32.Parse(Me.GetScalar(sql))

        Return If(result > 0, True, False)

    End Function

    ''' <summary>
    ''' Fills a table from the stored procedure GetBoxesStatusByPalletID. The connection is opened
    ''' before the Try.
    ''' </summary>
    Public Function GetBoxesStatusByPalletId(PalletId As Integer, CompanyId As Integer) As DataTable
        Dim sql As String
        Dim Cmd As SqlCommand = New SqlCommand
        Dim tran As SqlTransaction
        Dim da As SqlDataAdapter = New SqlDataAdapter
        Dim Cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim dt As DataTable = New DataTable

        Cn.Open()

        Cmd.Connection = Cn
        Cmd.Transaction = tran

        Try
            Cmd.CommandType = Data.CommandType.StoredProcedure
            Cmd.CommandText = "GetBoxesStatusByPalletID"
            Cmd.Parameters.AddWithValue("@PalletId", PalletId)
            Cmd.Parameters.AddWithValue("@CompanyId", CompanyId)
            da.SelectCommand = Cmd
            da.Fill(dt)

        Catch ex As Exception
            Throw ex
        Finally
            Cn.Close()
            Cn.Dispose()
            Cmd.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Links the store order to order lines through t1.StoreId = t2.CustomerId, so each row is the
    ''' store's allocation on one line of the given order. Rows with negative BoxesAssigned are
    ''' excluded.
    ''' </summary>
    Public Function GetTotalBoxesByStoreOrderId(StoreOrderId As Integer, OrderId As Integer) As DataTable

        Dim sql As String
        Dim dt As DataTable = New DataTable
        Dim lineid As Integer = 0
        sql = " SELECT t2.Boxes ,t2.BoxesAssigned ,t3.LineId,t3.boxcode,t4.boxesperpallet,t3.IntegrationCode
                    FROM tblStoreOrders t1
                    INNER JOIN  tblOrderLinesAndCustomers t2 ON t1.StoreId = t2.CustomerId 
                    INNER JOIN tblorderlines t3 ON t2.LineId = t3.LineId
                    INNER JOIN tblBoxes  t4 on t3.BoxCode = t4.BoxCode
                    WHERE t2.BoxesAssigned >= 0 AND t1.StoreOrderId = " & StoreOrderId.ToString & " AND t3.OrderId =  " & OrderId.ToString

        dt = GetDataTable(sql)
        Return dt
    End Function

    ''' <summary>
    ''' Libera la caja del pallet anterior, le asigna el cliente y la linea,
    ''' incrementa en 1 las cajas producidas de la linea y actualiza su zona.
    ''' </summary>
    Public Function StoreBoxesByPalletId(CompanyId As Integer,
                                        ZoneId As Integer,
                                        BoxId As Long,
                                        StoreId As Integer,
                                        LineId As Integer,
                                        PalletId As Object) As Boolean

        ' Runs up to four steps in one transaction, and any exception rolls all of them back. The
        ' steps are: release the box from its previous pallet, assign it to the store and line,
        ' count it as produced, and set its zone.
        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim sql As String
        Dim tran As SqlTransaction
        Dim rowsAffected As Integer
        Dim successful As Boolean

        Try
            cn.Open()
            tran = cn.BeginTransaction()
            cmd.Connection = cn
            cmd.Transaction = tran
            cmd.CommandType = CommandType.Text

            'LIBERO LA CAJA DEL PALLET
            'CORRECION ANTES DE LIBERAR VERIFICO QUE TENGA PALLET ANTERIOR
            If Not PalletId Is Nothing Then

                sql = "UPDATE tblFinalProductInventory SET "
                sql &= "PalletId = NULL "
                sql &= " WHERE CompanyId = " + CompanyId.ToString
                sql &= " AND BoxId = " + BoxId.ToString
                sql &= " AND PalletId = @PalletId"

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PalletId", PalletId)
                rowsAffected = cmd.ExecuteNonQuery()

                'COMO LIBERE LA CAJA DE UN PALLET
                sql = "UPDATE tblPallets SET "
                sql &= " Boxes = Boxes - 1"
                sql &= " WHERE PalletId = @PalletId"

                cmd.CommandText = sql
                ' The pallet count is decremented only when the box really was on that pallet. A
                ' repeated call, or a wrong PalletId, does not lower Boxes again.
                If rowsAffected > 0 Then cmd.ExecuteNonQuery()

            End If


            ' Both StoreId and LineId must differ from -1. The value -1 for either one skips
            ' customer and line assignment and the produced count.
            If StoreId <> -1 And LineId <> -1 Then
                'GUARDO EL LINEID Y EL CUSTOMERID
                sql = "UPDATE tblFinalProductInventory SET"
                sql &= " DateStored = GETDATE(),"
                sql &= " DateAssigned = GETDATE(),"
                sql &= " CustomerId = " + StoreId.ToString + ","
                sql &= " LineId = " + LineId.ToString
                sql &= " WHERE CompanyId = " + CompanyId.ToString
                sql &= " AND BoxId = " + BoxId.ToString
                sql &= " AND PalletId IS NULL"

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                'PARA VERIFICAR QUE NO HAYA BOXESPRODUCED NULO
                sql = " SELECT ISNULL(BoxesProduced,0) AS BoxesProduced FROM tblOrderLines WHERE LineId = " + LineId.ToString
                cmd.CommandText = sql
                Dim BoxesProduced As Integer = Integer.Parse(cmd.ExecuteScalar())

                BoxesProduced = BoxesProduced + 1

                sql = "UPDATE tblOrderLines SET"
                sql &= " BoxesProduced = " + BoxesProduced.ToString
                sql &= " WHERE LineId = " + LineId.ToString

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            'DEVUELVO LA CAJA A SHIPPING
            If Not (ZoneId < 0) Then
                sql = "UPDATE tblFinalProductInventory SET "
                sql &= " Status = " & ZoneId
                sql &= " WHERE CompanyId = " + CompanyId.ToString
                sql &= " AND BoxId = " + BoxId.ToString
                sql &= " AND PalletId IS NULL"

                cmd.CommandText = sql
                rowsAffected = cmd.ExecuteNonQuery()
            End If

            ' rowsAffected holds the row count of the last update that set it: the status update, else
            ' the pallet release, else its initial 0. A call with a negative ZoneId and no
            ' PalletId therefore commits and still returns False.
            If rowsAffected = 0 Then
                successful = False
            Else
                successful = True
            End If

            tran.Commit()

        Catch ex As Exception
            ' tran is Nothing when cn.Open fails before BeginTransaction. The check prevents a
            ' second exception inside the Catch.
            If tran IsNot Nothing Then tran.Rollback()
            successful = False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
            If tran IsNot Nothing Then tran.Dispose()
        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Obtiene la informacion de UPC y del Lote por Pallet y UPC
    ''' </summary>
    Public Function GetInfoByPalletId(ByVal PalletId As Integer,
                                      ByVal BoxCode As String) As DataTable

        Dim sql As String
        Dim dt As DataTable

        ' Counts boxes per BoxCode, IntegrationCode and line on the pallet, limited to boxes that
        ' have a customer. The inner join with tblCombos drops lines whose OriginalRecipeId has no
        ' combo.
        sql = " SELECT DISTINCT COUNT(T2.BoxId) AS BoxesScanned,t1.BoxCode,t1.IntegrationCode,t1.lineid "
        sql &= " FROM tblOrderLines  t1 "
        sql &= " INNER JOIN tblFinalProductinventory t2 ON t1.lineid = t2.lineid "
        sql &= " INNER JOIN tblCombos t3 ON t1.OriginalRecipeId = t3.ComboId "
        sql &= " WHERE t2.PalletId = " + PalletId.ToString + " AND T2.CustomerId IS NOT NULL "
        ' An empty or Nothing BoxCode returns every code on the pallet. Otherwise the trimmed code
        ' is quoted with single quotes doubled.
        If BoxCode <> "" Then
            sql &= " AND t1.BoxCode = '" + Replace(BoxCode.Trim, "'", "''") + "'"
        End If
        sql &= " GROUP BY t1.BoxCode,t1.IntegrationCode,t1.lineid "
        dt = GetDataTable(sql)
        Return dt
    End Function

    Public Function GetPalletLabelScript(ByVal PalletId As Integer,
                                      ByVal OrderId As Integer) As String
        ' Returns the first value produced by the label stored procedure as a string. The two
        ' integers are formatted directly into the EXEC text.
        Return GetScalar(String.Format("EXEC GetPalletLabelByWalmart {0}, {1}", PalletId, OrderId)).ToString()
    End Function

    ''' <summary>
    ''' Libera la ubicacion donde fue estibada una orden cada vez que
    ''' un pallet que contiene una caja de la orden se despacha
    ''' La proxima vez que se estibe la ubicacion se debe determinar nuevamente
    ''' </summary>
    ''' <param name="OrderId">ID de la orden</param>
    ''' <remarks>2015-05-28</remarks>
    Public Sub ReleaseLocation(ByVal OrderId)
        Dim Cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sql As String

        Cn.Open()

        Try
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text

            'SE VERIFICA QUE TODAS LAS BOXES NO ESTEN EN TRANSITO.

            sql = " IF (SELECT COUNT(1) FROM qryOrders WHERE OrderId = @OrderId and TotalBoxes = BoxesShipped ) > 0 BEGIN "
            sql &= " DELETE tblOrdersLocationDetail "
            sql &= " FROM tblOrdersLocation INNER JOIN tblOrdersLocationDetail ON tblOrdersLocation.OrdersLocatedId = tblOrdersLocationDetail.OrdersLocatedId "
            sql &= " WHERE tblOrdersLocation.OrderId = @OrderId;  "
            sql &= " DELETE FROM tblOrdersLocation WHERE OrderId = @OrderId; "
            sql &= " END "

            Cmd.CommandText = sql
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@OrderId", OrderId)

            Cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Cn.Close()
            Cmd.Dispose()
            Cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Se guarda el pallet id con el que se estiban las cajas.
    ''' </summary>
    ''' <param name="PalletId">Id del pallet</param>
    ''' <remarks>2015-05-28</remarks>
    Public Sub SavePalletIdInLocation(ByVal PalletId)
        Dim sql As String
        Dim Cmd As SqlCommand = New SqlCommand
        Dim tran As SqlTransaction
        Dim Cn As SqlConnection = New SqlConnection(ConnectionString)

        Cn.Open()

        Cmd.Connection = Cn
        Cmd.Transaction = tran

        Try

            Cmd.CommandType = Data.CommandType.StoredProcedure
            Cmd.CommandText = "SaverOrderLocationExplosion"
            Cmd.Parameters.AddWithValue("@OrderLocatedId", 0)
            Cmd.Parameters.AddWithValue("@PalletId", PalletId)
            Cmd.Parameters.AddWithValue("@ExistHeader", 0)
            Cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Cn.Close()
            Cn.Dispose()
            Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' [AFS].[GetShippingDataByPalletID]
    ''' This function is for get shipping data by PalletID
    ''' </summary>
    ''' <param name="PalletID">An integer with the pallet ID</param>
    ''' <returns>A DataTable with the information</returns>
    Public Function GetShippingDataByPalletID(PalletID As Integer) As DataTable
        ' The nested Using blocks close and dispose the connection, adapter and command when
        ' Return leaves them, even on error. Exceptions propagate to the caller.
        Using cn As New SqlConnection(ConnectionString)
            Using da As New SqlDataAdapter
                Using cmd As New SqlCommand("[AFS].[GetShippingDataByPalletID]", cn)
                    Using dt As New DataTable
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@PalletID", PalletID)
                        ' The connection is opened explicitly, so Fill finds it open and leaves it
                        ' open until the Using closes it.
                        cmd.Connection.Open()

                        da.SelectCommand = cmd
                        da.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' [JalriNoEdge].[GetPalletInfo]
    ''' This function is for get WF Pallet label
    ''' </summary>
    ''' <param name="PalletID">An integer with the pallet ID</param>
    ''' <returns>A String with the pallet information, or an empty string on error</returns>
    Public Function GetWFEdgePalletInfo(PalletID As Integer) As String

        ' Returns the first column of the first row produced by the procedure. Any exception,
        ' including a failed Open, leaves String.Empty.
        Dim data As String

        Try

            Using cn As New SqlConnection(ConnectionString)
                Using cmd As New SqlCommand("[JalriNoEdge].[GetPalletInfo]", cn)
                    Using dt As New DataTable
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@PalletId", PalletID)
                        cmd.Connection.Open()
                        data = cmd.ExecuteScalar()
                        Return data
                    End Using
                End Using
            End Using

        Catch ex As Exception

            data = String.Empty

        End Try

        Return data

    End Function

    ''' <summary>
    ''' [AFS].[GetShippingMultiOrderDataByPalletID]
    ''' This function is for get shipping data by PalletID
    ''' </summary>
    ''' <param name="PalletID">An integer with the pallet ID</param>
    ''' <returns>A DataTable with the information</returns>
    Public Function GetShippingMultiOrderDataByPalletID(PalletID As Integer) As DataTable
        ' Same pattern as GetShippingDataByPalletID, applied to the multi-order procedure: one
        ' pallet ID in, one result table out, and exceptions propagate.
        Using cn As New SqlConnection(ConnectionString)
            Using da As New SqlDataAdapter
                Using cmd As New SqlCommand("[AFS].[GetShippingMultiOrderDataByPalletID]", cn)
                    Using dt As New DataTable
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@PalletID", PalletID)
                        cmd.Connection.Open()

                        da.SelectCommand = cmd
                        da.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using
    End Function


End Class

' Reads and writes procurement data in SQL Server: house-made needs on order lines, the farm lines
' (tblFarmLines) that split an order line's units across vendors, vendor assignment, box totals
' per order, and plain or paged farm order listings. Most writers open their own SqlConnection,
' build a text command, and return True or False from a Try around execution. The multi-step
' writers run all their statements in one SqlTransaction. Readers build a query string and pass it
' to the inherited GetDataTable. IdList and OrderByClause normalise caller-supplied id lists and
' sort specs before they are spliced into SQL. A separate path reads a remote XML feed for box
' status, and another turns shipment label rows into one Event Grid event.
Imports JalriNo.Enums.Procurement
Imports System.Xml
Imports JalriNo.General.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports System.Configuration
Imports GalviNor.Azure.EventGridV4
Imports GalviNor.Azure.EventGridV4.Models
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon
    ''' <summary>
    ''' Shared, fixed-order list of purchase-order type names, indexed from zero.
    ''' </summary>
    Public Shared POTypeNames As String() = New String() {"Flowers", "Products", "Hardgoods", "Debit Notes", "Freight"}


    ''' <summary>
    ''' Passes an empty string as the base constructor's second argument, so callers supply only the
    ''' connection string.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub
    ''' <summary>
    ''' Rewrites the caller's variable in place: an empty or Nothing value becomes the bare word
    ''' NULL, and anything else is quoted with embedded apostrophes turned into backticks, so O'Hara
    ''' becomes 'O`Hara'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef Value As String)
        If Value = "" Then
            Value = "NULL"
        Else
            Value = "'" + Value.Replace("'", "`") + "'"
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a comma-separated id list from parsed integers, dropping blank entries. For
    ''' example, " 3, ,12" becomes "3,12". Any entry that is not an integer throws FormatException.
    ''' Nothing or all-blank input returns an empty string.
    ''' </summary>
    Private Shared Function IdList(ByVal Ids As String) As String
        Dim values As New List(Of String)
        For Each part As String In If(Ids, "").Split(","c)
            If part.Trim() <> "" Then
                values.Add(Integer.Parse(part.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", values)
    End Function

    Private Shared Function OrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim columns As New List(Of String)
        For Each part As String In If(SortBy, "").Split(","c)
            Dim column As String = part.Trim()
            ' Each comma-separated part must be one name, either plain or bracketed, optionally
            ' qualified once with a dot and optionally followed by ASC or DESC. "Customer desc"
            ' and "q.[Due Date]" pass, while "DueDate + 1" throws. An empty SortBy yields one
            ' empty part, which fails the match, so a sort column is always required.
            If Not Regex.IsMatch(column, "^(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)(\.(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))?(\s+(ASC|DESC))?$", RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
            columns.Add(column)
        Next
        ' An empty mode is allowed. A non-empty mode is appended once after the last column, so
        ' SortBy "Customer, DueDate" with mode "desc" gives " ORDER BY Customer, DueDate desc",
        ' and only DueDate descends.
        Dim mode As String = If(SortMode, "").Trim()
        If mode <> "" AndAlso Not mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return " ORDER BY " + String.Join(", ", columns) + " " + mode
    End Function
    ''' <summary>
    ''' Records how many units of an order line still have to be made in house: the units ordered
    ''' (Boxes*Pack on the order line) minus the units already on its farm lines, never below zero.
    ''' Ordering 10 boxes of 25 (250 units) against farm lines totalling 150 units stores 100. It
    ''' also stamps the creation time. Returns True only after the update commits.
    ''' </summary>
    Public Function CreateHouseMadeNeeds(ByVal OrderLineId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim sql As String
        Dim BoxesOrdered As Integer
        Dim BoxesPurchased As Integer
        Dim BoxesHouseMade As Integer
        Dim DateSaved As DateTime = DateTime.Now
        Dim dr As Object
        Dim bRes As Boolean


        ' The connection, the transaction and both reads happen before the Try, so a failure in
        ' any of them reaches the caller as an exception rather than as False.
        Connection.Open()
        Transaction = Connection.BeginTransaction

        Command.Connection = Connection
        Command.CommandType = System.Data.CommandType.Text
        Command.Transaction = Transaction

        ' Sums every farm line of the order line; ISNULL makes the total 0 when the line has no
        ' farm lines.
        sql = "SELECT ISNULL(SUM(Boxes*Pack),0) FROM tblFarmLines WHERE LineId = " + OrderLineId.ToString
        Command.CommandText = sql
        dr = Command.ExecuteScalar
        Try
            ' The late-bound conversion from Object falls back to 0 when the scalar cannot be
            ' converted to Integer.
            BoxesPurchased = dr
        Catch ex As Exception
            BoxesPurchased = 0
        End Try

        ' When no order line has this id, ExecuteScalar returns Nothing, which converts to 0, and
        ' the stored need then becomes 0.
        sql = "SELECT ISNULL(Boxes*Pack,0) FROM tblOrderLines WHERE LineId = " + OrderLineId.ToString
        Command.CommandText = sql
        dr = Command.ExecuteScalar
        Try
            BoxesOrdered = dr
        Catch ex As Exception
            BoxesOrdered = 0
        End Try

        If BoxesOrdered > BoxesPurchased Then
            BoxesHouseMade = BoxesOrdered - BoxesPurchased
        Else
            BoxesHouseMade = 0
        End If

        Try

            ' DateSaved.ToString uses the current culture's format, unlike the fixed yyyyMMdd
            ' HH:mm:ss text written by the farm-line methods.
            sql = "UPDATE tblOrderLines SET HMNeedsDateCreated = '" + DateSaved.ToString
            sql += "', HMNeedsUnits = " + BoxesHouseMade.ToString
            sql += " WHERE LineId = " + OrderLineId.ToString

            Command.CommandText = sql
            Command.ExecuteNonQuery()

            Transaction.Commit()

            bRes = True

        Catch ex As Exception
            Transaction.Rollback()
            bRes = False

        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return bRes

    End Function



    ''' <summary>
    ''' Clears the house-made needs of one order line by setting the date to NULL and the units to
    ''' 0. A single statement runs inside its own transaction, and the method returns False after a
    ''' rollback.
    ''' </summary>
    Public Function DeleteHouseMadeNeeds(ByVal OrderLineId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim sql As String
        Dim bRes As Boolean


        Connection.Open()
        Transaction = Connection.BeginTransaction

        Command.Connection = Connection
        Command.CommandType = System.Data.CommandType.Text
        Command.Transaction = Transaction

        Try

            sql = "UPDATE tblOrderLines SET HMNeedsDateCreated = NULL, HMNeedsUnits = 0"
            sql += " WHERE LineId = " + OrderLineId.ToString

            Command.CommandText = sql
            Command.ExecuteNonQuery()

            Transaction.Commit()

            bRes = True

        Catch ex As Exception
            Transaction.Rollback()
            bRes = False

        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return bRes

    End Function


    ''' <summary>
    ''' Adds an unassigned farm line (VendorId -1) stamped with the current time in invariant
    ''' yyyyMMdd HH:mm:ss form. A Nothing BoxCode is stored as an empty string. CreatedBy is trimmed
    ''' before the Try, so a Nothing CreatedBy throws instead of returning False.
    ''' </summary>
    Public Function InsertFarmLine(ByVal LineId As Integer, ByVal Boxes As Integer, ByVal Pack As Integer, ByVal BoxCode As String, ByVal Cost As Single, ByVal CreatedBy As String) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        strSQL = "INSERT INTO tblFarmLines (LineId, Boxes, Pack, BoxCode, VendorId, Cost, DateCreated, CreatedBy) VALUES ("
        strSQL += LineId.ToString + "," + Boxes.ToString + "," + Pack.ToString + ",@BoxCode,-1,"
        strSQL += Cost.ToString + ",'" + DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "',@CreatedBy)"
        Command.Parameters.AddWithValue("@BoxCode", If(BoxCode, ""))
        Command.Parameters.AddWithValue("@CreatedBy", CreatedBy.Trim)

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.CommandText = strSQL
        Try

            Command.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same insert as the other overload, but it also writes ComponentId, which is what
    ''' DeleteFarmLines uses to tell combo-component lines apart. Here the parameters are built
    ''' inside the Try, so a Nothing CreatedBy makes the method return False.
    ''' </summary>
    Public Function InsertFarmLine(ByVal LineId As Integer, ByVal Boxes As Integer, ByVal Pack As Integer, ByVal BoxCode As String, ByVal Cost As Single, ByVal ComponentId As Integer, ByVal CreatedBy As String) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim sql As String

        Connection.Open()

        Command.Connection = Connection
        Command.CommandType = CommandType.Text

        Try

            sql = "INSERT INTO tblFarmLines (LineId, Boxes, Pack, BoxCode, VendorId, Cost, ComponentId, DateCreated, CreatedBy) VALUES ("
            sql += LineId.ToString + "," + Boxes.ToString + "," + Pack.ToString + ",@BoxCode,-1," + Cost.ToString + "," + ComponentId.ToString
            sql += ",'" + DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "',@CreatedBy)"
            Command.Parameters.AddWithValue("@BoxCode", If(BoxCode, ""))
            Command.Parameters.AddWithValue("@CreatedBy", CreatedBy.Trim)

            Command.CommandText = sql
            Command.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites boxes, pack, cost and box code of one farm line by its SubLineId. The vendor and
    ''' assignment fields are left as they are.
    ''' </summary>
    Public Function UpdateFarmLine(ByVal SubLineId As Integer, ByVal Boxes As Integer, ByVal Pack As Integer, ByVal Cost As Single, ByVal BoxCode As String) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim sql As String

        sql = "UPDATE tblFarmLines SET"
        sql += " Boxes = " + Boxes.ToString
        sql += ", Pack = " + Pack.ToString
        sql += ", Cost = " + Cost.ToString
        sql += ", BoxCode = @BoxCode"
        sql += " WHERE SubLineId = " + SubLineId.ToString

        Connection.Open()

        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.CommandText = sql
        Command.Parameters.AddWithValue("@BoxCode", If(BoxCode, ""))

        Try
            Command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one farm line by SubLineId whether or not a vendor is assigned.
    ''' </summary>
    Public Function DeleteFarmLine(ByVal SubLineId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        strSQL = "DELETE FROM tblFarmLines WHERE SubLineId = " + SubLineId.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.CommandText = strSQL
        Try

            Command.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes only those listed farm lines that have no vendor, meaning VendorId NULL or -1;
    ''' assigned lines in the list are kept. IdList runs inside the Try, so a malformed id returns
    ''' False.
    ''' </summary>
    Public Function DeleteFarmLinesNotAssigned(ByVal SubLineIds As String) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Try
            strSQL = "DELETE FROM tblFarmLines WHERE SubLineId IN (" + IdList(SubLineIds)
            strSQL += ") AND (VendorId IS NULL OR vendorId = -1) "
            Command.CommandText = strSQL

            Command.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes all farm lines of an order line, limited to either its combo-component lines
    ''' (ComponentId set, when ComboComponents is True) or its plain lines (ComponentId NULL).
    ''' </summary>
    Public Function DeleteFarmLines(ByVal LineId As Integer, ByVal ComboComponents As Boolean) As Boolean
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim strSQL As String

        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Try
            strSQL = "DELETE FROM tblFarmLines WHERE LineId = " + LineId.ToString

            If ComboComponents = True Then
                strSQL += " AND ComponentId IS NOT NULL"
            Else
                strSQL += " AND ComponentId IS NULL"
            End If
            Command.CommandText = strSQL
            Command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function


    Public Overloads Function GetFarmOrderLines(ByVal LineId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT *  FROM qryFarmOrderLines WHERE LineId = " + LineId.ToString

        Return GetDataTable(sql)
    End Function


    ''' <summary>
    ''' Assigns a vendor to the listed farm lines in one transaction. With VendorId &gt; 0 it sets
    ''' the vendor, the assignment time and the trimmed assigner. With 0 or less it clears all three
    ''' to NULL, not to -1. When the GenerateFarmLineOnSaleLineApproval sales setting is true, it
    ''' then recalculates each line's cost through UpdateFarmLineCost on the same command and
    ''' transaction, so a failure there also undoes the vendor change.
    ''' </summary>
    Public Function AssignProductVendor(ByVal FarmLines As String, ByVal VendorId As Integer, ByVal AssignedBy As String) As Boolean
        Dim sql As String
        Dim Settings As New DBManagerSettings(Me.ConnectionString)
        Dim Connection As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim bResult As Boolean
        Dim DateAssigned As DateTime = DateTime.Now
        Dim bUpdateFarmLinesCost As Boolean
        ' The setting is read before the connection opens, so a failure in reading it throws to
        ' the caller.
        bUpdateFarmLinesCost = CType(Settings.GetSalesSettings()("GenerateFarmLineOnSaleLineApproval"), Boolean)
        Connection.Open()
        Transaction = Connection.BeginTransaction

        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction

        Try

            Dim FarmLineIds As String = IdList(FarmLines)
            If VendorId > 0 Then
                sql = "UPDATE tblFarmLines SET VendorId = " + VendorId.ToString
                sql += ", DateAssigned = '" + DateAssigned.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "', AssignedBy = @AssignedBy "
                sql += " WHERE SubLineId IN (" + FarmLineIds + ")"
                Command.Parameters.AddWithValue("@AssignedBy", AssignedBy.Trim)
            Else
                sql = "UPDATE tblFarmLines SET VendorId = NULL "
                sql += ", DateAssigned = NULL, AssignedBy = NULL "
                sql += " WHERE SubLineId IN (" + FarmLineIds + ")"
            End If
            Command.CommandText = sql
            Command.ExecuteNonQuery()
            ' Clears the parameters so that UpdateFarmLineCost gets the command without the
            ' @AssignedBy parameter from the update above.
            Command.Parameters.Clear()

            If bUpdateFarmLinesCost = True Then
                Dim Lines() As String
                Dim Line As String
                ' This loop splits the raw FarmLines rather than the IdList result, so every entry
                ' must be numeric here. For example, "3,,5" makes CInt("") throw inside the Try
                ' and rolls back the whole assignment.
                Lines = FarmLines.Split(",")
                For Each Line In Lines
                    UpdateFarmLineCost(CInt(Line), Command)
                Next
            End If

            Transaction.Commit()
            bResult = True
        Catch ex As Exception
            Transaction.Rollback()
            bResult = False
        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try


        Return bResult

    End Function


    ''' <summary>
    ''' Totals, for one order, the farm boxes that cover a need and the farm boxes bought beyond it.
    ''' Each row adds min(FarmBoxes, need) to FarmBoxesNeeded and any excess to FarmBoxesOver. With
    ''' Boxes 5 and FarmBoxes 7, needed grows by 5 and over by 2. With FarmBoxes 3, needed grows by
    ''' 3 and over is unchanged.
    ''' </summary>
    Public Sub GetBoxesOrderedToFarm(ByVal OrderId As Integer, ByRef FarmBoxesNeeded As Single, ByRef FarmBoxesOver As Single)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim sql As String
        'utilizamos "qryOrderLines" porque asi existe una vista con el campo FarmBoxes, este campo is utilizado solo
        'como variable dentro de los querys, y asi reutilizar los querys 
        sql = "SELECT Boxes, FarmBoxes FROM qryOrderLines WHERE OrderId = " + OrderId.ToString
        dt = GetDataTable(sql)
        FarmBoxesNeeded = 0
        FarmBoxesOver = 0
        If Not (dt Is Nothing) Then
            For Each dr In dt.Rows
                ' The DataRow values are Object, so this comparison and the additions below are
                ' late-bound.
                If dr("FarmBoxes") > dr("Boxes") Then
                    FarmBoxesNeeded += dr("Boxes")
                    FarmBoxesOver += dr("FarmBoxes") - dr("Boxes")
                Else
                    FarmBoxesNeeded += dr("FarmBoxes")
                End If

            Next
            dt.Dispose()
        End If

        ' Combo farm lines are added to the same running totals with the same capping rule, using
        ' BoxesNeeded as the need.
        sql = "SELECT LineId, BoxesNeeded, FarmBoxes FROM qryComboFarmLines WHERE OrderId = " + OrderId.ToString
        sql += " ORDER BY LineId"
        dt = GetDataTable(sql)

        If Not (dt Is Nothing) Then
            For Each dr In dt.Rows
                If dr("FarmBoxes") > dr("BoxesNeeded") Then
                    FarmBoxesNeeded += dr("BoxesNeeded")
                    FarmBoxesOver += dr("FarmBoxes") - dr("BoxesNeeded")
                Else
                    FarmBoxesNeeded += dr("FarmBoxes")
                End If

            Next
            dt.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Takes its rows from DBManagerProcurement.GetBoxesOrderedToFarmNewModel. When TotalBoxes
    ''' exceeds FarmBoxes, only FarmBoxes counts as needed. Otherwise TotalBoxes counts as needed
    ''' and the row's own OverBoxes value is added to the over total. For example, TotalBoxes 4,
    ''' FarmBoxes 6 and OverBoxes 2 add 4 and 2.
    ''' </summary>
    Public Sub GetBoxesOrderedToFarmNewModel(ByVal OrderId As Integer, ByRef FarmBoxesNeeded As Single, ByRef FarmBoxesOver As Single)
        Dim Manager As New DBManagerProcurement(Me.ConnectionString)
        Dim dt As DataTable
        Dim dr As DataRow
        dt = Manager.GetBoxesOrderedToFarmNewModel(OrderId)
        FarmBoxesNeeded = 0
        FarmBoxesOver = 0

        If Not (dt Is Nothing) Then
            For Each dr In dt.Rows
                If dr("TotalBoxes") > dr("FarmBoxes") Then
                    FarmBoxesNeeded += dr("FarmBoxes")
                Else
                    FarmBoxesNeeded += dr("TotalBoxes")
                    FarmBoxesOver += dr("OverBoxes")
                End If

            Next

        End If
        dt.Dispose()
    End Sub

    Public Function GetOrderLines(ByVal OrderId As Integer) As DataTable
        Dim sql As String

        sql = "SELECT * FROM tblOrderLines WHERE OrderId = " + OrderId.ToString

        Return GetDataTable(sql)

    End Function
    ''' <summary>
    ''' Lists farm order lines of a company from DueDateFrom onward. DueDateTo, the pending filter
    ''' and the search text are each applied only when given. Pending keeps only rows whose VendorId
    ''' is NULL, so rows carrying -1 are not matched. The search text is matched with LIKE against
    ''' OrderId, Customer and Name, with apostrophes doubled. SortBy must be non-empty, or
    ''' OrderByClause throws.
    ''' </summary>
    Public Function GetFarmProducts(ByVal CompanyId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal ProductsPending As Boolean, ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryFarmOrderLines WHERE CompanyId = " + CompanyId.ToString
        sql += " AND DueDate >= '" + Replace(DueDateFrom, "'", "''") + "'"

        If DueDateTo <> "" Then
            sql += " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + "'"
        End If

        If ProductsPending = True Then
            sql += " AND VendorId IS NULL"
        End If

        If SearchText <> "" Then
            sql += " AND (OrderId LIKE '%" + Replace(SearchText, "'", "''") + "%' OR "
            sql += " Customer LIKE '%" + Replace(SearchText, "'", "''") + "%' OR "
            sql += " Name LIKE '%" + Replace(SearchText, "'", "''") + "%'"
            sql += " ) "

        End If

        sql += OrderByClause(SortBy, SortMode)

        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Fills FarmProducts only when CompanyId is 0 and VendorId is 147; in every other case it
    ''' stays Nothing. It loads an XML document from the FarmBoxesStatusUrl app setting with the
    ''' reference upper-cased. Each z:row element becomes one entry whose code is FLOR+VARIEDAD,
    ''' plus "-" and CCOD when that attribute is present. BOXASIG 10 with DCAJAS 4 gives 4 boxes in
    ''' the AWB and 6 in farms. DCAJAS 12 floors the farm count at 0.
    ''' </summary>
    Public Sub GetFarmBoxesStatus(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal Reference As String, ByRef FarmProducts As FarmProductStatus())
        Dim i As Integer
        FarmProducts = Nothing
        If CompanyId = 0 Then
            Select VendorId
                Case 147
                    Dim doc As New Xml.XmlDocument
                    doc.Load(System.Configuration.ConfigurationManager.AppSettings("FarmBoxesStatusUrl") & "/Zoom/StatePrebook.asp?Login=USER.SAMPLE&Preventa=" + Reference.ToUpper())
                    If doc.ChildNodes.Count > 0 Then
                        Dim nodes As XmlNodeList
                        nodes = doc.DocumentElement.GetElementsByTagName("z:row")
                        ' With no z:row elements this yields an empty array rather than Nothing.
                        ReDim FarmProducts(nodes.Count - 1)
                        For i = 0 To nodes.Count - 1
                            Dim node As XmlElement
                            node = CType(nodes.Item(i), XmlElement)
                            FarmProducts(i).VendorCode = node.GetAttribute("FLOR") + node.GetAttribute("VARIEDAD")
                            If node.GetAttribute("CCOD") <> "" Then
                                FarmProducts(i).VendorCode += "-" + node.GetAttribute("CCOD")
                            End If
                            FarmProducts(i).BoxesInAWB = CInt(node.GetAttribute("DCAJAS"))
                            FarmProducts(i).BoxesInFarms = CInt(node.GetAttribute("BOXASIG")) - CInt(node.GetAttribute("DCAJAS"))
                            If FarmProducts(i).BoxesInFarms < 0 Then
                                FarmProducts(i).BoxesInFarms = 0
                            End If
                        Next
                    End If
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Loads the label rows of one shipment and purchase order, sorted by POLineId ascending, turns
    ''' each row into a UsdaCreated record and publishes them all as one event. OrderReference pads
    ''' the order id to six digits, so 1234 becomes "001234". MasterGuide joins AWBNumbers and
    ''' ShortAWBNumber with no separator.
    ''' </summary>
    Public Sub SendBoxCreatedNotification(flowerOrderShipmentId As Integer, purchaseOrderId As Integer, pOTypeId As Integer, vendorId As Integer)
        Dim sortBy = "POLineId"
        Dim sortMode = "ASC"
        Dim managerGeneral = New DBManagerGeneral(ConnectionString)
        Dim flowerOrderManager = New DBManagerProcurement(ConnectionString)
        Dim boxesResult = New DataTable()

        boxesResult = flowerOrderManager.GetFlowerOrderShipmentLabelDocumentByPO(flowerOrderShipmentId, purchaseOrderId, pOTypeId, sortBy, sortMode, vendorId)

        Dim importerCode = managerGeneral.GetCompanyCodeFromDB()
        Dim createdBoxes As New List(Of UsdaCreated)
        For Each row As DataRow In boxesResult.Rows
            ' BoxId is the trimmed VendorCode followed by ConvertToBase(PurchaseOrderBoxId, 36),
            ' left-padded with zeros to at least four characters and never truncated. A converted
            ' value "Z1" with vendor code "AB" gives "AB00Z1". Grower keeps the untrimmed
            ' VendorCode.
            Dim current As String = managerGeneral.ConvertToBase(Convert.ToInt32(row("PurchaseOrderBoxId")), 36)
            current = current.PadLeft(4, "0"c)
            current = row("VendorCode").ToString().Trim() & current
            createdBoxes.Add(New UsdaCreated() With {
                .BoxId = current,
                .Id = Guid.NewGuid().ToString(),
                .Type = "Serialization",
                .OrderReference = Format(purchaseOrderId, "#000000"),
                .Pack = CInt(CStr(row("Pack"))),
                .AWBId = row("AWB").ToString(),
                .MasterGuide = $"{row("AWBNumbers").ToString()}{row("ShortAWBNumber").ToString()}",
                .Grower = row("VendorCode").ToString(),
                .Importer = importerCode
        })
        Next
        SendCreateBoxesEvent(createdBoxes)
    End Sub

    ''' <summary>
    ''' Sends nothing for an empty list; otherwise it publishes one event whose Data holds every box
    ''' and whose Subject carries the count. The endpoint and SAS key come from app settings, and a
    ''' missing key makes ToString throw. The publish is awaited synchronously with Wait, so a
    ''' publish failure surfaces here wrapped in an AggregateException.
    ''' </summary>
    Private Sub SendCreateBoxesEvent(createdBoxes As List(Of UsdaCreated))
        If Not createdBoxes.Any() Then Return
        Dim endpoint = ConfigurationManager.AppSettings("EventGridTopicEndpoint").ToString()
        Dim sasKey = ConfigurationManager.AppSettings("EventGridTopicSASKey").ToString()
        Dim gritClient = New EventGridClient(New GalviNor.Azure.EventGridV4.Models.EventGridCredentials() With {
        .SasKey = sasKey,
        .ServiceURL = endpoint
    })
        Dim events As New List(Of EventGridEvent)
        events.Add(New EventGridEvent() With {
            .Id = Guid.NewGuid().ToString(),
            .EventType = "JalriNo.USDA.Serialized",
            .DataVersion = "1.0",
            .Subject = $"{createdBoxes.Count} boxes have been serialized",
            .EventTime = DateTime.UtcNow,
            .Data = createdBoxes
        })

        If events.Any() Then
            gritClient.PublishEvents(events).Wait()
        End If
    End Sub


    ''' <summary>
    ''' Lists farm orders of a company. The dates are taken as date-only text and widened to 00:00
    ''' and 23:59, so the whole of the DueDateTo day is included up to 23:59. A VendorId or
    ''' CustomerId of -1 means no filter on that column. 3600 is passed as GetDataTable's second
    ''' argument.
    ''' </summary>
    Public Function GetFarmOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryFarmOrders WHERE CompanyId = " + CompanyId.ToString
        sql += " AND DueDate >= '" + Replace(DueDateFrom, "'", "''") + " 00:00'"

        If DueDateTo <> "" Then
            sql += " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + " 23:59'"
        End If

        If VendorId <> -1 Then
            sql += " AND VendorId = " + VendorId.ToString
        End If
        If CustomerId <> -1 Then
            sql += " AND CustomerId = " + CustomerId.ToString
        End If

        sql += OrderByClause(SortBy, SortMode)

        Return GetDataTable(sql, 3600)

    End Function

    ''' <summary>
    ''' Paged version of the listing, sent as one batch. The filtered rows go into a temp table
    ''' whose IDENTITY column numbers them 1..N in sort order. The total row count is written onto
    ''' the first row of the requested page, that page's range is selected, and the table is
    ''' dropped. ItemsPerPage 20 with PageNumber 3 returns rows 41..60 with TotalItems on row 41. A
    ''' page past the end returns no rows and so no total.
    ''' </summary>
    Public Function GetFarmOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        ' sql starts as Nothing; VB string concatenation treats it as empty.
        sql += " CREATE TABLE #tempQryFarmOrders ( " +
         " IndexId int IDENTITY (1,1)," +
         " CompanyId int, OrderId int , InvoiceId int , SequenceNumber int, CustomerId int ," +
         " Customer varchar(150), DueDate smalldatetime, " +
         " CutoffTime varchar(5) NULL, Cost float NULL, Carrier varchar(12), VendorId int NULL," +
         " Vendor varchar(50) NULL, " +
         " Comments varchar(1024) NULL, Boxes int NULL, Reference varchar(50) NULL," +
         " CustomerPONumber varchar(50), BoxesInPO int, ApprovedBy varchar(100), FarmOrderId int," +
         " TotalItems int NULL" +
         " ) "
        ' The SELECT list must match the temp table's columns in order, minus IndexId. TotalItems
        ' is inserted as NULL and filled in later.
        sql += " INSERT INTO #tempQryFarmOrders " +
         " SELECT CompanyId, OrderId, InvoiceId, SequenceNumber, CustomerId, Customer, DueDate, CutoffTime," +
         " Cost, Carrier, VendorId, Vendor, Comments, Boxes, Reference, " +
         " CustomerPONumber, BoxesInPO, ApprovedBy, FarmOrderId, NULL AS TotalItems" +
         " FROM qryFarmOrders WHERE CompanyId = " + CompanyId.ToString +
         " AND DueDate >= '" + Replace(DueDateFrom, "'", "''") + " 00:00'"

        If DueDateTo <> "" Then
            sql += " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + " 23:59'"
        End If

        If VendorId <> -1 Then
            sql += " AND VendorId = " + VendorId.ToString
        End If
        If CustomerId <> -1 Then
            sql += " AND CustomerId = " + CustomerId.ToString
        End If

        ' SQL Server assigns IDENTITY values in the ORDER BY order of an INSERT...SELECT, which is
        ' what makes IndexId usable as a page position.
        sql += OrderByClause(SortBy, SortMode)

        ' Only the page's first row carries TotalItems; the other rows on the page keep NULL.
        sql += " UPDATE #tempQryFarmOrders SET " +
         " TotalItems = (SELECT MAX(IndexId) FROM #tempQryFarmOrders) " +
         " WHERE IndexId = " & CStr((PageNumber - 1) * ItemsPerPage + 1)
        sql += " SELECT * FROM #tempQryFarmOrders " +
         " WHERE IndexId >= " & CStr((PageNumber - 1) * ItemsPerPage + 1) &
         " AND IndexId <= " & CStr((PageNumber - 1) * ItemsPerPage + ItemsPerPage)
        sql += " DROP TABLE #tempQryFarmOrders "

        Return GetDataTable(sql, 3600)

    End Function


End Class

' Declares the filter holders used by shipment and picking-order-line searches, plus several
' data-access methods on the shipping data manager. Each method opens its own SqlConnection from
' the inherited ConnectionString and disposes it through Using before returning. Some methods run
' a stored procedure with named parameters. Others format an integer into a SELECT text and hand
' it to the inherited GetScalar, then convert the single value returned.
Imports System.Data.SqlClient
Imports JalriNo.Enums
Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Filter values for a picking-order-line summary search; each property reads and writes its
    ''' protected backing field with no checks.
    ''' </summary>
    Public Class SearchPickingOrderLinesSummaryParam
        Inherits SearchParam
        Protected _CarrierGroups As String
        Protected _VendorCode As String
        Protected _CustomerAccount As String
        Protected _SalesPrograms As String
        Protected _Status As String
        ''' <summary>
        ''' The two delivery-date fields are stored as Date although their properties are exposed as
        ''' String.
        ''' </summary>
        Protected _DeliveryDateFrom As Date
        Protected _DeliveryDateTo As Date

        Public Property CarrierGroups As String
            Get
                Return Me._CarrierGroups
            End Get
            Set(ByVal value As String)
                Me._CarrierGroups = value
            End Set
        End Property

        Public Property VendorCode As String
            Get
                Return Me._VendorCode
            End Get
            Set(ByVal value As String)
                Me._VendorCode = value
            End Set
        End Property

        Public Property CustomerAccount As String
            Get
                Return Me._CustomerAccount
            End Get
            Set(ByVal value As String)
                Me._CustomerAccount = value
            End Set
        End Property

        Public Property SalesPrograms As String
            Get
                Return Me._SalesPrograms
            End Get
            Set(ByVal value As String)
                Me._SalesPrograms = value
            End Set
        End Property

        Public Property Status As String
            Get
                Return Me._Status
            End Get
            Set(ByVal value As String)
                Me._Status = value
            End Set
        End Property

        ''' <summary>
        ''' Getter and setter both depend on VB implicit String/Date conversion: reading returns the
        ''' date as text in the current culture, and assigning text that cannot be parsed as a date
        ''' throws InvalidCastException.
        ''' </summary>
        Public Property DeliveryDateFrom As String
            Get
                Return Me._DeliveryDateFrom
            End Get
            Set(ByVal value As String)
                Me._DeliveryDateFrom = value
            End Set
        End Property

        Public Property DeliveryDateTo As String
            Get
                Return Me._DeliveryDateTo
            End Get
            Set(ByVal value As String)
                Me._DeliveryDateTo = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Selects which date a shipment search filters on; DueDate is -1 and is the default value in
    ''' SearchShipmentsParams.
    ''' </summary>
    <Serializable()>
    Public Enum SearchDateType
        DueDate = -1
        DeliveryDate = 0
        ShipmentDate = 1
        ConfirmDate = 2
        ShipDate = 3
    End Enum

#Region "SearchShipmentsParams"
    ''' <summary>
    ''' Public fields rather than properties, so callers set them directly. Nullable members stay
    ''' Nothing until set, while Boxes, ShipmentId and ShipmentType start at -1 and CurrentPage and
    ''' ItemsPerPage start at 0.
    ''' </summary>
    Public Class SearchShipmentsParams
        Inherits SearchParam

        ''' <summary>
        ''' Excluse Local Market from search
        ''' </summary>
        ''' <remarks></remarks>
        Public ExcludeLocalMarket As Boolean
        Public DateTo As Nullable(Of Date) = Nothing
        Public DateFrom As Nullable(Of Date) = Nothing
        Public IsActive As Nullable(Of Boolean)
        Public Name As String
        Public Product As String
        Public BoxCode As String
        Public PONumber As String
        Public CustomerIds As String
        Public Consecutive As String
        Public HomeAWBNumber As String
        Public MasterAWBNumber As String
        Public FinalCustomerIds As String
        Public Boxes As Integer = -1
        Public BoxesShipped As Nullable(Of Integer)
        Public ShipmentId As Integer = -1
        Public OrderNumber As Integer
        Public CurrentPage As Integer = 0
        Public ItemsPerPage As Integer = 0
        Public ShipmentType As Integer = -1
        Public SalesProgram As Enums.SalesProgram = Enums.SalesProgram.All
        Public StatusSearchOrders As Nullable(Of Integer)
        Public SearchDateType As SearchDateType = SearchDateType.DueDate
    End Class
#End Region

    <Serializable()>
    Private Structure DOC_INFO_1
        Public pDocName As String
        Public pOutputFile As String
        Public pDatatype As String
    End Structure

    ''' <summary>
    ''' Loads the whole result of the stored procedure for one line into a DataTable. The connection
    ''' is opened before Fill, so the adapter uses that open connection as it is rather than opening
    ''' and closing one itself.
    ''' </summary>
    Public Function PWOGetBoxesStoredByLineIdForTransferredOrder(ByVal LineId As Integer) As DataTable
        Using cnn As New SqlConnection(ConnectionString), da As New SqlDataAdapter(), _
     cmd As New SqlCommand("GetBoxesStoredByLineIdForTransferredOrder", cnn), dt As New DataTable
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@LineId", LineId)
            cmd.Connection.Open()

            da.SelectCommand = cmd
            da.Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Formats the pallet id into a call to a scalar SQL function and converts the value returned
    ''' to Boolean, so a numeric result is True when non-zero.
    ''' </summary>
    Public Function IsRequiredPalletLabel(ByVal PalletId As Integer) As Boolean
        Return Convert.ToBoolean(GetScalar(String.Format("SELECT [dbo].[IsRequiredPalletLabel] ({0})", PalletId)))
    End Function

    ''' <summary>
    ''' Same pattern as IsRequiredPalletLabel, against the document-consolidation function for the
    ''' pallet.
    ''' </summary>
    Public Function IsDocumentsConsolidate(ByVal PalletId As Integer) As Boolean
        Return Convert.ToBoolean(GetScalar(String.Format("SELECT  [dbo].[IsDocumentsConsolidate] ({0})", PalletId)))
    End Function

    Public Function ValidateDeleteStorageZone(ByVal id As Integer) As Boolean
        ' Counts inventory rows whose Status column equals the given id. For example, two matching
        ' rows give 2 and the method returns False; only a count of zero returns True.
        Dim ProductsInZone As Object = Convert.ToInt32(GetScalar(String.Format("SELECT COUNT(1) AS ProductsInZone FROM tblFinalProductInventory WHERE [Status] = {0};", id)))

        Return ProductsInZone = 0
    End Function

    ''' <summary>
    ''' Sends all order ids as one comma-joined string, e.g. {3, 17, 42} becomes "3,17,42", and an
    ''' empty list sends an empty string. The Boolean and the user id are passed unchanged to the
    ''' procedure.
    ''' </summary>
    Public Function MarkOrderPendingToShip(ByVal orderIds As List(Of Integer), ByVal userId As Integer, ByVal isPendingToShip As Boolean) As Object
        Using cnn As New SqlConnection(Me.ConnectionString), cmd As New SqlCommand("MarkOrderPendingToShip", cnn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@OrderIds", String.Join(",", orderIds))
            cmd.Parameters.AddWithValue("@UserId", userId)
            cmd.Parameters.AddWithValue("@IsPendingToShip", isPendingToShip)

            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' The pallet id arrives as a String and is passed unchanged as the parameter. CInt turns an
    ''' empty scalar result (Nothing) into 0, while a DBNull result throws InvalidCastException.
    ''' </summary>
    Public Function GetMultiStorePalletLabelFormat(ByVal palletId As String) As Integer
        Using cnn As New SqlConnection(Me.ConnectionString), cmd As New SqlCommand("GetMultiStorePalletLabelFormat", cnn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@PalletId", palletId)

            cmd.Connection.Open()
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function


End Class

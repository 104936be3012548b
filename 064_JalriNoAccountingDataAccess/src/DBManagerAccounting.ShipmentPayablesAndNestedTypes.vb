' Writes account payables built from shipments to SQL Server and reads invoice rows, alongside
' nested search, change and enum types used with accounting data. SaveAccountPayableFromShipment
' runs in one of two ways. It can use a command and transaction supplied by the caller, or it
' opens its own connection and transaction, which it then commits, rolls back and disposes itself.
' A new payable is inserted only when no payable exists yet for its PO id and type, and its lines
' are copied into a DataTable shaped by GetAccountPayableLinesDataTableStructure and sent in one
' stored procedure call. An existing payable only has its header row updated, while the resource
' and settings accessors at the end hand out single shared instances.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Datasets

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

#Region "Accounts Payables"

    ''' <summary>
    ''' Saves each payable in list order: Id -1 means insert, any other Id means update of the
    ''' header row only. With ContextCommand the caller owns the connection and transaction, and
    ''' this method neither commits nor disposes them. The shared command's text, type and
    ''' parameters are changed and not restored. An exception for any payable stops the loop, and in
    ''' owned mode rolls back every payable saved earlier in the list.
    ''' </summary>
    Public Sub SaveAccountPayableFromShipment(ByVal AccountPayables As List(Of AccountPayable), Optional ByVal ContextCommand As SqlCommand = Nothing)

        Dim command As SqlCommand
        Dim connection As SqlConnection
        Dim transaction As SqlTransaction
        ' Last line id handed out for the current payable; -1 means none has been taken yet.
        Dim _accountPayableLineId As Integer
        If ContextCommand IsNot Nothing Then
            command = ContextCommand
        Else
            ' Owned mode: a fresh connection from ConnString with its own transaction, so all
            ' statements below succeed or fail together.
            connection = New SqlConnection(Me.ConnString)
            command = New SqlCommand
            connection.Open()
            transaction = connection.BeginTransaction
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction
        End If

        Try
            For Each accountPayable As AccountPayable In AccountPayables
                If accountPayable.Id = -1 Then ' New Item
                    ' Reset to Text because a previous new payable leaves the command set to
                    ' StoredProcedure.
                    command.CommandType = Data.CommandType.Text
                    ' The id is taken before the duplicate check, so the entity keeps it even when
                    ' the check below throws. GetNextID is passed this command, so it runs on the
                    ' same connection and transaction.
                    accountPayable.Id = GetNextID("tblAccountsPayables", "AccountPayableId", command)

                    ' Cleared so no parameter left on the shared command is sent with this query.
                    command.Parameters.Clear()
                    command.CommandText = _
                        " SELECT COUNT(*) from tblAccountsPayables WHERE POId = @POId" & _
                        " AND POType = @POType"
                    ' AddCommandParameter turns Nothing into DBNull; POId = NULL matches no row,
                    ' so the count is 0 and the insert goes ahead.
                    AddCommandParameter(command, "@POId", accountPayable.POId)
                    AddCommandParameter(command, "@POType", accountPayable.POType)

                    ' Insert only when no payable exists yet for this POId and POType pair;
                    ' otherwise the Else branch below throws.
                    If command.ExecuteScalar = 0 Then

                        command.Parameters.Clear()
                        ' InvoiceDate and DateCreated come from the server clock via GETDATE(),
                        ' not from the entity, and ModifiedBy is not written on insert.
                        command.CommandText = _
                        " INSERT INTO tblAccountsPayables ( " & _
                        " AccountPayableId, " & _
                        " POType, " & _
                        " POId, " & _
                        " VendorId, " & _
                        " Reference, " & _
                        " DueDate, " & _
                        " InvoiceDate, " & _
                        " DateReceived, " & _
                        " DateClosed, " & _
                        " BoxesReceived, " & _
                        " AmountToPay, " & _
                        " Comments, " & _
                        " CreatedBy, " & _
                        " DateCreated, " & _
                        " Invoice, " & _
                        " BusinessType " & _
                        ") VALUES ( " & _
                        "@AccountPayableId," & _
                        "@POType," & _
                        "@POId," & _
                        "@VendorId," & _
                        "@Reference," & _
                        "@DueDate," & _
                        " GETDATE()," & _
                        "@DateReceived," & _
                        "@DateClosed," & _
                        "@BoxesReceived," & _
                        "@AmountToPay," & _
                        "@Comments," & _
                        "@CreatedBy," & _
                        " GETDATE()," & _
                        "@Invoice," & _
                        "@BusinessType ) "
                        ' Parameters are bound by name, so their order need not follow the column
                        ' list.
                        AddCommandParameter(command, "@AccountPayableId", accountPayable.Id)
                        AddCommandParameter(command, "@POType", accountPayable.POType)
                        AddCommandParameter(command, "@POId", accountPayable.POId)
                        AddCommandParameter(command, "@VendorId", accountPayable.VendorId)
                        AddCommandParameter(command, "@Reference", accountPayable.Reference)
                        AddCommandParameter(command, "@DueDate", accountPayable.DueDate)
                        AddCommandParameter(command, "@DateReceived", accountPayable.DateReceived)
                        AddCommandParameter(command, "@DateClosed", accountPayable.DateClosed)
                        AddCommandParameter(command, "@BoxesReceived", accountPayable.BoxesReceived)
                        AddCommandParameter(command, "@AmountToPay", accountPayable.AmountToPay)
                        AddCommandParameter(command, "@Comments", accountPayable.Comments)
                        AddCommandParameter(command, "@CreatedBy", accountPayable.CreatedBy)
                        AddCommandParameter(command, "@Invoice", accountPayable.Invoice)
                        AddCommandParameter(command, "@BusinessType", accountPayable.BusinessType)

                        command.ExecuteNonQuery()
                        command.Parameters.Clear()

                        ' Saving Account Payables Lines
                        Dim dtAccountPayableLines As New DataTable("AccountPayableLines")
                        ' A new table per payable, since adding the same columns twice to one
                        ' table would throw.
                        GetAccountPayableLinesDataTableStructure(dtAccountPayableLines)
                        ' Reset per payable so GetNextID is asked once for each payable's first
                        ' line.
                        _accountPayableLineId = -1
                        ' A payable with no lines still sends an empty table to the procedure.
                        For Each line As AccountPayableLines In accountPayable.Lines
                            line.AccountPayableId = accountPayable.Id
                            ' Set back to Text before GetNextID, which uses this same command.
                            command.CommandType = Data.CommandType.Text

                            ' Only the first line asks the database; later lines count up locally.
                            ' Example: if GetNextID returns 501 for a three-line payable, its
                            ' lines get 501, 502 and 503.
                            If _accountPayableLineId = -1 Then
                                _accountPayableLineId = GetNextID("tblAccountPayableLines", "AccountPayableLineId", command)
                            Else
                                _accountPayableLineId += 1
                            End If

                            Dim rowLines As DataRow
                            rowLines = dtAccountPayableLines.NewRow

                            ' Values are set by column name and converted to the column types
                            ' defined in GetAccountPayableLinesDataTableStructure; a value that
                            ' cannot convert throws here and aborts the save.
                            rowLines("AccountPayableLineId") = _accountPayableLineId
                            rowLines("AccountPayableId") = line.AccountPayableId
                            rowLines("POLineId") = line.POLineId
                            rowLines("POType") = line.POType
                            rowLines("ExchangeRate") = line.ExchangeRate
                            rowLines("ReferenceCost") = line.ReferenceCost
                            rowLines("ReturnedUnits") = line.ReturnedUnits
                            rowLines("CurrencyCode") = line.CurrencyCode
                            rowLines("Boxes") = line.Boxes
                            rowLines("Code") = line.Code
                            rowLines("Name") = line.Name
                            rowLines("UnitOfMeasureCode") = line.UnitOfMeasureCode
                            rowLines("Units") = line.Units
                            rowLines("UnitCost") = line.UnitCost
                            rowLines("AccountingAccountTypeId") = line.AccountingAccountTypeId

                            dtAccountPayableLines.Rows.Add(rowLines)
                            dtAccountPayableLines.AcceptChanges()
                        Next

                        Dim adp As New SqlDataAdapter
                        command.CommandType = CommandType.StoredProcedure
                        command.CommandText = "SaveAccountPayableLines"
                        ' AddWithValue with a DataTable creates a structured parameter, so all
                        ' lines reach the procedure as one table-valued argument.
                        command.Parameters.AddWithValue("@AccountPayableLines", dtAccountPayableLines)
                        adp.SelectCommand = command
                        ' The adapter runs the procedure through this command; any result set it
                        ' returns is loaded into the same table, which this method does not read
                        ' afterward.
                        adp.Fill(dtAccountPayableLines)

                        ' Clears text and parameters so the next payable, or a caller reusing
                        ' ContextCommand, starts from an empty command.
                        command.Parameters.Clear()
                        command.CommandText = ""

                    Else
                        ' Thrown inside Try, so in owned mode the Catch rolls back everything
                        ' saved earlier in the list.
                        Throw New Exception("Error: There is a Account Payable related to this PO." & FormatSQLString(accountPayable.POId))
                    End If
                Else
                    ' Update path: POType, POId, DateClosed and CreatedBy keep their stored
                    ' values, and the payable's lines are not touched.
                    command.CommandType = CommandType.Text
                    command.Parameters.Clear()
                    command.CommandText = _
                        " UPDATE tblAccountsPayables SET  " & _
                        " VendorId = @VendorId" & _
                        ", Reference = @Reference" & _
                        ", DueDate = @DueDate" & _
                        ", InvoiceDate = @InvoiceDate" & _
                        ", DateReceived = @DateReceived" & _
                        ", BoxesReceived = @BoxesReceived" & _
                        ", AmountToPay = @AmountToPay" & _
                        ", Comments = @Comments" & _
                        ", ModifiedBy = @ModifiedBy" & _
                        ", DateModified = GETDATE() " & _
                        ", Invoice = @Invoice" & _
                        ", BusinessType = @BusinessType" & _
                        " WHERE AccountPayableId = @AccountPayableId"
                    AddCommandParameter(command, "@VendorId", accountPayable.VendorId)
                    AddCommandParameter(command, "@Reference", accountPayable.Reference)
                    AddCommandParameter(command, "@DueDate", accountPayable.DueDate)
                    AddCommandParameter(command, "@InvoiceDate", accountPayable.InvoiceDate)
                    AddCommandParameter(command, "@DateReceived", accountPayable.DateReceived)
                    AddCommandParameter(command, "@BoxesReceived", accountPayable.BoxesReceived)
                    AddCommandParameter(command, "@AmountToPay", accountPayable.AmountToPay)
                    AddCommandParameter(command, "@Comments", accountPayable.Comments)
                    AddCommandParameter(command, "@ModifiedBy", accountPayable.ModifiedBy)
                    AddCommandParameter(command, "@Invoice", accountPayable.Invoice)
                    AddCommandParameter(command, "@BusinessType", accountPayable.BusinessType)
                    AddCommandParameter(command, "@AccountPayableId", accountPayable.Id)

                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                End If

            Next

            ' Commit only after every payable succeeded; with a supplied ContextCommand the commit
            ' is left to the caller.
            If ContextCommand Is Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                transaction.Rollback()
            End If
            ' Rethrows after the rollback so the caller still sees the failure.
            Throw ex
        Finally
            ' Cleanup only for objects created here; a supplied command and its connection stay
            ' open for the caller.
            If ContextCommand Is Nothing Then
                connection.Close()
                transaction.Dispose()
                command.Dispose()
                connection.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' SqlClient does not send a parameter whose Value is Nothing, so null properties become DBNull
    ''' and are written as SQL NULL.
    ''' </summary>
    Private Shared Sub AddCommandParameter(ByVal command As SqlCommand, ByVal name As String, ByVal value As Object)
        If value Is Nothing Then
            command.Parameters.AddWithValue(name, DBNull.Value)
        Else
            command.Parameters.AddWithValue(name, value)
        End If
    End Sub

    ''' <summary>
    ''' Adds 15 nullable columns to the given table and returns that same table. A table-valued
    ''' parameter matches columns by position, so this order must match the table type used by
    ''' SaveAccountPayableLines, and the names must match those used when rows are filled. Calling
    ''' it twice on one table throws because the column names already exist.
    ''' </summary>
    Protected Function GetAccountPayableLinesDataTableStructure(ByVal dtAccountPayableLines As DataTable) As DataTable

        ' AccountPayableLineId
        Dim column_AccountPayableLineId As New DataColumn
        With column_AccountPayableLineId
            .ColumnName = "AccountPayableLineId"
            ' Ids, POType, ReturnedUnits and Boxes use Int32; ExchangeRate, ReferenceCost, Units
            ' and UnitCost use Decimal; codes and names use String.
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_AccountPayableLineId)

        ' AccountPayableId
        Dim column_AccountPayableId As New DataColumn
        With column_AccountPayableId
            .ColumnName = "AccountPayableId"
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_AccountPayableId)

        ' POLineId
        Dim column_POLineId As New DataColumn
        With column_POLineId
            .ColumnName = "POLineId"
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_POLineId)

        ' POType
        Dim column_POType As New DataColumn
        With column_POType
            .ColumnName = "POType"
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_POType)

        ' ExchangeRate
        Dim column_ExchangeRate As New DataColumn
        With column_ExchangeRate
            .ColumnName = "ExchangeRate"
            .DataType = System.Type.GetType("System.Decimal")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_ExchangeRate)

        ' ReferenceCost
        Dim column_ReferenceCost As New DataColumn
        With column_ReferenceCost
            .ColumnName = "ReferenceCost"
            .DataType = System.Type.GetType("System.Decimal")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_ReferenceCost)

        ' ReturnedUnits
        Dim column_ReturnedUnits As New DataColumn
        With column_ReturnedUnits
            .ColumnName = "ReturnedUnits"
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_ReturnedUnits)

        ' CurrencyCode
        Dim column_CurrencyCode As New DataColumn
        With column_CurrencyCode
            .ColumnName = "CurrencyCode"
            .DataType = System.Type.GetType("System.String")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_CurrencyCode)

        ' Boxes
        Dim column_Boxes As New DataColumn
        With column_Boxes
            .ColumnName = "Boxes"
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_Boxes)

        ' Code
        Dim column_Code As New DataColumn
        With column_Code
            .ColumnName = "Code"
            .DataType = System.Type.GetType("System.String")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_Code)

        ' Name
        Dim column_Name As New DataColumn
        With column_Name
            .ColumnName = "Name"
            .DataType = System.Type.GetType("System.String")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_Name)

        ' UnitOfMeasureCode
        Dim column_UnitOfMeasureCode As New DataColumn
        With column_UnitOfMeasureCode
            .ColumnName = "UnitOfMeasureCode"
            .DataType = System.Type.GetType("System.String")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_UnitOfMeasureCode)

        ' Units
        Dim column_Units As New DataColumn
        With column_Units
            .ColumnName = "Units"
            .DataType = System.Type.GetType("System.Decimal")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_Units)

        ' UnitCost
        Dim column_UnitCost As New DataColumn
        With column_UnitCost
            .ColumnName = "UnitCost"
            .DataType = System.Type.GetType("System.Decimal")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_UnitCost)

        ' AccountingAccountTypeId
        Dim column_AccountingAccountTypeId As New DataColumn
        With column_AccountingAccountTypeId
            .ColumnName = "AccountingAccountTypeId"
            .DataType = System.Type.GetType("System.Int32")
            .AllowDBNull = True
            .DefaultValue = Nothing
        End With
        dtAccountPayableLines.Columns.Add(column_AccountingAccountTypeId)

        ' Returning the argument allows use in one expression; the caller's table is already
        ' modified either way.
        Return dtAccountPayableLines

    End Function

#End Region

    ''' <summary>
    ''' Returns every column and row of tblInvoices through the inherited GetDataTable.
    ''' </summary>
    Public Function Getinvoices() As DataTable
        Dim command As String = "SELECT * FROM tblInvoices "

        Return Me.GetDataTable(command)
    End Function

    Public Function GetInvoiceIdsByOrderShipmentId(ByVal OrderShipmentId As Integer) As DataTable
        Dim command As String = ""
        ' Returns all columns of the invoice rows for that shipment, not only their ids; the
        ' integer is formatted directly into the SQL text.
        command = "SELECT * FROM tblInvoices WHERE OrderShipmentId = " & OrderShipmentId.ToString
        Return Me.GetDataTable(command)
    End Function

    ''' <summary>
    ''' Filter values for a bank check search; unset Integer fields read 0, Date fields
    ''' Date.MinValue and String fields Nothing.
    ''' </summary>
    Public Class SearchListBankCheckParam
        Inherits DBManagerCommon.SearchParam

        Public BusinessId As String
        Public BusinessType As String
        Public CheckNumber As Integer
        Public BankAccountId As Integer
        Public DatePaidFrom As Date
        Public DatePaidTo As Date
    End Class

    ''' <summary>
    ''' One changed field recorded as text before and after, with its product; as a structure it is
    ''' copied on each assignment.
    ''' </summary>
    Public Structure OrderChanges
        Public FieldName As String
        Public OldValue As String
        Public NewValue As String
        Public Product As String
    End Structure

    ''' <summary>
    ''' Members carry explicit values 0 to 7, so reordering the declarations keeps each number
    ''' unchanged.
    ''' </summary>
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

    ' tblAccountPayableLines.AccountingAccountTypeId: flower and product lines 1, hardgood lines 2
    ' (as 073's DataManagerAccounting receives them).
    Public Enum AccountingAccountTypes As Integer
        ''' <summary>
        ''' VariableCost and CostOfGoodsSold share 1, so a stored 1 equals both, and converting it
        ''' to text yields only one of the two names.
        ''' </summary>
        VariableCost = 1
        CostOfGoodsSold = 1
        HardGoods = 2
    End Enum

    Public Enum SaleOrderType As Integer
        ''' <summary>
        ''' Brackets let the reserved word Single serve as a member name.
        ''' </summary>
        [Single] = 0
        Multi = 1
    End Enum

End Class

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Created on the first read of ResourceManager and reused afterward.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing until set through Culture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Lazy creation without a lock: concurrent first reads may each build a manager,
                ' and the last assignment is kept; both read the same resources.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must match the embedded resource name in this assembly, or
                    ' lookups fail with MissingManifestResourceException.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JalriNo.Accounting.DataAccess.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the instance so settings access from several threads is serialized.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        ''' <summary>
        ''' Returns the one instance created when the class is first used.
        ''' </summary>
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.JalriNo.Accounting.DataAccess.My.MySettings
            Get
                ' My.Settings and MySettings.Default therefore return the same shared instance.
                Return Global.JalriNo.Accounting.DataAccess.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

' Writes customer rows and node-level shipping and invoicing settings to SQL Server, and reads
' lightweight customer lists from the qryCustomers view. InsertCustomer builds one literal INSERT
' statement and runs it on a command the caller supplies, so it uses whatever connection and
' transaction the caller has attached to that command. The other methods each open and close their
' own connection from ConnString. Every reader turns each row into a ThinCustomer through
' LoadThinCustomer, and a group id of -1 means no group filter. ApplySettings updates the group
' row first, and only for groups, then updates the customers under the node by way of
' qryCustomerCentersAndStores.
Imports JalriNo.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Enums

Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon


#Region " Public Functions"



    ''' <summary>
    ''' Inserts a new customer, or updates the existing one when its account number is already
    ''' stored. On insert it returns the new CustomerId. On the update path retValue is never
    ''' assigned, so the Integer default 0 is returned.
    ''' </summary>
    Public Function InsertCustomer(ByVal Customer As Customer, ByVal contextCommand As SqlCommand) As Integer
        Dim sql As String
        Dim result As Boolean
        Dim retValue As Integer
        If Not ExistsCustomer(Customer.AccountNumber) Then
            Try
                ' The new id comes from GetNextID over tblCustomers.CustomerId through the
                ' caller's command. It is embedded in the statement as a literal and is also the
                ' return value.
                retValue = GetNextID("tblCustomers", "CustomerId", contextCommand)
                ' The values appended below must follow this column list one for one. A new column
                ' needs its value added at the same position. CompanyId is always written as 0.
                sql = "INSERT INTO tblCustomers (CompanyId, CustomerId, AccountNumber, Name, Alias, Address, City"
                sql += ", StateId, ZipCode, Phone, Fax, ContactName, ContactJobTitle, ContactPhone"
                sql += ", ContactMobile, ContactFax, ContactEmail, ContactBirthDate, ContactEspouseName"
                sql += ", ContactEspouseBirthDate, ContactAnniversary, ContactHomeAddress, ContactCity, ContactStateId"
                sql += ", ContactZipCode, Comments, ContactComments, SalesPersonId, PaymentConditionId"
                sql += ", CreditLimit, SaleTypeId, StatusId, BillToId, BillAddress, BillCity, BillStateId, BillZipCode, BillName, ShippingLabelTypeId, UpcLabelTypeId"
                sql += ", TransitTime1, TransitTime2, ProductionPlantId, ShipmentMethodOfPayment, OrderTypeId, ConsolidationPointId, EDIAllowances "
                sql += ", AllowMixPallets, DateTransferred,ForeignId, OwnerCompanyId, CustomerType, GlobalID"
                sql += ", CustomerGroupId,FacilityDefaultId,DefaultCarrierId, FinancialCharges, AccountStatusCode"
                sql += ") VALUES "

                sql += "(0 ," + retValue.ToString() + "," + FormatSQLString(Customer.AccountNumber)
                ' Names longer than 150 characters are cut. For example, a 180-character name
                ' keeps only its first 150 characters.
                If Customer.Name.Length > 150 Then
                    sql += "," + FormatSQLString(Customer.Name.Substring(0, 150))
                Else
                    sql += "," + FormatSQLString(Customer.Name)
                End If
                sql += "," + FormatSQLString(Customer.Alias)
                sql += "," + FormatSQLString(Customer.Location.Address)
                sql += "," + FormatSQLString(Customer.Location.City)
                ' A missing State or a State.Id of -1 both become SQL NULL. The home and billing
                ' locations below follow the same rule.
                If Customer.Location.State Is Nothing OrElse Customer.Location.State.Id = -1 Then
                    sql += ", NULL"
                Else
                    sql += "," + FormatSQLString(Customer.Location.State.Id)
                End If

                sql += "," + FormatSQLString(Customer.Location.ZipCode)
                sql += "," + FormatSQLString(Customer.Phone)
                sql += "," + FormatSQLString(Customer.Fax)
                sql += "," + FormatSQLString(Customer.Contact.Name)
                sql += "," + FormatSQLString(Customer.Contact.JobTitle)

                sql += "," + FormatSQLString(Customer.Contact.Phone)
                sql += "," + FormatSQLString(Customer.Contact.Mobile)
                sql += "," + FormatSQLString(Customer.Contact.Fax)
                sql += "," + FormatSQLString(Customer.Contact.Email)
                sql += "," + FormatSQLString(Customer.Contact.BirthDate)
                sql += "," + FormatSQLString(Customer.Contact.EspouseName)

                sql += "," + FormatSQLString(Customer.Contact.EspouseBirthDate)
                sql += "," + FormatSQLString(Customer.Contact.Anniversary)
                sql += "," + FormatSQLString(Customer.Contact.HomeLocation.Address)
                sql += "," + FormatSQLString(Customer.Contact.HomeLocation.City)
                If Customer.Contact.HomeLocation.State Is Nothing OrElse Customer.Contact.HomeLocation.State.Id = -1 Then
                    sql += ", NULL"
                Else
                    sql += "," + FormatSQLString(Customer.Contact.HomeLocation.State.Id)
                End If

                sql += "," + FormatSQLString(Customer.Contact.HomeLocation.ZipCode)
                sql += "," + FormatSQLString(Customer.Comments)
                sql += "," + FormatSQLString(Customer.Contact.Comments)
                sql += "," + FormatSQLString(Customer.SalespersonId)
                sql += "," + FormatSQLString(Customer.PaymentConditionId)

                sql += "," + FormatSQLString(Customer.CreditLimit)
                sql += "," + FormatSQLString(Customer.SaleTypeId)
                ' IIf evaluates both of its arguments, so FormatSQLString runs even when the id is
                ' -1. Its result is then discarded in favour of the literal NULL.
                sql += "," + IIf(Customer.StatusId <> -1, FormatSQLString(Customer.StatusId), "NULL")
                sql += "," + IIf(Customer.BillToId <> -1, FormatSQLString(Customer.BillToId), "NULL")
                sql += "," + FormatSQLString(Customer.BillLocation.Address)
                sql += "," + FormatSQLString(Customer.BillLocation.City)

                If Customer.BillLocation.State Is Nothing OrElse Customer.BillLocation.State.Id = -1 Then
                    sql += ", NULL"
                Else
                    sql += "," + FormatSQLString(Customer.BillLocation.State.Id)
                End If

                sql += "," + FormatSQLString(Customer.BillLocation.ZipCode)
                sql += "," + FormatSQLString(Customer.BillName)
                sql += "," + FormatSQLString(Customer.ShippingLabelTypeId)
                sql += "," + FormatSQLString(Customer.UpcLabelTypeId)
                sql += "," + FormatSQLString(Customer.TransitTime1)
                sql += "," + FormatSQLString(Customer.TransitTime2)
                sql += "," + FormatSQLString(Customer.ProductionPlantId)
                sql += "," + FormatSQLString(Customer.ShipmentMethodOfPayment)
                sql += "," + FormatSQLString(Customer.OrderTypeId)

                sql += "," + FormatSQLString(Customer.ConsolidationPointId)
                sql += "," + FormatSQLString(Customer.EDIAllowances)
                sql += "," + FormatSQLString(Customer.AllowMixPallets)
                ' DateTransferred takes the database server's clock through GETDATE(), not a value
                ' from the Customer object.
                sql += ", GETDATE()"
                ' ForeignId and OwnerId are written as bare ToString values. Zero or above is
                ' kept, and any negative value becomes NULL.
                sql += "," + IIf(Customer.ForeignId >= 0, Customer.ForeignId.ToString(), "NULL")
                sql += "," + IIf(Customer.OwnerId >= 0, Customer.OwnerId.ToString(), "NULL")
                ' CustomerType stores 1 only for CustomerType.Final and 0 for every other type.
                ' GetFinalCustomersByGroup relies on this by filtering on CustomerType = 1.
                sql += "," & IIf(Customer.Type = CustomerType.Final, "1", "0").ToString()
                sql += "," + FormatSQLString(Customer.GlobalID)


                ' The group, default facility and default carrier ids are written only when they
                ' are above -1. Otherwise the column gets NULL.
                If Customer.CustomerGroupId > -1 Then
                    sql += "," + FormatSQLString(Customer.CustomerGroupId)
                Else
                    sql += ", NULL"
                End If

                If Customer.FacilityDefaultId > -1 Then
                    sql += "," + FormatSQLString(Customer.FacilityDefaultId)
                Else
                    sql += ", NULL"
                End If

                If Customer.CarrierDefaultId > -1 Then
                    sql += "," + FormatSQLString(Customer.CarrierDefaultId)
                Else
                    sql += ", NULL"
                End If
                sql += "," + FormatSQLString(Customer.FinancialCharges)
                sql += "," + FormatSQLString(Customer.AccountStatusCode)

                sql += ")"

                contextCommand.CommandText = sql
                contextCommand.ExecuteNonQuery()

                result = True
            Catch ex As Exception
                ' These assignments are followed by a rethrow, so the caller receives the
                ' exception and never sees -1 returned.
                retValue = -1
                result = False
                Throw ex
            End Try
        Else
            ' The existing row's id is looked up by account number and written back into the
            ' caller's Customer object. UpdateCustomer then runs on the same command, so the
            ' passed object is changed as a side effect.
            Dim customerID As Integer = GetCustomerIdByAccountNumber(Customer.AccountNumber)
            Customer.Id = customerID
            UpdateCustomer(Customer, contextCommand)
        End If

        Return retValue

    End Function

    ''' <summary>
    ''' NodeType must be "Group", "Center" or "Store". Any other value leaves kind empty and skips
    ''' the group update, so the customer UPDATE ends in " WHERE  = id)" and fails. Errors are
    ''' caught and reported as False rather than thrown.
    ''' </summary>
    Public Function ApplySettings(ByVal NodeType As String, ByVal NodeId As Integer, ByVal ShippingMode As Byte, ByVal InvoicingMode As Byte, ByVal HasVendorManagement As Boolean) As Boolean

        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmdToExecute As New SqlCommand
        Dim kind As String = ""
        Dim sql As String = ""
        Dim result = False
        Select Case NodeType
            Case "Group"
                kind = "GroupId"
            Case "Center"
                kind = "CenterId"
            Case "Store"
                kind = "StoreId"
        End Select

        Try
            cnn.Open()
            cmdToExecute.Connection = cnn
            ' The group row and the customer rows are updated by two separate commands with no
            ' transaction around them. If the second command fails, the group keeps its new values
            ' while the method returns False.
            If NodeType = "Group" Then
                sql = "UPDATE tblCustomerGroups SET "
                sql += " ShippingMode = " & ShippingMode.ToString & ","
                sql += " InvoicingMode = " & InvoicingMode.ToString & ","
                ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and leaves False
                ' as 0.
                sql += " HasVendorManagement = " & Math.Abs(CInt(HasVendorManagement)).ToString
                sql += " WHERE GroupId = " & NodeId.ToString
                cmdToExecute.CommandText = sql
                cmdToExecute.ExecuteNonQuery()
            End If

            sql = " UPDATE tblCustomers SET "
            sql += " ShippingMode = " & ShippingMode.ToString & ","
            sql += " InvoicingMode = " & InvoicingMode.ToString
            ' Centers change only ShippingMode and InvoicingMode on their customers. Groups and
            ' stores also set HasVendorManagement.
            If NodeType <> "Center" Then
                sql += ",HasVendorManagement = " & Math.Abs(CInt(HasVendorManagement)).ToString
            End If
            ' Only customers whose CustomerId appears as a StoreId under the chosen node column
            ' are updated. For example, a Group call with NodeId 7 reaches every store whose
            ' GroupId is 7 in the view.
            sql += " WHERE CustomerId IN ( SELECT StoreId FROM qryCustomerCentersAndStores WHERE "
            sql += kind & " = " & NodeId.ToString & ")"

            cmdToExecute.CommandText = sql
            cmdToExecute.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            result = False
        Finally
            cnn.Close()
            cmdToExecute.Dispose()
            cnn.Dispose()
        End Try

        Return result


    End Function

    ''' <summary>
    ''' Passing -1 returns every row of qryCustomers. Any other value keeps only the rows with that
    ''' GroupId.
    ''' </summary>
    Public Function GetThinCustomers(ByVal CustomerGroupId As Integer) As List(Of ThinCustomer)
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmdToExecute As New SqlCommand
        Dim dtrResults As SqlDataReader
        Dim sql As String
        Dim retList As New List(Of ThinCustomer)
        Dim item As ThinCustomer

        sql = "SELECT * FROM qryCustomers "
        If CustomerGroupId <> -1 Then
            sql += " WHERE GroupId = " & CustomerGroupId.ToString
        End If

        ' The connection is opened before the Try block. An open failure therefore propagates
        ' directly, without running the Finally cleanup.
        cnn.Open()
        cmdToExecute.Connection = cnn
        cmdToExecute.CommandText = sql
        Try

            dtrResults = cmdToExecute.ExecuteReader()

            While dtrResults.Read()
                item = LoadThinCustomer(dtrResults)
                retList.Add(item)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection is closed and disposed.
            If dtrResults IsNot Nothing AndAlso Not dtrResults.IsClosed Then dtrResults.Close()
            cnn.Close()
            cnn.Dispose()
            cmdToExecute.Dispose()
        End Try

        Return retList


    End Function

    ''' <summary>
    ''' Returns only rows with CustomerType = 1, which InsertCustomer writes for final customers. A
    ''' group id of -1 returns final customers from all groups.
    ''' </summary>
    Public Function GetFinalCustomersByGroup(CustomerGroupId As Integer) As List(Of ThinCustomer)
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmdToExecute As New SqlCommand
        Dim dtrResults As SqlDataReader
        Dim sql As String
        Dim retList As New List(Of ThinCustomer)
        Dim item As ThinCustomer

        sql = "SELECT * FROM qryCustomers WHERE CustomerType = 1"
        If CustomerGroupId <> -1 Then
            sql += " AND GroupId = " & CustomerGroupId.ToString
        End If

        cnn.Open()
        cmdToExecute.Connection = cnn
        cmdToExecute.CommandText = sql
        Try

            dtrResults = cmdToExecute.ExecuteReader()

            While dtrResults.Read()
                item = LoadThinCustomer(dtrResults)
                retList.Add(item)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If dtrResults IsNot Nothing AndAlso Not dtrResults.IsClosed Then dtrResults.Close()
            cnn.Close()
            cnn.Dispose()
            cmdToExecute.Dispose()
        End Try

        Return retList


    End Function


#End Region

    ''' <summary>
    ''' Loads the customers whose ids are in the given list, in the order the view returns them.
    ''' </summary>
    Private Function GetThinCustomers(ByVal CustomerIds As List(Of Integer)) As List(Of ThinCustomer)
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmdToExecute As New SqlCommand
        Dim dtrResults As SqlDataReader
        Dim sql As String
        Dim retList As New List(Of ThinCustomer)
        Dim item As ThinCustomer
        Dim customerIdsToString As String = ""

        ' Builds a comma-separated id list. For example, ids 4, 9 and 12 give "4,9,12,", and the
        ' trailing comma is removed below to leave "4,9,12".
        For Each custId As Integer In CustomerIds
            customerIdsToString += custId.ToString() + ","
        Next
        ' An empty list skips the query and never opens a connection, so an empty list comes back.
        If customerIdsToString.Length > 0 Then
            customerIdsToString = customerIdsToString.Substring(0, customerIdsToString.Length - 1)
            sql = " SELECT * FROM qryCustomers "
            sql += " WHERE CustomerId IN (" & customerIdsToString & ")"
            cnn.Open()
            cmdToExecute.Connection = cnn
            cmdToExecute.CommandText = sql
            Try

                dtrResults = cmdToExecute.ExecuteReader()

                While dtrResults.Read()
                    item = LoadThinCustomer(dtrResults)
                    retList.Add(item)
                End While

            Catch ex As Exception
                Throw ex
            Finally
                If dtrResults IsNot Nothing AndAlso Not dtrResults.IsClosed Then dtrResults.Close()
                cnn.Close()
                cnn.Dispose()
                cmdToExecute.Dispose()
            End Try
        End If

        Return retList


    End Function
End Class

' Members of DBManagerCustomers that its callers (DBManagerSales, Carriers, Production, 096) use: a customer's group id and a customer by id.
Partial Public Class DBManagerCustomers
    Inherits DBManagerCommon

    ''' <summary>The customer's group, read on the caller's command (and transaction); Nothing when the customer has none.</summary>
    Public Function GetCustomerGroupId(ByVal CustomerId As Integer, ByVal Command As SqlCommand) As Integer?
        Dim CommandText As String = Command.CommandText
        Try
            Command.Parameters.Clear()
            Command.CommandText = "SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = @CustomerId"
            Command.Parameters.AddWithValue("@CustomerId", CustomerId)
            Dim Result As Object = Command.ExecuteScalar()
            If Result Is Nothing OrElse IsDBNull(Result) Then Return Nothing
            Return CInt(Result)
        Finally
            Command.Parameters.Clear()
            Command.CommandText = CommandText
        End Try
    End Function

    ''' <summary>
    ''' The customer with this id (tblCustomers through LoadCustomer); Nothing when none. Callers
    ''' passing an id (Carriers, Production, 096) reach this one, not the account-number overload.
    ''' </summary>
    Public Function GetCustomer(ByVal CustomerId As Integer) As JalriNo.BusinessEntities.Customer
        Using Connection As New SqlConnection(ConnString), Command As New SqlCommand("SELECT * FROM tblCustomers WHERE CustomerId = @CustomerId", Connection)
            Command.Parameters.AddWithValue("@CustomerId", CustomerId)
            Connection.Open()
            Using Reader As SqlDataReader = Command.ExecuteReader()
                If Reader.Read() Then Return LoadCustomer(Reader)
            End Using
        End Using
        Return Nothing
    End Function

End Class

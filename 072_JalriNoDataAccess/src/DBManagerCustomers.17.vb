Imports System.Data.SqlClient

' Members of DBManagerCustomers that DBManagerSales calls and no piece of the class defines.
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

End Class

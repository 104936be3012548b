' Customer-related data access for SQL Server, using the inherited ConnectionString, plus small
' data types used with it. Each query method opens its own connection, calls one stored procedure,
' and disposes everything before returning, so no state is shared between calls. The DSD checks
' turn a scalar result into a Boolean, and the customer lookups fill a new DataTable.
' SaveHardgoodSpecialUnitsByCustomerGroup instead builds an EXEC statement and runs it either
' alone or through a command the caller supplies.
Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Integration.Core
Imports JalriNo.Enums

Partial Public Class DataManagerCustomers
    Inherits DataManagerCommon

#Region "Sub-Classes"
    Public Class SearchCustomerRecipeIdentifiersParam
        Inherits SearchParam
        Public SearchText As String
        Public CustomerIds As String
        ''' <summary>
        ''' Held as a String, unlike the Integer group ids the methods below take.
        ''' </summary>
        Public CustomerGroupId As String
    End Class
#End Region
    Public Function IsDSDBehavior(ByVal CustomerGroupId As Integer) As Boolean
        Using cn As New SqlConnection(Me.ConnectionString)
            Using mySqlCommand As New SqlCommand("IsDSDBehavior", cn)
                mySqlCommand.CommandType = CommandType.StoredProcedure
                mySqlCommand.Parameters.AddWithValue("@CustomerGroupId", CustomerGroupId)
                mySqlCommand.Connection.Open()

                ' ExecuteScalar reads the first column of the first row; if there are no rows it
                ' yields Nothing, which converts to False, while a DBNull value throws
                ' InvalidCastException.
                Return CType(mySqlCommand.ExecuteScalar(), Boolean)
            End Using
        End Using
    End Function

    Public Function IsDSDBehaviorByStoreId(ByVal StoreId As Integer) As Boolean
        Using cn As New SqlConnection(Me.ConnectionString)
            Using mySqlCommand As New SqlCommand("IsDSDBehaviorByStoreId", cn)
                mySqlCommand.CommandType = CommandType.StoredProcedure
                mySqlCommand.Parameters.AddWithValue("@StoreId", StoreId)
                mySqlCommand.Connection.Open()

                ' Same conversion as IsDSDBehavior: no row gives False, and DBNull throws.
                Return CType(mySqlCommand.ExecuteScalar(), Boolean)
            End Using
        End Using
    End Function

    Public Structure CarrierDefinition
        ''' <summary>
        ''' Dim inside a Structure declares a public field.
        ''' </summary>
        Dim id As Integer
        Dim CarrierId As Integer
        Dim AccountNumber As String
        Dim CubicRate As Single
        Dim TruckLoadedRate As Single
        Dim Monday As String
        Dim Tuesday As String
        Dim Wednesday As String
        Dim Thursday As String
        Dim Friday As String
        Dim Saturday As String
        Dim Sunday As String
    End Structure
    Public Enum CustomerType
        ''' <summary>
        ''' -1 keeps All apart from the values 0 and 1.
        ''' </summary>
        All = -1
        Regular = 0
        ShippingOnly = 1
    End Enum
    Public Structure StockUpdate

        Public RecipeId As Integer
        Public Boxes As Integer
    End Structure

    Public Sub SaveHardgoodSpecialUnitsByCustomerGroup(ByVal GroupId As Integer, ByVal command As SqlCommand)
        ' GroupId is an Integer, so only digits and a minus sign reach the statement text.
        Dim query As Object = String.Format("EXEC [dbo].[SaveHardgoodSpecialUnitsCustomerGroup] {0}", GroupId)
        ' Without a command the statement runs on its own; otherwise the caller's command is
        ' passed to the inherited overload.
        If (IsNothing(command)) Then
            Me.ExecuteNonQuery(CStr(query))
        Else
            Me.ExecuteNonQuery(CStr(query), command)
        End If
    End Sub

    Public Function GetCustomersForOutputOrders() As DataTable
        Dim datatable As New DataTable()
        Using cn As New SqlConnection(Me.ConnectionString)
            Using myCommand As New SqlCommand("GetCustomersForOutputOrders", cn)
                myCommand.CommandType = CommandType.StoredProcedure
                myCommand.Connection.Open()

                Using da As New SqlDataAdapter(myCommand)
                    ' The connection is already open, so Fill leaves it open and the Using block
                    ' closes it; with no rows the table is returned empty.
                    da.Fill(datatable)
                End Using
            End Using
        End Using

        Return datatable
    End Function

    Public Function GetCustomerGroupBySalesPerson(ByVal SalesPersonId As Integer) As DataTable
        Dim datatable As New DataTable()
        Using cn As New SqlConnection(Me.ConnectionString)
            Using myCommand As New SqlCommand("GetCustomerGroupsBySalesPerson", cn)
                myCommand.CommandType = CommandType.StoredProcedure
                myCommand.Parameters.AddWithValue("@SalesPersonId", SalesPersonId)
                myCommand.Connection.Open()

                Using da As New SqlDataAdapter(myCommand)
                    ' As above, with one parameter; an unknown salesperson yields an empty table.
                    da.Fill(datatable)
                End Using
            End Using
        End Using

        Return datatable
    End Function

End Class

' Gives data access to external-interface data through the connection string passed to
' DBManagerCommon, and its one query returns every row and column of tblEDIInternalVendorAccounts
' as a DataTable through the inherited GetDataTable.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums

Public Class DBManagerExternalInterfaces
    Inherits DBManagerCommon

    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub



    Public Function GetEDIInternalVendorAccountsDateTable() As DataTable
        Dim sqlQuery = "SELECT * FROM tblEDIInternalVendorAccounts"
        Return GetDataTable(sqlQuery)
    End Function
#Region "Suppliers"


#End Region

#Region ""

#End Region

#Region "GreenhouseBins"

#End Region

End Class

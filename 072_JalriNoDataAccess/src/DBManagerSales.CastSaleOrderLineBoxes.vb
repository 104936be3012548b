' Turns one sale-order-line-box data row into a SaleOrderLineBox, passing each column through the
' inherited Cast helper and then a Visual Basic conversion so Option Strict accepts each typed
' assignment.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' The row must hold all six columns read below, because indexing a DataRow by a missing column
    ''' name throws.
    ''' </summary>
    Private Function CastSaleOrderLineBoxes(ByVal y As DataRow) As SaleOrderLineBox
        Dim box As New SaleOrderLineBox
        box.Id = CInt(Cast(y("OrderLineBoxId"), TypeCode.Int32, False))
        box.LineId = CInt(Cast(y("LineId"), TypeCode.Int32, False))
        box.BoxCode = CStr(Cast(y("BoxCode"), TypeCode.String, False))
        box.BoxSizeCode = CStr(Cast(y("BoxSizeCode"), TypeCode.String, False))
        ' The DateCreated column fills CreationDate, so the column and property names differ only
        ' here.
        box.CreationDate = CDate(Cast(y("DateCreated"), TypeCode.DateTime, False))
        box.DateModified = CDate(Cast(y("DateModified"), TypeCode.DateTime, False))

        Return box
    End Function

End Class

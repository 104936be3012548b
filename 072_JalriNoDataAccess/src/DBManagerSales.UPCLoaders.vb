' Partial DBManagerSales helpers that turn one data-reader row into a UPCLabel holding number,
' pull date, retail price and name. For non-combo rows both loaders copy the plain UPC, PullDate
' and RetailPrice columns. For combo rows they prefer the matching Box column and otherwise fall
' back to part of the delimited plain column. LoadUPCLabel takes the combo choice from its caller
' and also fills comments, while LoadUPCBox reads the choice from the row's IsCombo column. Their
' fallbacks differ: LoadUPCLabel blanks multi-part UPC and price values, while LoadUPCBox keeps
' the first part.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region "Private Methods"

    ''' <summary>
    ''' The caller decides the combo path, so the row must carry the Box columns whenever IsCombo is
    ''' True, plus UPCComments and UPCName in every case.
    ''' </summary>
    Private Function LoadUPCLabel(ByVal DataReader As Data.IDataReader, ByVal IsCombo As Boolean) As UPCLabel
        Dim oUPCLabel As New UPCLabel
        ' Separator used to split the plain UPC, PullDate and RetailPrice columns when a combo row
        ' has no Box value.
        Dim delimiter As Char = Chr(166)
        If IsCombo Then
            If Not DataReader("UPCBox") Is DBNull.Value Then
                oUPCLabel.Number = Cast(DataReader("UPCBox"), TypeCode.String, False).Trim
            Else
                ' The fallback is taken only when splitting yields a single part; a value of A,
                ' the delimiter, then B yields two parts, so Number becomes empty rather than A.
                If DataReader("UPC") IsNot DBNull.Value AndAlso DataReader("UPC").ToString().Split(delimiter).Length = 1 Then
                    oUPCLabel.Number = Cast(DataReader("UPC").ToString().Split(delimiter)(0), TypeCode.String, False).Trim
                Else
                    oUPCLabel.Number = ""
                End If
            End If

            If Not DataReader("PullDateBox") Is DBNull.Value Then
                oUPCLabel.PullDate = Cast(DataReader("PullDateBox"), TypeCode.String, False).Trim
            Else
                If Not DataReader("PullDate") Is DBNull.Value Then
                    ' Unlike UPC and price, the pull date keeps the first part even when several
                    ' are present.
                    oUPCLabel.PullDate = Cast(DataReader("PullDate").ToString().Split(delimiter)(0), TypeCode.String, False).Trim

                Else
                    oUPCLabel.PullDate = ""
                End If
            End If

            If Not DataReader("RetailPriceBox") Is DBNull.Value Then
                oUPCLabel.RetailPrice = Cast(DataReader("RetailPriceBox"), TypeCode.String, False).Trim
            Else
                ' Same single-part rule as the UPC fallback: a multi-part price gives an empty
                ' RetailPrice.
                If DataReader("RetailPrice") IsNot DBNull.Value AndAlso DataReader("RetailPrice").ToString().Split(delimiter).Length = 1 Then
                    oUPCLabel.RetailPrice = Cast(DataReader("RetailPrice").ToString().Split(delimiter)(0), TypeCode.String, False).Trim
                Else
                    oUPCLabel.RetailPrice = ""
                End If
            End If

        Else
            ' Non-combo rows read the plain columns directly, with no DBNull check or splitting.
            oUPCLabel.Number = Cast(DataReader("UPC"), TypeCode.String, False).Trim
            oUPCLabel.PullDate = Cast(DataReader("PullDate"), TypeCode.String, False).Trim
            oUPCLabel.RetailPrice = Cast(DataReader("RetailPrice"), TypeCode.String, False).Trim

        End If
        ' Read for both paths and, unlike the label fields, not trimmed.
        oUPCLabel.Comments = Cast(DataReader("UPCComments"), TypeCode.String, False)
        oUPCLabel.Name = Cast(DataReader("UPCName"), TypeCode.String, False)

        Return oUPCLabel
    End Function
    Private Function LoadUPCBox(ByVal DataReader As Data.IDataReader) As UPCLabel
        Dim oUPC As New UPCLabel
        ' The combo flag comes from the row itself; it must parse as an integer, and any nonzero
        ' value takes the Box-column path.
        Dim combo As Integer = Integer.Parse(DataReader("IsCombo"))
        ' Name is trimmed, and becomes empty on DBNull.
        If Not DataReader("Name") Is DBNull.Value Then
            oUPC.Name = DataReader("Name").ToString().Trim
        Else
            oUPC.Name = ""
        End If

        If combo = 0 Then
            oUPC.Number = Cast(DataReader("UPC"), TypeCode.String, False).Trim
            oUPC.PullDate = Cast(DataReader("PullDate"), TypeCode.String, False).Trim
            oUPC.RetailPrice = Cast(DataReader("RetailPrice"), TypeCode.String, False).Trim
        Else
            If Not DataReader("UPCBox") Is DBNull.Value Then
                oUPC.Number = Cast(DataReader("UPCBox"), TypeCode.String, False).Trim
            Else
                If Not DataReader("UPC") Is DBNull.Value Then
                    ' Keeps the first ¦-separated part even when there are several, so A¦B gives A
                    ' where LoadUPCLabel would leave Number empty.
                    oUPC.Number = Cast(DataReader("UPC").ToString.Split("¦"c)(0), TypeCode.String, False).Trim
                Else
                    oUPC.Number = ""
                End If

            End If

            If Not DataReader("PullDateBox") Is DBNull.Value Then
                oUPC.PullDate = Cast(DataReader("PullDateBox"), TypeCode.String, False).Trim
            Else
                If Not DataReader("PullDate") Is DBNull.Value Then
                    oUPC.PullDate = Cast(DataReader("PullDate").ToString.Split("¦"c)(0), TypeCode.String, False).Trim
                Else
                    oUPC.PullDate = ""
                End If

            End If

            ' Same order as the other fields: Box column first, then the first part of the plain
            ' column, then empty.
            If Not DataReader("RetailPriceBox") Is DBNull.Value Then
                oUPC.RetailPrice = Cast(DataReader("RetailPriceBox"), TypeCode.String, False).Trim
            Else
                If Not DataReader("RetailPrice") Is DBNull.Value Then
                    oUPC.RetailPrice = Cast(DataReader("RetailPrice").ToString.Split("¦"c)(0), TypeCode.String, False).Trim
                Else
                    oUPC.RetailPrice = ""
                End If

            End If
        End If

        Return oUPC
    End Function
#End Region

End Class

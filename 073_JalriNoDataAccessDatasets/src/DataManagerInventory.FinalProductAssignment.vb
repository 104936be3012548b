' Finds final product boxes whose product attributes match a sale order line and assigns chosen
' boxes to that line. Both GetUnassignedFinalProductBoxes overloads load the line through
' DataManagerSales.GetOrderLines and turn its fields into SQL predicates over
' qryFinalProductInventory. One overload narrows the result with free text, the other with a
' single field and value. AssignFinalProductBoxes fetches the candidates for the line, keeps only
' the requested ids found among them, and writes the line id to tblFinalProductInventory in one
' UPDATE.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Enums

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "Final Product Assignment"
    Public Function GetUnassignedFinalProductBoxes(ByVal SaleOrderLineId As Integer, ByVal SearchText As String) As DataTable
        Dim MngrSales As New DataManagerSales(Me.ConnectionString)
        Dim sSQL As String = ""
        ' If the id matches no order line, Rows(0) throws instead of returning an empty table.
        Dim SOLine As DataRow = MngrSales.GetOrderLines(SaleOrderLineId.ToString).Rows(0)

        sSQL &= " SELECT * FROM qryFinalProductInventory WHERE "
        ' Boxes already tied to this line are left out; the opening parenthesis groups all product
        ' predicates and is closed after the combo fields.
        sSQL &= " AssignedLineId <> " & SaleOrderLineId.ToString & " AND ("
        sSQL &= " RecipeId = " & SOLine.Item("RecipeId").ToString & " AND "
        sSQL &= " Pack = " & SOLine.Item("Pack").ToString & " AND "
        sSQL &= " PackUnit = " & SOLine.Item("PackUnit").ToString & " AND "
        sSQL &= " BoxCode = " & DataManagerGeneral.FormatSQLString(SOLine.Item("BoxCode").ToString)

        ' IS is chosen when the line value is DBNull, because = never matches a NULL in SQL; the
        ' operand text comes from FormatSQLString.
        sSQL &= " AND Name " & IIf(SOLine.Item("Name") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("Name")) & " AND "
        sSQL &= " UPC " & IIf(SOLine.Item("UPC") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("UPC")) & " AND "
        sSQL &= " RetailPrice  " & IIf(SOLine.Item("RetailPrice") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("RetailPrice")) & " AND "
        sSQL &= " Slot " & IIf(SOLine.Item("Slot") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("Slot")) & " AND "
        sSQL &= " PullDate " & IIf(SOLine.Item("PullDate") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("PullDate"))

        ' Combo lines must also match the four box-level label fields; other lines ignore them.
        If SOLine.Item("IsCombo") Then
            sSQL &= " AND UPCName " & IIf(SOLine.Item("UPCName") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("UPCName")) & " AND "
            sSQL &= " UPCBox " & IIf(SOLine.Item("UPCBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("UPCBox")) & " AND "
            sSQL &= " RetailPriceBox " & IIf(SOLine.Item("RetailPriceBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("RetailPriceBox")) & " AND "
            sSQL &= " PullDateBox " & IIf(SOLine.Item("PullDateBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("PullDateBox"))
        End If

        sSQL &= ") "


        ' Free text is matched as a substring of any of five columns, joined by OR. Quotes are
        ' doubled first, so O'Neil becomes '%O''Neil%'.
        If SearchText <> "" Then
            Dim SafeText As String = Replace(SearchText, "'", "''")
            sSQL &= " AND  ( CONVERT(varchar, BoxId) LIKE '%" & SafeText & "%' OR "
            sSQL &= " CONVERT(varchar, InvoiceId) LIKE '%" & SafeText & "%' OR "
            sSQL &= " PONumber LIKE '%" & SafeText & "%' OR "
            sSQL &= " Customer LIKE '%" & SafeText & "%' OR "
            sSQL &= " StorageZone LIKE '%" & SafeText & "%' ) "
        End If

        Return Me.GetDataTable(sSQL)
    End Function
    ''' <summary>
    ''' SearchField picks the filter mode: a day range for the two date columns, otherwise an exact
    ''' match on the named column.
    ''' </summary>
    Public Function GetUnassignedFinalProductBoxes(ByVal SaleOrderLineId As Integer, ByVal SearchField As String, ByVal SearchParam As String) As DataTable
        Dim MngrSales As New DataManagerSales(Me.ConnectionString)
        Dim sSQL As String = ""
        Dim SOLine As DataRow = MngrSales.GetOrderLines(SaleOrderLineId.ToString).Rows(0)

        sSQL &= " SELECT * FROM qryFinalProductInventory WHERE "
        sSQL &= " AssignedLineId <> " & SaleOrderLineId.ToString & " AND ("
        sSQL &= " RecipeId = " & SOLine.Item("RecipeId").ToString & " AND "
        sSQL &= " Pack = " & SOLine.Item("Pack").ToString & " AND "
        sSQL &= " PackUnit = " & SOLine.Item("PackUnit").ToString & " AND "
        sSQL &= " BoxCode = " & DataManagerGeneral.FormatSQLString(SOLine.Item("BoxCode").ToString)

        sSQL &= " AND Name " & IIf(SOLine.Item("Name") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("Name")) & " AND "
        sSQL &= " UPC " & IIf(SOLine.Item("UPC") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("UPC")) & " AND "
        sSQL &= " RetailPrice  " & IIf(SOLine.Item("RetailPrice") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("RetailPrice")) & " AND "
        sSQL &= " Slot " & IIf(SOLine.Item("Slot") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("Slot")) & " AND "
        sSQL &= " PullDate " & IIf(SOLine.Item("PullDate") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("PullDate"))
        If SOLine.Item("IsCombo") Then
            sSQL &= " AND UPCName " & IIf(SOLine.Item("UPCName") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("UPCName")) & " AND "
            sSQL &= " UPCBox " & IIf(SOLine.Item("UPCBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("UPCBox")) & " AND "
            sSQL &= " RetailPriceBox " & IIf(SOLine.Item("RetailPriceBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("RetailPriceBox")) & " AND "
            sSQL &= " PullDateBox " & IIf(SOLine.Item("PullDateBox") Is DBNull.Value, " IS ", " = ") & DataManagerGeneral.FormatSQLString(SOLine.Item("PullDateBox"))
        End If

        sSQL &= ") "

        Select Case SearchField
            ' Only these two exact names reach this branch, so SearchField can be written into the
            ' SQL unquoted; the query then runs at the final Return.
            Case "DueDate", "DateCreated"
                Dim SafeParam As String = Replace(SearchParam, "'", "''")
                ' SearchParam is taken as a bare day and the range spans it, e.g. "X" gives >=
                ' 'X 00:00' AND < one day after 'X 00:00'.
                sSQL &= " AND " & SearchField & " >= '" & SafeParam & " 00:00' AND " & SearchField & " < DATEADD(day, 1, '" & SafeParam & " 00:00')"
            Case Else
                ' Any other name is bracket-quoted and the value is bound as a parameter. This
                ' branch opens its own connection and returns, so it never reaches the final
                ' GetDataTable call.
                sSQL &= " AND " & QuoteColumnName(SearchField) & " = @SearchParam"
                Using Cnx As New SqlConnection(Me.ConnectionString)
                    Using Cmm As New SqlCommand(sSQL, Cnx)
                        ' AddWithValue infers the parameter type from the String, so the column is
                        ' compared against a string value.
                        Cmm.Parameters.AddWithValue("@SearchParam", SearchParam)
                        Dim Result As New DataTable()
                        Using Adapter As New SqlDataAdapter(Cmm)
                            Adapter.Fill(Result)
                        End Using
                        Return Result
                    End Using
                End Using
        End Select

        Return Me.GetDataTable(sSQL)
    End Function
    ''' <summary>
    ''' Closing brackets are doubled so the name stays one identifier, e.g. PO]X gives [PO]]X];
    ''' Nothing gives [].
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal ColumnName As String) As String
        Return "[" & If(ColumnName, "").Replace("]", "]]") & "]"
    End Function
    ''' <summary>
    ''' BoxIds is changed in place: ids not among the line's candidates are removed, so the caller
    ''' sees which boxes were kept. Returns False when none remain or the UPDATE throws.
    ''' </summary>
    Public Function AssignFinalProductBoxes(ByVal SaleOrderLineId As Integer, ByRef BoxIds As System.Collections.Generic.List(Of Integer)) As Boolean
        Dim Cnx As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim Cmm As SqlClient.SqlCommand

        ' Candidates come from the overload that takes only the line id, so no search filter
        ' applies here.
        Dim Boxes As DataTable = GetUnassignedFinalProductBoxes(SaleOrderLineId)

        Dim sSQL As String = ""
        Dim sIds As String = ""
        Dim Ok As Boolean = False

        ' Loops over a copy because removing items from BoxIds while enumerating it directly would
        ' throw.
        For Each BoxId As Integer In New List(Of Integer)(BoxIds)
            ' COUNT over the matching rows of the candidate table; zero means the id is not
            ' available for this line. A duplicate id stays in the list and appears twice in the
            ' IN list.
            If Boxes.Compute("COUNT(BoxId)", "BoxId = " & BoxId.ToString) <= 0 Then
                'Remove Invalid BoxIds
                BoxIds.Remove(BoxId)
            Else
                sIds &= BoxId.ToString & ","
            End If
        Next

        ' With no valid ids, no SQL is run.
        If BoxIds.Count <= 0 Then Return False

        ' Drops the trailing comma, so 3,7, becomes 3,7.
        sIds = sIds.Substring(0, sIds.Length - 1)

        ' The ids are Integers, so the IN list holds only digits and commas.
        sSQL = " UPDATE tblFinalProductInventory SET LineId = " & SaleOrderLineId.ToString
        sSQL &= " WHERE BoxId IN(" & sIds & ")"

        ' The connection opens before the Try, so a failure to open reaches the caller as an
        ' exception rather than False.
        Cnx.Open()
        Cmm = New SqlClient.SqlCommand(sSQL, Cnx)

        ' Any error during the update is turned into False; the connection and command are
        ' released either way.
        Try
            Cmm.ExecuteNonQuery()
            Ok = True
        Catch ex As Exception
            Ok = False
        Finally
            Cnx.Close()
            Cnx.Dispose()
            Cmm.Dispose()
        End Try

        Return Ok
    End Function
#End Region


End Class

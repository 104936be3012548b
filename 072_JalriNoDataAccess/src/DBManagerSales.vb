' Replaces the product on a standing order request line, records what changed, and rewrites the
' line's product columns. The incoming product is saved first through a products manager. The
' line's stored product supplies the old values that each change is compared against. If the box
' code differs, the box's hardgoods rows are deleted before the changes are compared. The change
' report items are saved under the request's current Version, read on the same command. Afterwards
' the line row is updated. With a line id of -1, only the product save happens.
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Sales.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Products.BusinessEntities.ProductSearches
Imports JalriNo.Orders.BusinessEntities
Imports LZStringCSharp
Imports JalriNo.Infra.ServiceBus.Enums
Imports Microsoft.ServiceBus
Imports Microsoft.ServiceBus.Messaging
Imports JalriNo.Sales.BusinessEntities.Enums
Imports Newtonsoft.Json
Imports JalriNo.BusinessEntities.Costing
Imports JalriNo.Common.BusinessEntities.Standards

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Passes the connection string to DBManagerCommon, which exposes it as ConnString to the
    ''' methods below.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region "Product Substitution"

    ''' <summary>
    ''' Returns the product as saved. If SORLineId is set but product is Nothing, nothing runs and
    ''' Nothing is returned. Any failure is rethrown as a plain Exception that carries only the
    ''' message.
    ''' </summary>
    Public Function SubstituteSORLine(product As Product, ByVal SORLineId As Integer, ByVal comments As String) As Product

        Dim cnn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim modificationReports As New List(Of ModificationReportItem)
        Dim modificationReport As ModificationReportItem
        Dim productManager As New DBManagerProducts(ConnString)
        Dim hardgoodsManager As New DBManagerHardgoods(connectionString)

        Dim sorLine As StandingOrderRequestLine
        Dim query As String = String.Empty

        Dim obj As Object

        ' Stays -1 when the Version query returns nothing, and the report items are then saved
        ' with -1.
        Dim version As Integer = -1

        Try

            If SORLineId <> -1 Then

                If product IsNot Nothing Then

                    Dim prevIntegrationCode As String = String.Empty

                    ' Fetched before the save, so sorLine.Product keeps the line's old recipe,
                    ' name, box and codes for every comparison below.
                    sorLine = GetStandingOrderRequestLine(SORLineId)

                    product = productManager.SaveProduct(product)
                    ' Read after SaveProduct, so this holds the new product's code, not the line's
                    ' old one. It tags every field-level report item.
                    prevIntegrationCode = product.IntegrationCode

                    ' On a box change, the connection is opened here and the box is reloaded by
                    ' code. The line's old box hardgoods are then deleted through cmm.
                    If product.Box.BoxCode <> sorLine.Product.Box.BoxCode Then
                        cnn.Open()
                        cmm.Connection = cnn

                        product.Box = hardgoodsManager.GetBox(product.Box.BoxCode)

                        DeleteSORLineBoxHardgoods(sorLine.SORLineBox, cmm, 1)
                        ' Clears only the in-memory line. The table's box column is rewritten by
                        ' the UPDATE below.
                        sorLine.SORLineBox = Nothing
                    End If

                    ' Added on every substitution, even when the old and new recipe ids are equal,
                    ' so a substitution always leaves at least one report item.
                    modificationReport = New ModificationReportItem
                    modificationReport.Id = sorLine.StandingOrderRequestId
                    modificationReport.FieldName = "SOR Line Product Substituted"
                    modificationReport.OldValue = "Recipe: " & sorLine.Product.Id.ToString
                    modificationReport.NewValue = "Recipe: " & product.Id.ToString
                    modificationReport.CreatedBy = product.ModifiedBy
                    modificationReport.LineId = sorLine.Id
                    modificationReports.Add(modificationReport)

                    ' Compared after trimming, so "Rush " against "Rush" adds no entry.
                    If comments.Trim() <> sorLine.LineComment.Trim() Then
                        modificationReport = New ModificationReportItem
                        modificationReport.Id = sorLine.StandingOrderRequestId
                        modificationReport.LineId = sorLine.Id
                        modificationReport.Product = prevIntegrationCode
                        modificationReport.FieldName = "Comments"
                        modificationReport.OldValue = sorLine.LineComment.Trim()
                        modificationReport.NewValue = comments.Trim()
                        modificationReport.CreatedBy = product.ModifiedBy
                        modificationReports.Add(modificationReport)
                    End If

                    If product.IntegrationCode <> sorLine.Product.IntegrationCode Then
                        modificationReport = New ModificationReportItem
                        modificationReport.Id = sorLine.StandingOrderRequestId
                        modificationReport.LineId = sorLine.Id
                        modificationReport.Product = prevIntegrationCode
                        modificationReport.FieldName = "IntegrationCode"
                        modificationReport.OldValue = sorLine.Product.IntegrationCode
                        modificationReport.NewValue = product.IntegrationCode
                        modificationReport.CreatedBy = product.ModifiedBy
                        modificationReports.Add(modificationReport)
                    End If

                    If product.Name <> sorLine.Product.Name Then
                        modificationReport = New ModificationReportItem
                        modificationReport.Id = sorLine.StandingOrderRequestId
                        modificationReport.LineId = sorLine.Id
                        modificationReport.Product = prevIntegrationCode
                        modificationReport.FieldName = "Name"
                        modificationReport.OldValue = sorLine.Product.Name
                        modificationReport.NewValue = product.Name
                        modificationReport.CreatedBy = product.ModifiedBy
                        modificationReports.Add(modificationReport)
                    End If

                    ' DefaultManufacture is stored as text via CStr on both sides.
                    If product.DefaultManufacture <> sorLine.Product.DefaultManufacture Then
                        modificationReport = New ModificationReportItem
                        modificationReport.Id = sorLine.StandingOrderRequestId
                        modificationReport.LineId = sorLine.Id
                        modificationReport.Product = prevIntegrationCode
                        modificationReport.FieldName = "DefaultManufacture"
                        modificationReport.OldValue = CStr(sorLine.Product.DefaultManufacture)
                        modificationReport.NewValue = CStr(product.DefaultManufacture)
                        modificationReport.CreatedBy = product.ModifiedBy
                        modificationReports.Add(modificationReport)
                    End If

                    ' product.Box may have been replaced by the reloaded box above, so this check
                    ' uses the reloaded BoxCode.
                    If product.Box.BoxCode <> sorLine.Product.Box.BoxCode Then
                        modificationReport = New ModificationReportItem
                        modificationReport.Id = sorLine.StandingOrderRequestId
                        modificationReport.LineId = sorLine.Id
                        modificationReport.Product = prevIntegrationCode
                        modificationReport.FieldName = "BoxCode"
                        modificationReport.OldValue = sorLine.Product.Box.BoxCode
                        modificationReport.NewValue = product.Box.BoxCode
                        modificationReport.CreatedBy = product.ModifiedBy
                        modificationReports.Add(modificationReport)
                    End If

                    ' Skips Open when the box branch already opened the connection, because
                    ' opening it twice would throw.
                    If cnn.State <> ConnectionState.Open Then
                        cnn.Open()
                    End If
                    cmm.Connection = cnn

                    ' The request id is an integer formatted into the SQL text.
                    cmm.CommandText = String.Format(" SELECT Version FROM tblStandingOrderRequest WHERE StandingOrderRequestId = {0}", sorLine.StandingOrderRequestId)
                    obj = cmm.ExecuteScalar()

                    If obj IsNot Nothing Then
                        version = Convert.ToInt32(obj)
                    End If

                    ' Uses the same open command, so the report rows are written on the connection
                    ' that runs the UPDATE.
                    SaveSORequestModificationReportItems(modificationReports, version, cmm)

                    ' Computed from the saved product. When it is Nothing, the Stems parameter
                    ' below becomes DBNull.
                    Dim stems As Object = GetStems(product, cmm)

                    query = " UPDATE tblStandingOrderRequestLines SET ProductCategoryId = @ProductCategoryId, Name = @Name, BoxCode = @BoxCode, Stems = @Stems, Pack = @Pack WHERE StandingOrderRequestLineId = @StandingOrderRequestLineId"

                    cmm.CommandText = query
                    ' The command was reused by the Version query and the helper calls, so
                    ' leftover parameters are cleared before the UPDATE.
                    cmm.Parameters.Clear()
                    cmm.Parameters.AddWithValue("@ProductCategoryId", product.ProductCategory.Id)
                    ' The If(..., DBNull.Value) forms send NULL when Name or BoxCode is Nothing,
                    ' because AddWithValue cannot send Nothing as NULL.
                    cmm.Parameters.AddWithValue("@Name", If(product.Name, CObj(DBNull.Value)))
                    cmm.Parameters.AddWithValue("@BoxCode", If(product.Box.BoxCode, CObj(DBNull.Value)))
                    cmm.Parameters.AddWithValue("@Stems", If(stems, DBNull.Value))
                    cmm.Parameters.AddWithValue("@Pack", product.Pack)
                    ' The UPDATE changes only category, name, box, stems and pack. Comments are
                    ' reported above but not written to this row.
                    cmm.Parameters.AddWithValue("@StandingOrderRequestLineId", sorLine.Id)
                    cmm.ExecuteNonQuery()

                End If

            Else
                ' With no line, the product is only saved and no report or line change is made.
                product = productManager.SaveProduct(product)
            End If


        Catch ex As Exception
            product = Nothing
            Throw New Exception(ex.Message)
        Finally
            ' Runs on every path, including the no-line path where the connection was never
            ' opened; Close on an unopened SqlConnection is allowed.
            cnn.Close()
            cnn.Dispose()
            cmm.Dispose()
        End Try

        Return product

    End Function

#End Region

End Class

' Writes one flower order shipment to tblFlowerOrderShipments, inserting a new row when the
' shipment's Id is -1 and otherwise updating the row with that Id. Each call opens its own
' connection and closes it in the Finally block. The SQL mixes literal values formatted by
' FormatSQLString with parameters for the three free-text fields. The function returns the
' shipment object that was saved.
Imports JalriNo.BusinessEntities.Interfaces
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess.Exceptions
Imports System.Data.SqlClient
Imports GalviNor.Core.Exceptions
Imports GalviNor.Core.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "FlowerOrderShipments"
    ''' <summary>
    ''' Returns the object produced by DeepClone, carrying the new Id, on insert; on update it
    ''' returns the argument unchanged.
    ''' </summary>
    Public Function SaveFlowerOrderShipment(ByVal FlowerOrderShipment As ThinFlowerOrderShipment) As ThinFlowerOrderShipment

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        cn.Open()
        cmd.Connection = cn
        Try
            If FlowerOrderShipment.Id = -1 Then
                ' The new Id is assigned to the object DeepClone returns, and that object is what
                ' the function returns.
                FlowerOrderShipment = FlowerOrderShipment.DeepClone()
                ' The key is fetched before the INSERT and written into VALUES as a literal, so
                ' the row and the returned object share the same Id.
                FlowerOrderShipment.Id = GetNextID("tblFlowerOrderShipments", "FlowerOrderShipmentId")
                ' The VALUES list is left open after @Comments. The four branches below append the
                ' last four columns in the order ForeignId, OwnerCompanyId, DateTransferred,
                ' SentToCompanyId, and the last branch closes the parenthesis.
                cmd.CommandText = "INSERT INTO tblFlowerOrderShipments " + _
                                  "( FlowerOrderShipmentId,AWBNumber,CargoAgencyId,CarrierId,DateCreated,CreatedBy,ShipmentDate,DestinationCompanyId,AgencyCost,CarrierCost,Comments,ForeignId,OwnerCompanyId,DateTransferred,SentToCompanyId) VALUES (" _
                                   + FormatSQLString(FlowerOrderShipment.Id) + ", @AWBNumber, " + FormatSQLString(FlowerOrderShipment.Vendor.Id) + ", " + FormatSQLString(FlowerOrderShipment.Carrier.Id) + ", " + FormatSQLString(FlowerOrderShipment.DateCreated) + ", @CreatedBy, " + FormatSQLString(FlowerOrderShipment.ShipmentDate) + ", " + FormatSQLString(FlowerOrderShipment.Company.Id) + ", " + FormatSQLString(FlowerOrderShipment.AgencyCost) + ", " + FormatSQLString(FlowerOrderShipment.CarrierCost) + ", @Comments, "
                ' Only AWBNumber, CreatedBy and Comments go in as parameters; all other values are
                ' inlined as text.
                cmd.Parameters.AddWithValue("@AWBNumber", ToDbValue(FlowerOrderShipment.AWBNumber))
                cmd.Parameters.AddWithValue("@CreatedBy", ToDbValue(FlowerOrderShipment.CreatedBy))
                cmd.Parameters.AddWithValue("@Comments", ToDbValue(FlowerOrderShipment.Comments))

                ' A negative ForeignId means none and is stored as NULL. For example, -1 appends
                ' "NULL, ".
                If FlowerOrderShipment.ForeignId >= 0 Then
                    cmd.CommandText += FormatSQLString(FlowerOrderShipment.ForeignId) + ", "
                Else
                    cmd.CommandText += "NULL, "
                End If

                If FlowerOrderShipment.OwnerId >= 0 Then
                    cmd.CommandText += FormatSQLString(FlowerOrderShipment.OwnerId) + ", "
                Else
                    cmd.CommandText += "NULL, "
                End If

                ' An unset date, equal to Nothing, is stored as NULL rather than as the minimum
                ' date.
                If FlowerOrderShipment.DateTransferred <> Nothing Then
                    cmd.CommandText += FormatSQLString(FlowerOrderShipment.DateTransferred) + ", "
                Else
                    cmd.CommandText += "NULL, "
                End If

                If FlowerOrderShipment.SenToCompanyId >= 0 Then
                    cmd.CommandText += FormatSQLString(FlowerOrderShipment.SenToCompanyId) + ") "
                Else
                    cmd.CommandText += "NULL) "
                End If

                cmd.ExecuteNonQuery()
            Else
                ' CreatedBy, DateCreated, ForeignId, OwnerCompanyId and DateTransferred are set
                ' only on insert and are left untouched here. A negative SenToCompanyId becomes
                ' NULL, the same as on insert.
                cmd.CommandText = "UPDATE tblFlowerOrderShipments SET " + _
                                  " AWBNumber = @AWBNumber," + _
                                  " CargoAgencyId = " + FormatSQLString(FlowerOrderShipment.Vendor.Id) + "," + _
                                  " CarrierId = " + FormatSQLString(FlowerOrderShipment.Carrier.Id) + "," + _
                                  " DestinationCompanyId = " + FormatSQLString(FlowerOrderShipment.Company.Id) + "," + _
                                   " Comments = @Comments," + _
                                  " ShipmentDate = " + FormatSQLString(FlowerOrderShipment.ShipmentDate) + "," + _
                                  " AgencyCost = " + FormatSQLString(FlowerOrderShipment.AgencyCost) + "," + _
                                  " CarrierCost = " + FormatSQLString(FlowerOrderShipment.CarrierCost) + ", " + _
                                  " SentToCompanyId = " + If(FlowerOrderShipment.SenToCompanyId >= 0, FormatSQLString(FlowerOrderShipment.SenToCompanyId), "NULL") + " " + _
                                  " WHERE FlowerOrderShipmentId = " + FormatSQLString(FlowerOrderShipment.Id)
                ' Only two parameters are needed because CreatedBy does not appear in the UPDATE
                ' text.
                cmd.Parameters.AddWithValue("@AWBNumber", ToDbValue(FlowerOrderShipment.AWBNumber))
                cmd.Parameters.AddWithValue("@Comments", ToDbValue(FlowerOrderShipment.Comments))
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure, so the connection is released even when
            ' ExecuteNonQuery throws.
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return FlowerOrderShipment
    End Function

#End Region
End Class

#Region " Imports "

Imports System
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports GalviNor.Core.Win.DataAccess

#End Region

#Region " Factories "

Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon

#Region " Methods "

#Region " Methods: Containers "

    ''' <summary>
    ''' Writes a container's editable fields back to tblContainers and stamps DateTransferred with
    ''' the server's clock. A container with no matching row updates nothing and raises no error.
    ''' </summary>
    Public Sub UpdateContainer(ByVal Container As Container)
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim strSQL As String = "UPDATE tblContainers SET"

        ' Each value passes through FormatSQLString. The statement is built before the Try, so a
        ' Container whose Category or Material is Nothing throws a NullReferenceException before
        ' the connection is opened.
        strSQL += " Name = " + DBManagerCommon.FormatSQLString(Container.Name)
        strSQL += ", VendorId = " + DBManagerCommon.FormatSQLString(Container.VendorId)
        strSQL += ", VendorCode = " + DBManagerCommon.FormatSQLString(Container.VendorCode)
        strSQL += ", Cost = " + DBManagerCommon.FormatSQLString(Container.Cost)
        strSQL += ", CategoryId = " + DBManagerCommon.FormatSQLString(Container.Category.Id)
        strSQL += ", Width = " + DBManagerCommon.FormatSQLString(Container.Width)
        strSQL += ", Height = " + DBManagerCommon.FormatSQLString(Container.Height)
        strSQL += ", Diameter = " + DBManagerCommon.FormatSQLString(Container.Diameter)
        strSQL += ", BqCode = " + DBManagerCommon.FormatSQLString(Container.BqCode)
        strSQL += ", MaterialId = " + DBManagerCommon.FormatSQLString(Container.Material.Id)

        ' Description is compared with DBNull so that an absent description is stored as SQL NULL
        ' rather than as formatted text.
        If Container.Description Is DBNull.Value Then
            strSQL += ", Description = NULL"
        Else
            strSQL += ", Description = " + DBManagerCommon.FormatSQLString(Container.Description)
        End If

        strSQL += ", DateTransferred = GETDATE()"
        ' The entity's Id is matched against the ForeignId column, not a local key. Adding the
        ' owner company to the filter keeps rows that belong to other owners out of the update.
        strSQL += " WHERE ForeignId = " + DBManagerCommon.FormatSQLString(Container.Id)
        strSQL += " AND OwnerCompanyId = " + DBManagerCommon.FormatSQLString(Container.OwnerId)

        Try
            ' Open runs inside the Try, so the Finally still closes and disposes both objects when
            ' the connection cannot be opened.
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.Text
            oCommand.CommandText = strSQL
            oCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex

        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()

        End Try
    End Sub

#End Region

#Region "Pick Methods: "

    ''' <summary>
    ''' Loads one pick by its local PickId. Returns Nothing when no row matches.
    ''' </summary>
    Public Function GetPick(ByVal PickId As Integer) As Pick

        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim oDBReader As IDataReader
        Dim strSQL As String = ""

        strSQL = " SELECT  * from tblPicks"
        strSQL += " WHERE PickId = " & PickId.ToString

        ' Open runs before the Try, so a connection failure reaches the caller before any reader
        ' exists.
        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = strSQL

        Try
            oDBReader = oCommand.ExecuteReader
            ' Only the first row is read. PickId is expected to be unique, so any further rows
            ' would be ignored.
            If oDBReader.Read Then

                GetPick = LoadPick(oDBReader)
                ' The type name is set after loading, so LoadPick must return a Pick whose
                ' HardgoodType object already exists, or this line throws.
                GetPick.HardgoodType.Name = "Pick"

            Else
                GetPick = Nothing
            End If

        Catch ex As Exception
            Throw

        Finally
            ' The reader is Nothing when ExecuteReader failed. Otherwise it is closed before the
            ' connection that it reads from.
            If Not oDBReader Is Nothing AndAlso Not oDBReader.IsClosed Then
                oDBReader.Close()
                oDBReader.Dispose()
            End If

            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds a pick by its owner company and foreign id rather than by PickId. UpdatePick filters
    ''' on the same pair of columns, using Pick.Id as the foreign id there.
    ''' </summary>
    Public Function GetPickExternal(ByVal Pick As Pick) As Pick

        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim oDBReader As IDataReader
        ' The ids are concatenated with ToString and not passed through FormatSQLString. A
        ' ForeignId of -1 is searched for as -1, whereas InsertPick stores -1 as NULL, so equality
        ' never finds such a row.
        Dim strSQL As String = "Select * from tblPicks WHERE OwnerCompanyId = " & Pick.OwnerId.ToString
        strSQL += " AND ForeignId = " & Pick.ForeignId.ToString

        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = strSQL

        Try
            oDBReader = oCommand.ExecuteReader
            If oDBReader.Read Then

                GetPickExternal = LoadPick(oDBReader)
                GetPickExternal.HardgoodType.Name = "Pick"

            Else
                GetPickExternal = Nothing
            End If

        Catch ex As Exception
            Throw

        Finally
            If Not oDBReader Is Nothing AndAlso Not oDBReader.IsClosed Then
                oDBReader.Close()
                oDBReader.Dispose()
            End If

            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new pick and returns the PickId that it was given.
    ''' </summary>
    Public Function InsertPick(ByVal Pick As Pick) As Integer
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand

        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.Text
            ' The key comes from GetNextID on tblPicks.PickId and is assigned as the return value
            ' before the INSERT runs. If the INSERT throws, the exception propagates and the
            ' caller never receives this id.
            InsertPick = CInt(MyBase.GetNextID("tblPicks", "PickId"))

            ' The 11 names in the column list must stay in the same order as the 11 values
            ' appended below. CompanyId is always written as 0.
            Dim strSQL As String = "INSERT INTO tblPicks (CompanyId, PickId, Name, VendorId, VendorCode"
            strSQL += ", Cost, Length, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            strSQL += "( 0, " + InsertPick.ToString + "," + DBManagerCommon.FormatSQLString(Pick.Name)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Pick.VendorId)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Pick.VendorCode)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Pick.Cost)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Pick.Length)

            If Pick.Description Is DBNull.Value Then
                strSQL += ", NULL"
            Else
                strSQL += ", " + DBManagerCommon.FormatSQLString(Pick.Description)
            End If

            strSQL += ", GETDATE()"
            ' -1 acts as "no value" and becomes SQL NULL. For example, a ForeignId of -1 appends
            ' ", NULL", and 42 appends ", " plus FormatSQLString(42). IIf evaluates both
            ' arguments, so FormatSQLString runs even when NULL is chosen.
            strSQL += ", " + IIf(Pick.ForeignId = -1, "NULL", DBManagerCommon.FormatSQLString(Pick.ForeignId))
            strSQL += ", " + IIf(Pick.OwnerId = -1, "NULL", DBManagerCommon.FormatSQLString(Pick.OwnerId))
            strSQL += ")"

            oCommand.CommandText = strSQL
            oCommand.ExecuteNonQuery()


        Catch ex As Exception
            Throw ex

        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Rewrites the same fields as UpdatePickIntercom, but stamps DateTransferred instead of
    ''' DateModified.
    ''' </summary>
    Public Sub UpdatePick(ByVal Pick As Pick)
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim strSQL As String = "UPDATE tblPicks SET"

        strSQL += " Name = " + DBManagerCommon.FormatSQLString(Pick.Name)
        strSQL += ", VendorId = " + DBManagerCommon.FormatSQLString(Pick.VendorId)
        strSQL += ", VendorCode = " + DBManagerCommon.FormatSQLString(Pick.VendorCode)
        strSQL += ", Cost = " + DBManagerCommon.FormatSQLString(Pick.Cost)
        strSQL += ", Length = " + DBManagerCommon.FormatSQLString(Pick.Length)

        If Pick.Description Is DBNull.Value Then
            strSQL += ", Description = NULL"
        Else
            strSQL += ", Description = " + DBManagerCommon.FormatSQLString(Pick.Description)
        End If

        strSQL += ", DateTransferred = GETDATE()"
        ' Matches on ForeignId and the owner company together, so only that owner's copy of the
        ' pick is changed. A pick with no matching row updates nothing.
        strSQL += " WHERE ForeignId = " + DBManagerCommon.FormatSQLString(Pick.Id)
        strSQL += " AND OwnerCompanyId = " + DBManagerCommon.FormatSQLString(Pick.OwnerId)

        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.Text
            oCommand.CommandText = strSQL
            oCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex

        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Loads one sleeve by its local SleeveId. Returns Nothing when no row matches.
    ''' </summary>
    Public Function GetSleeve(ByVal SleeveId As Integer) As Sleeve

        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim oDBReader As IDataReader
        Dim strSQL As String = ""

        strSQL = " SELECT  * from tblSleeves"
        strSQL += " WHERE SleeveId = " & SleeveId.ToString

        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = strSQL

        Try
            oDBReader = oCommand.ExecuteReader
            If oDBReader.Read Then

                GetSleeve = LoadSleeve(oDBReader)
                ' LoadSleeve must return a Sleeve with a HardgoodType object, or setting the name
                ' throws.
                GetSleeve.HardgoodType.Name = "Sleeve"

            Else
                GetSleeve = Nothing
            End If

        Catch ex As Exception
            Throw

        Finally
            If Not oDBReader Is Nothing AndAlso Not oDBReader.IsClosed Then
                oDBReader.Close()
                oDBReader.Dispose()
            End If

            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds a sleeve by owner company and foreign id. As with picks, a ForeignId of -1 is searched
    ''' for literally, never as NULL.
    ''' </summary>
    Public Function GetSleeveExternal(ByVal Sleeve As Sleeve) As Sleeve

        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim oDBReader As IDataReader
        Dim strSQL As String = "Select * from tblSleeves WHERE OwnerCompanyId = " & Sleeve.OwnerId.ToString
        strSQL += " AND ForeignId = " & Sleeve.ForeignId.ToString

        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = strSQL

        Try
            oDBReader = oCommand.ExecuteReader
            If oDBReader.Read Then

                GetSleeveExternal = LoadSleeve(oDBReader)
                GetSleeveExternal.HardgoodType.Name = "Sleeve"

            Else
                GetSleeveExternal = Nothing
            End If

        Catch ex As Exception
            Throw

        Finally
            If Not oDBReader Is Nothing AndAlso Not oDBReader.IsClosed Then
                oDBReader.Close()
                oDBReader.Dispose()
            End If

            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new sleeve and returns the SleeveId that GetNextID assigned. Unlike picks, sleeves
    ''' store no Description column.
    ''' </summary>
    Public Function InsertSleeve(ByVal Sleeve As Sleeve) As Integer
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand

        Try
            oConnection.Open()
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.Text
            InsertSleeve = CInt(MyBase.GetNextID("tblSleeves", "SleeveId"))

            ' The 16 names in the column list must stay in step with the 16 values below. Top is
            ' bracketed because TOP is a reserved word in T-SQL.
            Dim strSQL As String = "INSERT INTO tblSleeves (CompanyId, SleeveId, Name, VendorId, Thickness, VendorCode"
            strSQL += ", CategoryId, PatternId, ShapeId, Cost, Bottom, Length, [Top], DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            strSQL += "( 0, " + InsertSleeve.ToString + "," + DBManagerCommon.FormatSQLString(Sleeve.Name)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.VendorId)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Thickness)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.VendorCode)
            ' Category, Pattern and Shape must all be set. This code runs after Open inside the
            ' Try, so a NullReferenceException here still reaches the Finally, which closes the
            ' connection.
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Category.Id)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Pattern.Id)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Shape.Id)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Cost)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Bottom)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Length)
            strSQL += ", " + DBManagerCommon.FormatSQLString(Sleeve.Top)
            strSQL += ", GETDATE()"
            ' -1 in ForeignId or OwnerId is stored as NULL. For any other value, the result of
            ' FormatSQLString is stored.
            strSQL += ", " + IIf(Sleeve.ForeignId = -1, "NULL", DBManagerCommon.FormatSQLString(Sleeve.ForeignId))
            strSQL += ", " + IIf(Sleeve.OwnerId = -1, "NULL", DBManagerCommon.FormatSQLString(Sleeve.OwnerId))
            strSQL += ")"

            oCommand.CommandText = strSQL
            oCommand.ExecuteNonQuery()


        Catch ex As Exception
            Throw ex

        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()

        End Try
    End Function

#End Region

#End Region

End Class

#End Region

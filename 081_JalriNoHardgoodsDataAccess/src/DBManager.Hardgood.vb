Imports System.Data.SqlClient
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Common.DataAccess

Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon

#Region "Intercom"
    ''' <summary>
    ''' Writes hardgood records (sleeves, cardboards, containers and candles) to SQL Server by
    ''' building literal INSERT and UPDATE text, with every value passed through
    ''' DBManagerCommon.FormatSQLString. The insert path takes a fresh SleeveId from the base
    ''' class's GetNextID and keeps the given ForeignId and OwnerId in their own columns. The update
    ''' paths never match on the local key; they find the row whose ForeignId equals the entity's Id
    ''' and whose OwnerCompanyId equals its OwnerId, so an object passed to an update must carry the
    ''' value stored as ForeignId in its Id. Each method opens its own connection, runs a single
    ''' non-query, rethrows any exception, and closes and disposes everything in Finally.
    ''' </summary>
    Public Function InsertSleeveIntercom(ByVal Sleeve As Sleeve) As Sleeve
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As SqlCommand = New SqlCommand
        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandType = CommandType.Text
            ' The new key is written onto the caller's Sleeve before the INSERT runs, so if the
            ' INSERT then fails the object still holds an Id that was never stored.
            Sleeve.Id = MyBase.GetNextID("tblSleeves", "SleeveId")

            ' Column names and values are matched by position, so a column added here needs its
            ' value added at the same place below. CompanyId is always the literal 0, and Top is
            ' bracketed because it is a reserved word in T-SQL.
            Dim MyCommandText As String = "INSERT INTO tblSleeves (CompanyId, SleeveId, Name, VendorId, Thickness, VendorCode"
            MyCommandText &= ", CategoryId, PatternId, ShapeId, Cost, Bottom, Length, [Top], DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            ' The Id is appended with ToString rather than FormatSQLString, so it goes in as a
            ' bare number; with Id 17 the values begin "( 0, 17," followed by the formatted name.
            MyCommandText += "( 0, " + Sleeve.Id.ToString + "," + DBManagerCommon.FormatSQLString(Sleeve.Name)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.VendorId)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Thickness)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.VendorCode)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Category.Id)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Pattern.Id)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Shape.Id)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Cost)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Bottom)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Length)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.Top)
            ' DateTransferred comes from the database server's clock through GETDATE(), not from
            ' the client machine.
            MyCommandText &= ", GETDATE()"
            ' ForeignId and OwnerCompanyId fill the last two columns; the update methods later use
            ' this pair to find the row.
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.ForeignId)
            MyCommandText += ", " + DBManagerCommon.FormatSQLString(Sleeve.OwnerId)
            MyCommandText &= ")"

            MyCommand.CommandText = MyCommandText
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
        ' Returns the same instance it was given, now carrying the newly assigned Id.
        Return Sleeve
    End Function

    Public Sub UpdateSleeveIntercom(ByVal Sleeve As Sleeve)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As SqlCommand = New SqlCommand

        ' The statement is built before the connection opens, so an error while building it is
        ' raised before any connection is opened. VendorCode, ForeignId, OwnerCompanyId and
        ' DateTransferred are not in the SET list, so an update leaves them unchanged.
        Dim MyCommandText As String = "UPDATE tblSleeves SET"
        MyCommandText += " Name = " + DBManagerCommon.FormatSQLString(Sleeve.Name)
        MyCommandText += ", VendorId = " + DBManagerCommon.FormatSQLString(Sleeve.VendorId)
        MyCommandText += ", Cost = " + DBManagerCommon.FormatSQLString(Sleeve.Cost)
        MyCommandText += ", Length = " + DBManagerCommon.FormatSQLString(Sleeve.Length)
        MyCommandText += ", Thickness = " + DBManagerCommon.FormatSQLString(Sleeve.Thickness)
        MyCommandText += ", CategoryId = " + DBManagerCommon.FormatSQLString(Sleeve.Category.Id)
        MyCommandText += ", PatternId = " + DBManagerCommon.FormatSQLString(Sleeve.Pattern.Id)
        MyCommandText += ", ShapeId = " + DBManagerCommon.FormatSQLString(Sleeve.Shape.Id)
        MyCommandText += ", Bottom = " + DBManagerCommon.FormatSQLString(Sleeve.Bottom)
        MyCommandText += ", [Top] = " + DBManagerCommon.FormatSQLString(Sleeve.Top)
        ' DateModified is stamped by the server on every update, whether or not any value actually
        ' changed.
        MyCommandText &= ", DateModified = GETDATE()"
        ' Sleeve.Id is compared against ForeignId, not SleeveId, and OwnerCompanyId narrows the
        ' match to one owner. If no row matches, ExecuteNonQuery affects zero rows, and its count
        ' is ignored, so the caller gets no signal.
        MyCommandText += " WHERE ForeignId = " + DBManagerCommon.FormatSQLString(Sleeve.Id)
        MyCommandText += " AND OwnerCompanyId = " + DBManagerCommon.FormatSQLString(Sleeve.OwnerId)

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandType = CommandType.Text
            MyCommand.CommandText = MyCommandText
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same pattern as the sleeve update but writes to tblCardboards, adding Width,
    ''' Height and a nullable Description.
    ''' </summary>
    Public Sub UpdateCardboardIntercom(ByVal Cardboard As Cardboard)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As SqlCommand = New SqlCommand

        Dim MyCommandText As String = "UPDATE tblCardboards SET"
        MyCommandText += " Name = " + DBManagerCommon.FormatSQLString(Cardboard.Name)
        MyCommandText += ", VendorId = " + DBManagerCommon.FormatSQLString(Cardboard.VendorId)
        MyCommandText += ", CategoryId = " + DBManagerCommon.FormatSQLString(Cardboard.Category.Id)
        MyCommandText += ", Cost = " + DBManagerCommon.FormatSQLString(Cardboard.Cost)
        MyCommandText += ", Width = " + DBManagerCommon.FormatSQLString(Cardboard.Width)
        MyCommandText += ", Length = " + DBManagerCommon.FormatSQLString(Cardboard.Length)
        MyCommandText += ", Height = " + DBManagerCommon.FormatSQLString(Cardboard.Height)
        ' The Is test checks for the DBNull.Value instance only, and in that case the text gets a
        ' bare SQL NULL. Any other value, including Nothing or an empty string, goes through
        ' FormatSQLString instead.
        If Cardboard.Description Is DBNull.Value Then
            MyCommandText &= ", Description = NULL"
        Else
            MyCommandText += ", Description = " + DBManagerCommon.FormatSQLString(Cardboard.Description)
        End If
        MyCommandText &= ", DateModified = GETDATE()"
        ' Rows are located by ForeignId and OwnerCompanyId, just as in the sleeve update; a
        ' zero-row result is not reported.
        MyCommandText += " WHERE ForeignId = " + DBManagerCommon.FormatSQLString(Cardboard.Id)
        MyCommandText += " AND OwnerCompanyId = " + DBManagerCommon.FormatSQLString(Cardboard.OwnerId)

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandType = CommandType.Text
            MyCommand.CommandText = MyCommandText
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Container updates also write VendorCode, Diameter, BqCode and the id of the linked Material,
    ''' in addition to the fields the cardboard update sets.
    ''' </summary>
    Public Sub UpdateContainerIntercom(ByVal Container As Container)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As SqlCommand = New SqlCommand

        Dim MyCommandText As String = "UPDATE tblContainers SET"
        MyCommandText += " Name = " + DBManagerCommon.FormatSQLString(Container.Name)
        MyCommandText += ", VendorId = " + DBManagerCommon.FormatSQLString(Container.VendorId)
        MyCommandText += ", VendorCode = " + DBManagerCommon.FormatSQLString(Container.VendorCode)
        MyCommandText += ", Cost = " + DBManagerCommon.FormatSQLString(Container.Cost)
        MyCommandText += ", CategoryId = " + DBManagerCommon.FormatSQLString(Container.Category.Id)
        MyCommandText += ", Width = " + DBManagerCommon.FormatSQLString(Container.Width)
        MyCommandText += ", Height = " + DBManagerCommon.FormatSQLString(Container.Height)
        MyCommandText += ", Diameter = " + DBManagerCommon.FormatSQLString(Container.Diameter)
        MyCommandText += ", BqCode = " + DBManagerCommon.FormatSQLString(Container.BqCode)
        MyCommandText += ", MaterialId = " + DBManagerCommon.FormatSQLString(Container.Material.Id)
        ' DBNull.Value turns into a literal NULL; every other Description value is formatted as
        ' usual.
        If Container.Description Is DBNull.Value Then
            MyCommandText &= ", Description = NULL"
        Else
            MyCommandText += ", Description = " + DBManagerCommon.FormatSQLString(Container.Description)
        End If
        MyCommandText &= ", DateModified = GETDATE()"
        ' The Container's Id must hold the foreign id for this WHERE clause to find the row.
        MyCommandText += " WHERE ForeignId = " + DBManagerCommon.FormatSQLString(Container.Id)
        MyCommandText += " AND OwnerCompanyId = " + DBManagerCommon.FormatSQLString(Container.OwnerId)

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandType = CommandType.Text
            MyCommand.CommandText = MyCommandText
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Candles update the fewest fields: name, vendor, vendor code, cost, length and description.
    ''' Columns not listed keep their stored values.
    ''' </summary>
    Public Sub UpdateCandleIntercom(ByVal Candle As Candle)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As SqlCommand = New SqlCommand

        Dim MyCommandText As String = "UPDATE tblCandles SET"
        MyCommandText += " Name = " + DBManagerCommon.FormatSQLString(Candle.Name)
        MyCommandText += ", VendorId = " + DBManagerCommon.FormatSQLString(Candle.VendorId)
        MyCommandText += ", VendorCode = " + DBManagerCommon.FormatSQLString(Candle.VendorCode)
        MyCommandText += ", Cost = " + DBManagerCommon.FormatSQLString(Candle.Cost)
        MyCommandText += ", Length = " + DBManagerCommon.FormatSQLString(Candle.Length)
        ' As in the other updates, only the DBNull.Value instance clears Description to NULL.
        If Candle.Description Is DBNull.Value Then
            MyCommandText &= ", Description = NULL"
        Else
            MyCommandText += ", Description = " + DBManagerCommon.FormatSQLString(Candle.Description)
        End If
        MyCommandText &= ", DateModified = GETDATE()"
        ' The match uses the same ForeignId and OwnerCompanyId pair, so a candle inserted without
        ' a ForeignId cannot be reached by this update.
        MyCommandText += " WHERE ForeignId = " + DBManagerCommon.FormatSQLString(Candle.Id)
        MyCommandText += " AND OwnerCompanyId = " + DBManagerCommon.FormatSQLString(Candle.OwnerId)

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandType = CommandType.Text
            MyCommand.CommandText = MyCommandText
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Sub
#End Region

End Class

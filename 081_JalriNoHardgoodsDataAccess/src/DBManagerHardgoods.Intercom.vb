Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon

#Region " Update "

    ''' <summary>
    ''' Overwrites the descriptive fields of an existing tblSleeves row with the sleeve's current
    ''' values. If no row matches the WHERE clause, ExecuteNonQuery affects zero rows and the method
    ''' returns normally, so the caller gets no sign that nothing was updated.
    ''' </summary>
    Public Sub UpdateSleeve(ByVal Sleeve As Sleeve)

        Dim SQL As String
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Comm As New SqlClient.SqlCommand

        SQL = "UPDATE tblSleeves SET"
        SQL += " Name = " + FormatSQLString(Sleeve.Name)
        SQL += ", VendorId = " + FormatSQLString(Sleeve.VendorId)
        SQL += ", Cost = " + FormatSQLString(Sleeve.Cost)

        SQL += ", Length = " + FormatSQLString(Sleeve.Length)
        SQL += ", Thickness = " + FormatSQLString(Sleeve.Thickness)
        ' Category, Pattern and Shape are dereferenced for their Id while the statement is built,
        ' before the Try block. Each must be set on the sleeve, or the call throws before any
        ' connection is opened.
        SQL += ", CategoryId = " + FormatSQLString(Sleeve.Category.Id)
        SQL += ", PatternId = " + FormatSQLString(Sleeve.Pattern.Id)
        SQL += ", ShapeId = " + FormatSQLString(Sleeve.Shape.Id)
        SQL += ", Bottom = " + FormatSQLString(Sleeve.Bottom)
        ' Top is bracketed because TOP is a reserved word in T-SQL, and the statement would not
        ' parse without the brackets.
        SQL += ", [Top] = " + FormatSQLString(Sleeve.Top)
        ' The timestamp comes from the database server's clock through GETDATE(), not from the
        ' client. This method stamps DateTransferred, while the hardgood update stamps
        ' DateModified.
        SQL &= ", DateTransferred = GETDATE()"

        ' Sleeve.Id is matched against ForeignId, not a local key. Together with OwnerCompanyId,
        ' the filter keeps an update from one owner from touching another owner's row that has the
        ' same ForeignId.
        SQL += " WHERE ForeignId = " + FormatSQLString(Sleeve.Id)
        SQL += " AND OwnerCompanyId = " + FormatSQLString(Sleeve.OwnerId)

        Try
            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            Comm.CommandText = SQL
            Comm.ExecuteNonQuery()

        Catch ex As Exception

            ' Any failure from opening the connection or running the command goes back to the
            ' caller. The Finally block still runs first and releases the connection and command.
            Throw ex

        Finally
            ' Closing and disposing here runs whether the command succeeded or threw, so the
            ' connection is released on every path.
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Works like the sleeve update, but the row key is taken from ForeignId rather than Id, and
    ''' DateModified is stamped instead of DateTransferred.
    ''' </summary>
    Public Sub UpdateHardgoodIntercom(ByVal Hardgood As ThinHardgood)

        Dim SQL As String
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Comm As New SqlClient.SqlCommand

        SQL = "UPDATE tblHardgoods SET"
        SQL += " Name = " + FormatSQLString(Hardgood.Name)
        SQL += ", VendorId = " + FormatSQLString(Hardgood.VendorId)
        SQL += ", VendorCode = " + FormatSQLString(Hardgood.VendorCode)
        SQL += ", TypeId = " + FormatSQLString(Hardgood.HardgoodType.Id)
        SQL += ", Cost = " + FormatSQLString(Hardgood.Cost)
        ' Description is compared by reference with DBNull.Value, so only an actual DBNull writes
        ' SQL NULL. Nothing or an empty string takes the Else branch and goes through
        ' FormatSQLString.
        If Hardgood.Description Is DBNull.Value Then
            SQL &= ", Description = NULL"
        Else
            SQL += ", Description = " + FormatSQLString(Hardgood.Description)
        End If
        SQL &= ", DateModified = GETDATE()"
        SQL += " WHERE ForeignId = " + FormatSQLString(Hardgood.ForeignId)
        SQL += " AND OwnerCompanyId = " + FormatSQLString(Hardgood.OwnerId)

        Try
            Conn.Open()
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            Comm.CommandText = SQL
            Comm.ExecuteNonQuery()

        Catch ex As Exception

            Throw ex

        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try
    End Sub
#End Region


#Region " Insert Record"

    ''' <summary>
    ''' Adds a new tblHardgoods row for a hardgood that carries a ForeignId and an OwnerId, and
    ''' gives it a fresh local HardgoodId. The same object is returned with Id filled in, so the
    ''' caller can keep the new key.
    ''' </summary>
    Public Function InsertHardgoodIntercom(ByVal Hardgood As ThinHardgood) As ThinHardgood
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim sQL As String

        Try
            Conn.Open()

            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text


            ' The new id is written onto the caller's object before the INSERT runs. If the insert
            ' then fails, the object still holds an Id for which no row was created.
            Hardgood.Id = MyBase.GetNextID("tblHardgoods", "HardgoodId")

            sQL = "INSERT INTO tblHardgoods (CompanyId, HardgoodId, Name, TypeId, VendorId, VendorCode"
            sQL &= ", Description, Cost, DateTransferred,ForeignId, OwnerCompanyId) VALUES "
            ' CompanyId is always 0 for rows inserted here, so the owning company is recorded only
            ' through OwnerCompanyId. The numeric Id is appended with ToString rather than
            ' FormatSQLString.
            sQL += "( 0, " + Hardgood.Id.ToString + "," + FormatSQLString(Hardgood.Name)
            sQL += ", " + FormatSQLString(Hardgood.HardgoodType.Id)
            sQL += ", " + FormatSQLString(Hardgood.VendorId)
            sQL += ", " + FormatSQLString(Hardgood.VendorCode)
            If Hardgood.Description Is DBNull.Value Then
                sQL &= ", NULL"
            Else
                sQL += ", " + FormatSQLString(Hardgood.Description)
            End If
            sQL += ", " + FormatSQLString(Hardgood.Cost)
            sQL &= ", GETDATE()"
            sQL += ", " + FormatSQLString(Hardgood.ForeignId)
            sQL += ", " + FormatSQLString(Hardgood.OwnerId)
            ' Values must line up with the column list by position. There are 11 columns and 11
            ' values, with Description seventh in both, and GETDATE() filling DateTransferred as
            ' the ninth.
            sQL &= ")"

            Comm.CommandText = sQL
            Comm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try

        ' Reached only when the insert succeeds. On failure the exception propagates and nothing
        ' is returned.
        Return Hardgood

    End Function

    ''' <summary>
    ''' Inserts a container the same way as a hardgood. Category and Material must both be set,
    ''' because their Id is read while the statement is built.
    ''' </summary>
    Public Function InsertContainerIntercom(ByVal Container As Container) As Container
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim sQL As String

        Try
            Conn.Open()

            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text


            Container.Id = MyBase.GetNextID("tblContainers", "ContainerId")

            sQL = "INSERT INTO tblContainers (CompanyId, ContainerId, Name, VendorId, VendorCode"
            ' This column list has 15 entries: CompanyId through Width, then Description,
            ' DateTransferred, ForeignId and OwnerCompanyId. The values below supply the same 15
            ' in that order.
            sQL &= ", CategoryId, MaterialId, Cost, Diameter, Height, Width, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            sQL += "( 0, " + Container.Id.ToString + "," + FormatSQLString(Container.Name)
            sQL += ", " + FormatSQLString(Container.VendorId)
            sQL += ", " + FormatSQLString(Container.VendorCode)
            sQL += ", " + FormatSQLString(Container.Category.Id)
            sQL += ", " + FormatSQLString(Container.Material.Id)
            sQL += ", " + FormatSQLString(Container.Cost)
            sQL += ", " + FormatSQLString(Container.Diameter)
            sQL += ", " + FormatSQLString(Container.Height)
            sQL += ", " + FormatSQLString(Container.Width)
            ' Here Description follows Cost and the three dimensions, while in the hardgood insert
            ' it comes before Cost. The position follows each statement's own column list.
            If Container.Description Is DBNull.Value Then
                sQL &= ", NULL"
            Else
                sQL += ", " + FormatSQLString(Container.Description)
            End If
            sQL &= ", GETDATE()"
            sQL += ", " + FormatSQLString(Container.ForeignId)
            sQL += ", " + FormatSQLString(Container.OwnerId)
            sQL &= ")"

            Comm.CommandText = sQL

            Comm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try

        ' The container comes back with its newly assigned ContainerId in Id.
        Return Container

    End Function

    ''' <summary>
    ''' Inserts a pick with the same id-then-insert sequence. Its 11 columns run from CompanyId to
    ''' OwnerCompanyId, with Length between Cost and Description.
    ''' </summary>
    Public Function InsertPickIntercom(ByVal Pick As Pick) As Pick
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim sQL As String

        Try
            Conn.Open()

            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text


            ' The key comes from the base class for tblPicks.PickId and is stored on the pick
            ' before the insert.
            Pick.Id = MyBase.GetNextID("tblPicks", "PickId")

            sQL = "INSERT INTO tblPicks (CompanyId, PickId, Name, VendorId, VendorCode"
            sQL &= ", Cost, Length, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            sQL += "( 0, " + Pick.Id.ToString + "," + FormatSQLString(Pick.Name)
            sQL += ", " + FormatSQLString(Pick.VendorId)
            sQL += ", " + FormatSQLString(Pick.VendorCode)
            sQL += ", " + FormatSQLString(Pick.Cost)
            sQL += ", " + FormatSQLString(Pick.Length)
            ' Only a DBNull Description becomes SQL NULL. Any other value, including Nothing, is
            ' formatted as a literal.
            If Pick.Description Is DBNull.Value Then
                sQL &= ", NULL"
            Else
                sQL += ", " + FormatSQLString(Pick.Description)
            End If
            sQL &= ", GETDATE()"
            sQL += ", " + FormatSQLString(Pick.ForeignId)
            sQL += ", " + FormatSQLString(Pick.OwnerId)
            sQL &= ")"

            Comm.CommandText = sQL

            Comm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try

        Return Pick

    End Function

    ''' <summary>
    ''' Same shape as the pick insert, aimed at tblCandles with CandleId as the key. The columns and
    ''' values match one for one in the same order.
    ''' </summary>
    Public Function InsertIntercomCandle(ByVal Candle As Candle) As Candle
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim sQL As String

        Try
            Conn.Open()

            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text

            ' The candle's Id is replaced with a new local key before the statement is built, so
            ' any Id passed in is discarded.
            Candle.Id = MyBase.GetNextID("tblCandles", "CandleId")

            sQL = "INSERT INTO tblCandles (CompanyId, CandleId, Name, VendorId"
            sQL &= ", VendorCode, Cost, Length, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            sQL += "( 0, " + Candle.Id.ToString + "," + FormatSQLString(Candle.Name)
            sQL += ", " + FormatSQLString(Candle.VendorId)
            sQL += ", " + FormatSQLString(Candle.VendorCode)
            sQL += ", " + FormatSQLString(Candle.Cost)
            sQL += ", " + FormatSQLString(Candle.Length)
            If Candle.Description Is DBNull.Value Then
                sQL &= ", NULL"
            Else
                sQL += ", " + FormatSQLString(Candle.Description)
            End If
            ' DateTransferred is filled from the server clock, as in the other intercom inserts.
            sQL &= ", GETDATE()"
            sQL += ", " + FormatSQLString(Candle.ForeignId)
            sQL += ", " + FormatSQLString(Candle.OwnerId)
            sQL &= ")"

            Comm.CommandText = sQL

            Comm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Comm.Dispose()
            Conn.Dispose()
        End Try

        ' The returned candle carries the new CandleId, along with the ForeignId and OwnerId it
        ' was given.
        Return Candle

    End Function

#End Region


End Class

' Reads price levels together with their linked sales programs, seasons and dates, and reads and
' saves flower prices per price level in tblFlowersPriceLevels. Each Get method builds a SELECT by
' appending integer ids to its WHERE clause, reads the rows, and passes each row to a matching
' Load method that maps columns onto an entity. Several Load methods run further queries for each
' row, so loading one price level runs three child queries, and each season row runs its own
' season lookup. On the flower side, GetFlowersPriceLevels lists flower combinations and maps each
' one through LoadFlowerPriceLevelsCost. SaveFlowersPriceLevels replaces stored prices inside a
' single transaction by deleting and then reinserting each priced entry.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess

Partial Public Class DBManagerAccounting

    Inherits DBManagerCommon

    ''' <summary>
    '''  Loads a Price Level object from the DB
    ''' </summary>
    ''' <param name="DataReader">The Datareader object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadPriceLevel(ByVal DataReader As IDataReader) As PriceLevel

        ' The reader must already be positioned on a row, and every column is read by name, so a
        ' result set that lacks one of these columns fails here.
        Dim PriceLevel As New PriceLevel

        PriceLevel.Id = Cast(DataReader("PriceLevelId"), TypeCode.Int32, False)
        PriceLevel.Code = Cast(DataReader("Code"), TypeCode.String, False)
        PriceLevel.Name = Cast(DataReader("Name"), TypeCode.String, False)
        PriceLevel.DateCreated = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        PriceLevel.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)

        PriceLevel.SaleProgramApplication = Cast(DataReader("SaleProgramApplication"), TypeCode.Boolean, False)
        PriceLevel.SeasonApplication = Cast(DataReader("SeasonApplication"), TypeCode.Boolean, False)
        PriceLevel.DateApplication = Cast(DataReader("DateApplication"), TypeCode.Boolean, False)

        ' Each child list runs its own query through CreateCommand while the caller's reader is
        ' still on this row. PriceLevelId is read and cast again for each of the three calls
        ' instead of being taken from PriceLevel.Id.
        PriceLevel.PriceLevelSalesPrograms = GetPriceLevelSalesPrograms(Cast(DataReader("PriceLevelId"), TypeCode.Int32, False))
        PriceLevel.PriceLevelSeasons = GetPriceLevelSeasons(Cast(DataReader("PriceLevelId"), TypeCode.Int32, False))
        PriceLevel.PriceLevelDates = GetPriceLevelDates(Cast(DataReader("PriceLevelId"), TypeCode.Int32, False))

        Return PriceLevel
    End Function

    ''' <summary>
    '''   Returns the list of Sales Programs linked to a Price Level
    ''' </summary>
    ''' <param name="PriceLevelId">The id of the Price Level</param>
    ''' <remarks></remarks>
    Public Function GetPriceLevelSalesPrograms(ByVal PriceLevelId As Integer) As List(Of PriceLevelSalesProgram)

        Dim DBCommand As IDbCommand
        Dim SelectStr As String
        Dim DataReader As IDataReader = Nothing
        ' The list is created before the query, so a price level with no linked sales programs
        ' yields an empty list rather than Nothing.
        Dim PriceLevelSalesProgramsList As List(Of PriceLevelSalesProgram) = New List(Of PriceLevelSalesProgram)

        ' PriceLevelId is an Integer, so the appended text holds only digits and an optional sign;
        ' for example, id 12 gives "WHERE PriceLevelId = 12".
        SelectStr = " SELECT * FROM tblPriceLevelSalesPrograms" _
                        & " WHERE PriceLevelId = " & PriceLevelId.ToString.Trim

        DBCommand = CreateCommand(SelectStr)

        Try
            ' The connection is opened only when it is closed, so a connection that CreateCommand
            ' hands back already open is used as it is.
            If DBCommand.Connection.State = ConnectionState.Closed Then
                DBCommand.Connection.Open()
            End If
            DataReader = DBCommand.ExecuteReader()
            While DataReader.Read()

                PriceLevelSalesProgramsList.Add(LoadPriceLevelSalesProgram(DataReader))

            End While

        Catch e As Exception

            ' Before the exception leaves the method, the Finally block still runs and releases
            ' the command and reader.
            Throw e

        Finally
            ' DataReader is still Nothing here if the failure came before ExecuteReader returned,
            ' and it is passed to CloseCommand in that state.
            CloseCommand(DBCommand, DataReader)
        End Try

        Return PriceLevelSalesProgramsList
    End Function

    ''' <summary>
    '''  Loads a PriceLevelSalesProgram object from the DB
    ''' </summary>
    ''' <param name="DataReader">The Datareader object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadPriceLevelSalesProgram(ByVal DataReader As IDataReader) As PriceLevelSalesProgram

        Dim PriceLevelSalesProgram As New PriceLevelSalesProgram

        PriceLevelSalesProgram.Id = Cast(DataReader("PriceLevelSalesProgramId"), TypeCode.Int32, False)
        PriceLevelSalesProgram.PriceLevelId = Cast(DataReader("PriceLevelId"), TypeCode.Int32, False)
        ' Only the raw SalesProgramId integer is stored; no sales program entity is loaded, unlike
        ' the season lookup in LoadPriceLevelSeason.
        PriceLevelSalesProgram.SalesProgram = Cast(DataReader("SalesProgramId"), TypeCode.Int32, False)
        PriceLevelSalesProgram.DateCreated = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)

        Return PriceLevelSalesProgram
    End Function

    ''' <summary>
    '''   Returns the list of Seasons linked to a Price Level
    ''' </summary>
    ''' <param name="PriceLevelId">The id of the Price Level</param>
    ''' <remarks></remarks>
    Public Function GetPriceLevelSeasons(ByVal PriceLevelId As Integer) As List(Of PriceLevelSeason)

        Dim DBCommand As IDbCommand
        Dim SelectStr As String
        Dim DataReader As IDataReader = Nothing
        Dim PriceLevelSeasonsList As List(Of PriceLevelSeason) = New List(Of PriceLevelSeason)

        ' Same pattern as GetPriceLevelSalesPrograms: the id is appended to the WHERE clause, and
        ' no match returns an empty list.
        SelectStr = " SELECT * FROM tblPriceLevelSeasons" _
                        & " WHERE PriceLevelId = " & PriceLevelId.ToString.Trim

        DBCommand = CreateCommand(SelectStr)

        Try
            If DBCommand.Connection.State = ConnectionState.Closed Then
                DBCommand.Connection.Open()
            End If
            DataReader = DBCommand.ExecuteReader()
            While DataReader.Read()

                PriceLevelSeasonsList.Add(LoadPriceLevelSeason(DataReader))

            End While

        Catch e As Exception

            Throw e

        Finally
            CloseCommand(DBCommand, DataReader)
        End Try

        Return PriceLevelSeasonsList
    End Function

    ''' <summary>
    '''  Loads a PriceLevelSeason object from the DB
    ''' </summary>
    ''' <param name="DataReader">The Datareader object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadPriceLevelSeason(ByVal DataReader As IDataReader) As PriceLevelSeason

        Dim PriceLevelSeason As New PriceLevelSeason
        ' A new DBManagerGeneral is built for every row from this manager's connectionString, so
        ' each season row costs one extra GetSeason query.
        Dim DBManagerGeneral As New DBManagerGeneral(connectionString)

        PriceLevelSeason.Id = Cast(DataReader("PriceLevelSeasonId"), TypeCode.Int32, False)
        PriceLevelSeason.PriceLevelId = Cast(DataReader("PriceLevelId"), TypeCode.Int32, False)
        PriceLevelSeason.Season = DBManagerGeneral.GetSeason(Cast(DataReader("SeasonId"), TypeCode.Int32, False))

        Return PriceLevelSeason
    End Function

    ''' <summary>
    '''   Returns the list of Dates linked to a Price Level
    ''' </summary>
    ''' <param name="PriceLevelId">The id of the Price Level</param>
    ''' <remarks></remarks>
    Public Function GetPriceLevelDates(ByVal PriceLevelId As Integer) As List(Of PriceLevelDate)

        Dim DBCommand As IDbCommand
        Dim SelectStr As String
        Dim DataReader As IDataReader = Nothing
        Dim PriceLevelDatesList As List(Of PriceLevelDate) = New List(Of PriceLevelDate)

        ' Same pattern as the other child queries: one row in tblPriceLevelDates becomes one
        ' PriceLevelDate, and no match gives an empty list.
        SelectStr = " SELECT * FROM tblPriceLevelDates" _
                        & " WHERE PriceLevelId = " & PriceLevelId.ToString.Trim

        DBCommand = CreateCommand(SelectStr)

        Try
            If DBCommand.Connection.State = ConnectionState.Closed Then
                DBCommand.Connection.Open()
            End If
            DataReader = DBCommand.ExecuteReader()
            While DataReader.Read()

                PriceLevelDatesList.Add(LoadPriceLevelDate(DataReader))

            End While

        Catch e As Exception

            Throw e

        Finally
            CloseCommand(DBCommand, DataReader)
        End Try

        Return PriceLevelDatesList
    End Function

    ''' <summary>
    '''  Loads a PriceLevelDate object from the DB
    ''' </summary>
    ''' <param name="DataReader">The Datareader object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadPriceLevelDate(ByVal DataReader As IDataReader) As PriceLevelDate

        Dim PriceLevelDate As New PriceLevelDate

        PriceLevelDate.Id = Cast(DataReader("PriceLevelDateId"), TypeCode.Int32, False)
        PriceLevelDate.PriceLevelId = Cast(DataReader("PriceLevelId"), TypeCode.Int32, False)
        PriceLevelDate.ApplicationDate = Cast(DataReader("ApplicationDate"), TypeCode.DateTime, False)

        Return PriceLevelDate
    End Function

#Region "Flowers Price Levels"
    ''' <summary>
    ''' Gets a list with all the combination of Flower/Types/Grades with thier cost for each Price Level.
    ''' </summary>
    ''' <param name="FlowerTypeId"></param>
    ''' <param name="FlowerColorId"></param>
    ''' <param name="FlowerGradeId"></param>
    ''' <param name="FlowerVarietyId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFlowersPriceLevels(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerVarietyId As Nullable(Of Integer)) As List(Of FlowerPriceLevelCost)

        'Database connection
        Dim cnn As SqlConnection = New SqlConnection(ConnString)
        'Database command
        Dim cmm As SqlCommand = New SqlCommand()

        'Database reader to retrieve the values from the query
        Dim dr As SqlDataReader = Nothing
        Dim FlowersPriceLevelsCostList As New List(Of FlowerPriceLevelCost)
        Dim strsql As String = ""

        ' The first SELECT returns each combination with its own variety. The second SELECT, after
        ' the UNION, returns the same type, color and grade rows with the variety columns replaced
        ' by '-1' and '-'. Each combination therefore also appears as a row without a variety, and
        ' UNION removes duplicate rows.
        strsql += " SELECT TypeId AS FlowerTypeId, FlowerName, ColorId AS FlowerColorId, ColorName, GradeId AS FlowerGradeId, GradeName, VarietyId AS FlowerVarietyId, VarietyName, IsGenericType,IsGenericColor, VarietyLevel"
        strsql += " FROM qryFlowersCombination WHERE TypeId = " & FlowerTypeId.ToString

        ' A FlowerColorId of -1 adds no color filter, so every color of the type is returned.
        If FlowerColorId <> -1 Then

            strsql += " AND ColorId = " & FlowerColorId.ToString

        End If

        ' A FlowerGradeId of -1 adds no grade filter. A value of -2 selects the rows whose GradeId
        ' is -1, so grade -2 appends " AND GradeId = -1 ". Any other value, for example 4, appends
        ' " AND GradeId = 4".
        If FlowerGradeId <> -1 Then

            If FlowerGradeId = -2 Then

                strsql += " AND GradeId = -1 "

            Else

                strsql += " AND GradeId = " & FlowerGradeId.ToString

            End If

        End If

        ' When FlowerVarietyId is Nothing, varieties are not filtered. When it has a value, for
        ' example 7, both halves of the UNION are limited to VarietyId = 7.
        If FlowerVarietyId Is Nothing = False Then

            strsql += " AND VarietyId = " & FlowerVarietyId.ToString

        End If

        strsql += " UNION "
        strsql += " SELECT DISTINCT TypeId AS FlowerTypeId, FlowerName, ColorId AS FlowerColorId, ColorName, GradeId AS FlowerGradeId, GradeName, '-1' AS FlowerVarietyId, '-' AS VarietyName, IsGenericType, IsGenericColor, VarietyLevel "
        strsql += " FROM qryFlowersCombination WHERE TypeId = " & FlowerTypeId.ToString

        ' These filters repeat the ones above because each SELECT in a UNION carries its own WHERE
        ' clause. Changing one half without the other makes the two halves return different
        ' combinations.
        If FlowerColorId <> -1 Then

            strsql += " AND ColorId = " & FlowerColorId.ToString

        End If

        If FlowerGradeId <> -1 Then

            If FlowerGradeId = -2 Then

                strsql += " AND GradeId = -1 "

            Else

                strsql += " AND GradeId = " & FlowerGradeId.ToString

            End If

        End If

        If FlowerVarietyId Is Nothing = False Then

            strsql += " AND VarietyId = " & FlowerVarietyId.ToString

        End If

        cnn.Open()

        Try
            cmm.Connection = cnn
            cmm.CommandText = strsql

            dr = cmm.ExecuteReader()

            ' The union selects no PriceLevelMatrixId, so each row takes the costs stored with no
            ' matrix (matrix 0 reads PriceLevelMatrixId IS NULL).
            While dr.Read()
                FlowersPriceLevelsCostList.Add(LoadFlowerPriceLevelsCost(dr, 0))
            End While

        Catch e As Exception

            Throw e

        Finally

            ' dr stays Nothing if ExecuteReader threw, so it is checked before it is closed. The
            ' command and connection are then released in every case.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If

            cmm.Dispose()
            cnn.Close()
            cnn.Dispose()

        End Try

        Return FlowersPriceLevelsCostList

    End Function

    ''' <summary>
    ''' Loads a FlowerPriceLevelCost object from the DB.
    ''' </summary>
    ''' <param name="DataReader">The Datareader object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadFlowerPriceLevelsCost(ByVal DataReader As IDataReader) As FlowerPriceLevelCost

        Dim FlowerPriceLevelsCost As New FlowerPriceLevelCost
        ' A new DBManagerFlowers is created for each row. Each row runs the type, grade and color
        ' lookups, a variety lookup when one is present, and the cost query, so a long combination
        ' list runs many queries.
        Dim DBManagerFlowers As New DBManagerFlowers(ConnString)

        ' The ids are passed as the reader's raw values, with no Cast, to the DBManagerFlowers
        ' lookups.
        FlowerPriceLevelsCost.FlowerType = DBManagerFlowers.GetFlowerType(DataReader.Item("FlowerTypeId"))
        FlowerPriceLevelsCost.FlowerGrade = DBManagerFlowers.GetFlowerGrade(DataReader.Item("FlowerGradeId"))
        FlowerPriceLevelsCost.FlowerColor = DBManagerFlowers.GetFlowerColor(DataReader.Item("FlowerColorId"))

        Dim FlowerVarid As Nullable(Of Integer)

        ' FlowerVarid starts as Nothing so that a row without a variety reaches the cost lookup
        ' with no variety value.
        FlowerVarid = Nothing

        ' The rows come from tblFlowersPriceLevels. A NULL variety leaves FlowerVarid Nothing,
        ' which GetPriceLevelsCost reads as no variety, and the row's own matrix is read too. A
        ' NULL matrix is cast to -1, which reads the costs stored with no matrix.
        If DataReader.Item("FlowerVarietyId") Is DBNull.Value = False Then
            FlowerVarid = DataReader.Item("FlowerVarietyId")
            FlowerPriceLevelsCost.FlowerVariety = DBManagerFlowers.GetFlowerVariety(DataReader.Item("FlowerVarietyId"))
        End If

        FlowerPriceLevelsCost.PriceLevelCost = GetPriceLevelsCost(Cast(DataReader.Item("PriceLevelMatrixId"), TypeCode.Int32, False), DataReader.Item("FlowerTypeId"), DataReader.Item("FlowerGradeId"), DataReader.Item("FlowerColorId"), FlowerVarid)

        Return FlowerPriceLevelsCost

    End Function

    ''' <summary>
    ''' Gets the cost for each Price Level of a Flower Type/Grade/Color/Variety combination.
    ''' </summary>
    ''' <param name="TypeId"></param>
    ''' <param name="GradeId"></param>
    ''' <param name="ColorId"></param>
    ''' <param name="VarietyId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPriceLevelsCost(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Nullable(Of Integer)) As List(Of PriceLevelCost)

        'Database connection
        Dim cnn As SqlConnection = New SqlConnection(ConnString)
        'Database command
        Dim cmm As SqlCommand = New SqlCommand()

        'Database reader to retrieve the values from the query
        Dim dr As SqlDataReader = Nothing
        Dim PriceLevelsCostList As New List(Of PriceLevelCost)
        ' Price is cast to decimal(28,3) in SQL, so prices come back rounded to three places; for
        ' example, 1.23456 is read as 1.235.
        Dim strsql As String = "SELECT FlowerPriceLevelId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, PriceLevelId,CAST(Price as decimal(28,3)) as Price, DateCreated, CreatedBy " & _
                               " FROM tblFlowersPriceLevels WHERE FlowerTypeId = " & TypeId.ToString
        ' Type, color and grade are always matched exactly. No PriceLevelMatrixId condition is
        ' added, so matching rows from every matrix are returned.
        strsql += " AND FlowerColorId = " & ColorId.ToString
        strsql += " AND FlowerGradeId = " & GradeId.ToString

        ' A VarietyId of Nothing or -1 selects the rows whose FlowerVarietyId is NULL, which
        ' matches how SaveFlowersPriceLevels stores variety -1. Any other value, for example 5,
        ' selects FlowerVarietyId = 5.
        If VarietyId Is Nothing = False Then


            If VarietyId = -1 Then
                strsql += " AND FlowerVarietyId IS NULL"
            Else
                strsql += " AND FlowerVarietyId = " & VarietyId.ToString
            End If

        Else
            strsql += " AND FlowerVarietyId IS NULL"
        End If

        ' The connection is opened before the Try block, so the Finally cleanup covers failures
        ' from the command setup onward.
        cnn.Open()

        Try
            cmm.Connection = cnn
            cmm.CommandText = strsql

            dr = cmm.ExecuteReader()

            While dr.Read()
                ' Each row passes through LoadPriceLevelCost, which runs one more price level
                ' lookup per row.
                PriceLevelsCostList.Add(LoadPriceLevelCost(dr))
            End While

        Catch e As Exception

            Throw e

        Finally

            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If

            cmm.Dispose()
            cnn.Close()
            cnn.Dispose()

        End Try

        Return PriceLevelsCostList

    End Function

    ''' <summary>
    ''' Loads a PriceLevelCost object from the DB.
    ''' </summary>
    ''' <param name="DataReader">The Datareader object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadPriceLevelCost(ByVal DataReader As IDataReader) As PriceLevelCost

        Dim PriceLevelCost As New PriceLevelCost
        PriceLevelCost.Id = Cast(DataReader("FlowerPriceLevelId"), TypeCode.Int32, False)
        ' The price arrives already rounded to three decimals by the SQL cast above.
        PriceLevelCost.Price = Cast(DataReader("Price"), TypeCode.Decimal, False)

        ' PriceLevelId is cast as Decimal and passed to GetPricelLevel, which is one more query
        ' for each cost row.
        PriceLevelCost.PriceLevel = GetPricelLevel(Cast(DataReader("PriceLevelId"), TypeCode.Decimal, False))

        Return PriceLevelCost

    End Function

    ''' <summary>
    ''' Inserts/update into the Database the PriceLevels -> Cost association
    ''' </summary>
    ''' <param name="FlowersPriceLevelsCost"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveFlowersPriceLevels(ByVal FlowersPriceLevelsCost As List(Of FlowerPriceLevelCost)) As List(Of FlowerPriceLevelCost)

        'Database connection
        Dim cnn As SqlConnection = New SqlConnection(ConnString)
        'Database command
        Dim cmm As SqlCommand = New SqlCommand()

        ' The whole save runs in one transaction. A failure at any point rolls back every delete
        ' and insert already made in this call and then rethrows.
        Dim trn As SqlTransaction = Nothing
        Dim strsql As String = ""

        Try
            cnn.Open()

            trn = cnn.BeginTransaction()

            cmm.Connection = cnn
            'Delete all the vinculations created for the flower
            cmm.CommandType = CommandType.Text
            ' Every DELETE, INSERT and identity read below reuses this single command, so each one
            ' runs inside the transaction.
            cmm.Transaction = trn

            For Each FlowerPriceLevelCost As FlowerPriceLevelCost In FlowersPriceLevelsCost

                For Each PriceLevelCost As PriceLevelCost In FlowerPriceLevelCost.PriceLevelCost

                    If IsDBNull(PriceLevelCost) = False Then

                        ' For each price level, the existing row for the same type, price level,
                        ' grade, color, variety and matrix is deleted first. Saving therefore
                        ' replaces an entry rather than adding a duplicate one.
                        strsql = " DELETE FROM tblFlowersPriceLevels" _
                            & " WHERE FlowerTypeId = " & FlowerPriceLevelCost.FlowerType.Id.ToString & " AND PriceLevelId = " & PriceLevelCost.PriceLevel.Id.ToString


                        strsql += " AND FlowerGradeId = " & FlowerPriceLevelCost.FlowerGrade.Id.ToString _
                                    & " AND FlowerColorId = " & FlowerPriceLevelCost.FlowerColor.Id.ToString

                        ' A variety Id of -1 is matched as FlowerVarietyId IS NULL, the same way
                        ' GetPriceLevelsCost reads it.
                        If FlowerPriceLevelCost.FlowerVariety.Id = -1 Then

                            strsql += " AND FlowerVarietyId IS NULL"

                        Else

                            strsql += " AND FlowerVarietyId = " & FlowerPriceLevelCost.FlowerVariety.Id.ToString

                        End If

                        'Associate the right Price Level Matrix
                        If FlowerPriceLevelCost.PriceLevelMatrixId > 0 Then
                            strsql += " AND PriceLevelMatrixId = " & FlowerPriceLevelCost.PriceLevelMatrixId.ToString
                        Else
                            strsql += " AND PriceLevelMatrixId IS NULL"
                        End If

                        cmm.CommandText = strsql
                        cmm.ExecuteNonQuery()


                        ' A price of 0 or less only deletes the entry. For example, saving price 0
                        ' for price level 3 removes that level's stored price and inserts nothing.
                        If PriceLevelCost.Price > 0 Then

                            strsql = "INSERT INTO [dbo].[tblFlowersPriceLevels]([FlowerTypeId],[FlowerGradeId],[FlowerColorId],[FlowerVarietyId],[PriceLevelId],[Price],[CreatedBy] ,[DateCreated] ,[PriceLevelMatrixId]) " + _
                                    "VALUES (" + FormatSQLString(FlowerPriceLevelCost.FlowerType.Id) + _
                                        "," + FormatSQLString(FlowerPriceLevelCost.FlowerGrade.Id) + _
                                        "," + FormatSQLString(FlowerPriceLevelCost.FlowerColor.Id)

                            ' This follows the same mapping as the DELETE: variety -1 is stored as
                            ' NULL, and every other Id is stored as given.
                            If FlowerPriceLevelCost.FlowerVariety.Id = -1 Then
                                strsql += ", NULL"
                            Else
                                strsql += "," + FormatSQLString(FlowerPriceLevelCost.FlowerVariety.Id)
                            End If

                            strsql += "," + FormatSQLString(PriceLevelCost.PriceLevel.Id)
                            strsql += "," + FormatSQLString(PriceLevelCost.Price)
                            strsql += "," + FormatSQLString(PriceLevelCost.CreatedBy)
                            ' DateCreated comes from the database server's GETDATE(), not from the
                            ' object being saved.
                            strsql += ",GETDATE()"

                            ' The matrix id is stored only when it is greater than 0; otherwise
                            ' NULL is stored, which the DELETE above matches on the next save.
                            If FlowerPriceLevelCost.PriceLevelMatrixId > 0 Then
                                strsql += "," + FormatSQLString(FlowerPriceLevelCost.PriceLevelMatrixId) + ")"
                            Else
                                strsql += ",NULL)"
                            End If


                            cmm.CommandText = strsql
                            cmm.ExecuteNonQuery()

                            ' @@IDENTITY returns the last identity value generated on this
                            ' connection. The value is written back into PriceLevelCost.Id, so the
                            ' caller's objects carry the keys of the rows just inserted.
                            cmm.CommandText = "SELECT @@IDENTITY"
                            PriceLevelCost.Id = cmm.ExecuteScalar

                        End If

                    End If

                Next

            Next

            ' The commit happens only after every entry has been processed, so either all prices
            ' are saved or none are.
            trn.Commit()

        Catch e As Exception
            ' Setting the parameter to Nothing changes only the local reference. The exception is
            ' rethrown, so the Return below is not reached on failure.
            FlowersPriceLevelsCost = Nothing
            If Not trn Is Nothing Then trn.Rollback()
            Throw e
        Finally
            ' Cleanup runs on success and on failure: the connection is closed, then the
            ' transaction, command and connection are disposed.
            cnn.Close()
            If Not trn Is Nothing Then trn.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try

        ' The list passed in is returned, with the Ids of newly inserted costs filled in. Entries
        ' whose price was 0 or less keep their old Id even though their row was deleted.
        Return FlowersPriceLevelsCost

    End Function

#End Region

End Class

' Reads flower varieties and their standard codes from SQL Server tables into ThinFlowerVariety
' and FlowerVarietyStandardCode objects. Each Get method opens its own SqlConnection and runs a
' SELECT. It passes each reader row to a Load method, then closes the reader, connection and
' command in a Finally block. LoadThinFlowerVariety maps every tblFlowers row, and it also looks
' up the flower type and the variety codes itself, so each returned variety costs more than one
' query. LoadFlowerVarietyStandardCode builds its nested variety through GetThinFlowerVariety,
' which opens a second connection while the caller's reader is still open.
#Region "Imports"

Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies
Imports JalriNo.General
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Enums
#End Region


Partial Public Class DBManagerFlowers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon


#Region "Load Methods"
    ''' <summary>
    ''' Maps the current row of a tblFlowers reader into a new ThinFlowerVariety. The caller must
    ''' already have called Read. The reader must carry every column named below except Identifier,
    ''' which is checked for first, or the name lookup on the reader throws. Each value goes through
    ''' DBManagerCommon.Cast with the TypeCode of the target property.
    ''' </summary>
    Protected Function LoadThinFlowerVariety(ByVal DataReader As IDataReader) As ThinFlowerVariety

        Dim FlowerVariety As New ThinFlowerVariety

        FlowerVariety.Id = DBManagerCommon.Cast(DataReader("FlowerId"), TypeCode.Int32, False)
        FlowerVariety.TypeId = DBManagerCommon.Cast(DataReader("TypeId"), TypeCode.Int32, False)
        FlowerVariety.Name = DBManagerCommon.Cast(DataReader("Variety"), TypeCode.String, False)
        FlowerVariety.PrimaryColorId = DBManagerCommon.Cast(DataReader("PrimaryColorId"), TypeCode.Int32, False)
        FlowerVariety.SecondaryColorId = DBManagerCommon.Cast(DataReader("SecondaryColorId"), TypeCode.Int32, False)
        FlowerVariety.Breeder = DBManagerCommon.Cast(DataReader("Breeder"), TypeCode.String, False)
        FlowerVariety.Description = DBManagerCommon.Cast(DataReader("Description"), TypeCode.String, False)
        FlowerVariety.SellingPoints = DBManagerCommon.Cast(DataReader("SellingPoints"), TypeCode.String, False)
        FlowerVariety.SubstituteId1 = DBManagerCommon.Cast(DataReader("SubstituteId1"), TypeCode.Int32, False)
        FlowerVariety.SubstituteId2 = DBManagerCommon.Cast(DataReader("SubstituteId2"), TypeCode.Int32, False)
        FlowerVariety.SubstituteId3 = DBManagerCommon.Cast(DataReader("SubstituteId3"), TypeCode.Int32, False)
        FlowerVariety.SubstituteId4 = DBManagerCommon.Cast(DataReader("SubstituteId4"), TypeCode.Int32, False)
        FlowerVariety.VaseLife = DBManagerCommon.Cast(DataReader("VaseLife"), TypeCode.Int32, False)
        FlowerVariety.OpeningPercentage = DBManagerCommon.Cast(DataReader("OpeningPercentage"), TypeCode.Double, False)
        FlowerVariety.FlowersPerStem = DBManagerCommon.Cast(DataReader("FlowersPerStem"), TypeCode.Int32, False)
        FlowerVariety.BudSize = DBManagerCommon.Cast(DataReader("BudSize"), TypeCode.Double, False)
        FlowerVariety.FlowerSize = DBManagerCommon.Cast(DataReader("FlowerSize"), TypeCode.Double, False)
        FlowerVariety.PrimaryRHS = DBManagerCommon.Cast(DataReader("PrimaryRHS"), TypeCode.String, False)
        FlowerVariety.SecondaryRHS = DBManagerCommon.Cast(DataReader("SecondaryRHS"), TypeCode.String, False)
        FlowerVariety.StemStrength = DBManagerCommon.Cast(DataReader("StemStrength"), TypeCode.Int32, False)
        FlowerVariety.StemLength30 = DBManagerCommon.Cast(DataReader("StemLength30"), TypeCode.Double, False)
        FlowerVariety.StemLength40 = DBManagerCommon.Cast(DataReader("StemLength40"), TypeCode.Double, False)
        FlowerVariety.StemLength50 = DBManagerCommon.Cast(DataReader("StemLength50"), TypeCode.Double, False)
        FlowerVariety.StemLength60 = DBManagerCommon.Cast(DataReader("StemLength60"), TypeCode.Double, False)
        FlowerVariety.StemLength70 = DBManagerCommon.Cast(DataReader("StemLength70"), TypeCode.Double, False)
        FlowerVariety.StemLength80 = DBManagerCommon.Cast(DataReader("StemLength80"), TypeCode.Double, False)
        FlowerVariety.ProductivityWeek1 = DBManagerCommon.Cast(DataReader("ProductivityWeek1"), TypeCode.Int32, False)
        FlowerVariety.ProductivityWeek2 = DBManagerCommon.Cast(DataReader("ProductivityWeek2"), TypeCode.Int32, False)
        FlowerVariety.ProductivityWeek3 = DBManagerCommon.Cast(DataReader("ProductivityWeek3"), TypeCode.Int32, False)
        FlowerVariety.ProductivityWeek4 = DBManagerCommon.Cast(DataReader("ProductivityWeek4"), TypeCode.Int32, False)
        FlowerVariety.ProductivityWeek5 = DBManagerCommon.Cast(DataReader("ProductivityWeek5"), TypeCode.Int32, False)
        FlowerVariety.Productivity1 = DBManagerCommon.Cast(DataReader("Productivity1"), TypeCode.Double, False)
        FlowerVariety.Productivity2 = DBManagerCommon.Cast(DataReader("Productivity2"), TypeCode.Double, False)
        FlowerVariety.Productivity3 = DBManagerCommon.Cast(DataReader("Productivity3"), TypeCode.Double, False)
        FlowerVariety.Productivity4 = DBManagerCommon.Cast(DataReader("Productivity4"), TypeCode.Double, False)
        FlowerVariety.Productivity5 = DBManagerCommon.Cast(DataReader("Productivity5"), TypeCode.Double, False)
        FlowerVariety.Scent = DBManagerCommon.Cast(DataReader("Scent"), TypeCode.Int32, False)


        ' The OwnerCompanyId column fills OwnerId, so the entity name and the column name differ
        ' here.
        FlowerVariety.OwnerId = DBManagerCommon.Cast(DataReader("OwnerCompanyId"), TypeCode.Int32, False)
        FlowerVariety.ForeignId = DBManagerCommon.Cast(DataReader("ForeignId"), TypeCode.Int32, False)
        FlowerVariety.DateModified = DBManagerCommon.Cast(DataReader("DateModIFied"), TypeCode.DateTime, False)
        FlowerVariety.DateTransferred = DBManagerCommon.Cast(DataReader("DateTransferred"), TypeCode.DateTime, False)
        FlowerVariety.CreationDate = DBManagerCommon.Cast(DataReader("CreationDate"), TypeCode.DateTime, False)
        FlowerVariety.CreatedBy = DBManagerCommon.Cast(DataReader("CreatedBy"), TypeCode.String, False)
        FlowerVariety.DateModified = DBManagerCommon.Cast(DataReader("ModIFicationDate"), TypeCode.DateTime, False)
        FlowerVariety.ModIFiedBy = DBManagerCommon.Cast(DataReader("ModIFiedBy"), TypeCode.String, False)

        FlowerVariety.Active = DBManagerCommon.Cast(DataReader("Active"), TypeCode.Boolean, False)
        ' TransferredBy and GlobalID are not read from the row and are set to empty strings for
        ' every variety.
        FlowerVariety.TransferredBy = ""
        ' The type is fetched by the TypeId read above, and TypeId is then taken back from the
        ' returned type. The next line needs GetFlowerType to return an object, because its Id is
        ' read directly.
        FlowerVariety.Type = GetFlowerType(FlowerVariety.TypeId)
        FlowerVariety.TypeId = FlowerVariety.Type.Id
        FlowerVariety.GlobalID = ""

        ' A stored GlobalPermission of -1 counts as unset and becomes
        ' GlobalPermissions.ReadnWrite. Any other value, for example 2, is copied as is. The
        ' column is cast twice, once for the test and once for the assignment.
        If DBManagerCommon.Cast(DataReader("GlobalPermission"), TypeCode.Int32, False) <> -1 Then
            FlowerVariety.GlobalPermission = DBManagerCommon.Cast(DataReader("GlobalPermission"), TypeCode.Int32, False)
        Else
            FlowerVariety.GlobalPermission = GlobalPermissions.ReadnWrite
        End If

        ' Identifier is optional, so the schema table is searched for a column of that name before
        ' the value is read. Readers over tables without that column still load. When the column
        ' is present and not DBNull, its text is parsed with Guid.Parse, which throws on text that
        ' is not a GUID.
        If DataReader.GetSchemaTable.Select("ColumnName='Identifier'").Length > 0 AndAlso _
            DataReader("Identifier") IsNot DBNull.Value Then
            FlowerVariety.Identifier = Guid.Parse(DataReader("Identifier").ToString)
        Else
            FlowerVariety.Identifier = Nothing
        End If

        ' The codes are looked up by the FlowerId column, which is the same value already stored
        ' in Id.
        FlowerVariety.FlowerVarietyCodes = GetFlowerVarietyCodes(DBManagerCommon.Cast(DataReader("FlowerId"), TypeCode.Int32, False))

        Return FlowerVariety
    End Function

    ''' <summary>
    ''' Maps a tblFlowerVarietiesStandardCodes row. The variety and the code type are not taken from
    ''' the row but fetched by their ids. The variety comes through GetThinFlowerVariety on its own
    ''' connection, and the type through a DBManagerGeneral built on the same connection string.
    ''' </summary>
    Protected Function LoadFlowerVarietyStandardCode(ByVal DataReader As IDataReader) As FlowerVarietyStandardCode

        Dim FlowerVarietyStandardCode As New FlowerVarietyStandardCode
        Dim DBGeneral As New DBManagerGeneral(Connstring)


        FlowerVarietyStandardCode.Id = FormatLoadEntitieInteger(DataReader("FlowerVarietyStandardCodeId"))
        ' When no tblFlowers row matches FlowerVarietyId, GetThinFlowerVariety returns Nothing and
        ' this property stays Nothing.
        FlowerVarietyStandardCode.FlowerVariety = GetThinFlowerVariety(FormatLoadEntitieInteger(DataReader("FlowerVarietyId")))
        FlowerVarietyStandardCode.StandardCodeType = DBGeneral.GetStandardCodeType(FormatLoadEntitieInteger(DataReader("StandardCodeTypeId")))
        FlowerVarietyStandardCode.Code = FormatLoadEntitieString(DataReader("Code"))

        Return FlowerVarietyStandardCode
    End Function
#End Region

#Region "Get Methods"

    ''' <summary>
    ''' Returns the standard code with the given id, or Nothing when no row matches.
    ''' </summary>
    Public Function GetFlowerVarietyStandardCode(ByVal FlowerVarietyStandardCodeId As Integer) As FlowerVarietyStandardCode
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim FlowerVarietyStandardCode As New FlowerVarietyStandardCode
        ' The Integer id is joined into the SQL text as its decimal string, for example 42 gives
        ' "... WHERE FlowerVarietyStandardCodeId = 42".
        Dim strSQL = "SELECT * FROM tblFlowerVarietiesStandardCodes WHERE FlowerVarietyStandardCodeId = " & FlowerVarietyStandardCodeId.ToString

        'open the connection
        objConnection.Open()
        'point the command object to the connection
        objCommand.Connection = objConnection
        'set the command text (stored procedure name or SQL statement)
        objCommand.CommandText = strSQL

        ' Open runs before this Try, so an exception from Open propagates straight to the caller
        ' and the Finally block only runs once the connection is open.
        Try
            'execute the command
            DataReader = objCommand.ExecuteReader
            ' Only the first row is read, as expected for a lookup by key.
            If DataReader.Read Then
                FlowerVarietyStandardCode = LoadFlowerVarietyStandardCode(DataReader)
            Else
                ' The object created at declaration is dropped here, so a missing id yields
                ' Nothing rather than an empty object.
                FlowerVarietyStandardCode = Nothing
            End If

        Catch ex As Exception
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                ' DataReader is still Nothing here if ExecuteReader threw, hence the test. The
                ' reader is closed before its connection.
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try

        Return FlowerVarietyStandardCode
    End Function

    ''' <summary>
    ''' Fetches one tblFlowers row by FlowerId. FlowerVariety starts as Nothing and is set only
    ''' after a successful Read, so an unknown id returns Nothing.
    ''' </summary>
    Public Function GetThinFlowerVariety(ByVal FlowerId As Integer) As ThinFlowerVariety
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerVariety As ThinFlowerVariety = Nothing
        Try
            'open the connection
            objConnection.Open()
            'point the command object to the connection
            objCommand.Connection = objConnection
            'set the command text (stored procedure name or SQL statement)
            objCommand.CommandText = "SELECT * FROM tblFlowers WHERE FlowerId = " & FlowerId.ToString

            'execute the command
            DataReader = objCommand.ExecuteReader
            If DataReader.Read Then FlowerVariety = LoadThinFlowerVariety(DataReader)

        Catch ex As Exception
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try
        Return FlowerVariety
    End Function

    Public Function GetThinFlowerVarietiesByName(ByVal Name As String) As List(Of ThinFlowerVariety)
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerVarieties As New List(Of ThinFlowerVariety)
        Try
            'open the connection
            objConnection.Open()
            'point the command object to the connection
            objCommand.Connection = objConnection
            'set the command text (stored procedure name or SQL statement)
            objCommand.CommandText = "SELECT * FROM tblFlowers WHERE Variety LIKE '%' + @Name + '%'"
            objCommand.Parameters.AddWithValue("@Name", Name.Trim)

            'execute the command
            DataReader = objCommand.ExecuteReader
            Do While DataReader.Read
                FlowerVarieties.Add(LoadThinFlowerVariety(DataReader))
            Loop
        Catch ex As Exception
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try
        Return FlowerVarieties
    End Function

    ''' <summary>
    ''' Exact match on the trimmed Variety and on TypeId. Unlike GetThinFlowerVariety, a miss
    ''' returns the empty ThinFlowerVariety created at declaration, not Nothing, so a miss cannot be
    ''' detected by comparing with Nothing.
    ''' </summary>
    Public Function GetThinFlowerVarietyByNameAndTypeId(ByVal Name As String, ByVal TypeId As Integer) As ThinFlowerVariety
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerVariety As New ThinFlowerVariety
        Try
            'open the connection
            objConnection.Open()
            'point the command object to the connection
            objCommand.Connection = objConnection
            'set the command text (stored procedure name or SQL statement)
            objCommand.CommandText = "SELECT * FROM tblFlowers WHERE Variety = @Name AND TypeId = " & TypeId.ToString
            objCommand.Parameters.AddWithValue("@Name", Name.Trim)

            'execute the command
            DataReader = objCommand.ExecuteReader
            ' When several rows match, each overwrites the previous one, so the last row the
            ' server returns is the one kept.
            Do While DataReader.Read
                FlowerVariety = LoadThinFlowerVariety(DataReader)
            Loop
        Catch ex As Exception
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try
        Return FlowerVariety
    End Function

    ''' <summary>
    ''' Reads from the global database (GlobalConnString) when IsGlobalFlowerColor is True,
    ''' otherwise from ConnString. FlowerVarietyIds is a comma-separated id list put into an IN
    ''' clause. An empty string skips the WHERE clause and returns the whole table.
    ''' </summary>
    Public Function GetThinFlowerVarieties(ByVal IsGlobalFlowerColor As Boolean, ByVal FlowerVarietyIds As String) As List(Of ThinFlowerVariety)
        Dim objConnection As SqlConnection
        Dim objCommand As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerVarieties As New List(Of ThinFlowerVariety)
        Try

            If IsGlobalFlowerColor Then
                objConnection = New SqlConnection(GlobalConnString)
            Else
                objConnection = New SqlConnection(ConnString)
            End If

            'open the connection
            objConnection.Open()
            'point the command object to the connection
            objCommand.Connection = objConnection
            'set the command text (stored procedure name or SQL statement)
            objCommand.CommandText = "SELECT * FROM tblFlowers "

            If FlowerVarietyIds <> "" Then
                ' The list may contain only digits, whitespace and commas. "3, 7,12" passes, while
                ' "3;7" raises ArgumentException before any query runs.
                If Not Regex.IsMatch(FlowerVarietyIds, "^[\d\s,]*$") Then
                    Throw New ArgumentException("Invalid flower variety id list.", "FlowerVarietyIds")
                End If
                ' The base command text already ends with a space after tblFlowers, so WHERE can
                ' be appended directly.
                objCommand.CommandText &= "WHERE FlowerId IN (" & FlowerVarietyIds & ")"
            End If

            'execute the command
            DataReader = objCommand.ExecuteReader
            Do While DataReader.Read
                FlowerVarieties.Add(LoadThinFlowerVariety(DataReader))
            Loop
        Catch ex As ExecutionEngineException
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try
        Return FlowerVarieties
    End Function

    ''' <summary>
    ''' Loads every tblFlowers row with no filter and no ORDER BY, so row order is whatever the
    ''' server returns. Each row still triggers the type and code lookups in LoadThinFlowerVariety.
    ''' </summary>
    Public Function GetAllThinFlowerVarieties() As List(Of ThinFlowerVariety)
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim FlowerVarieties As New List(Of ThinFlowerVariety)
        Try
            'open the connection
            objConnection.Open()
            'point the command object to the connection
            objCommand.Connection = objConnection
            'set the command text (stored procedure name or SQL statement)
            objCommand.CommandText = "  SELECT * FROM tblFlowers"

            'execute the command
            DataReader = objCommand.ExecuteReader
            Do While DataReader.Read
                FlowerVarieties.Add(LoadThinFlowerVariety(DataReader))
            Loop

        Catch ex As Exception
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try
        Return FlowerVarieties
    End Function

    ''' <summary>
    ''' Filters on Active and sorts by an ORDER BY built from SortBy and SortMode joined by one
    ''' space. For example, SortBy "Variety" with SortMode "DESC" gives "ORDER BY Variety DESC".
    ''' </summary>
    Public Function GetThinFlowerVarieties(ByVal IsActive As Boolean, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinFlowerVariety)
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim FlowerVarieties As New List(Of ThinFlowerVariety)

        ' The Boolean is turned into 0 or 1 because it is compared against the Active column as a
        ' number in the SQL text.
        Dim ActiveVal As Integer = 0
        Try
            If IsActive Then
                ActiveVal = 1
            End If
            'open the connection
            objConnection.Open()
            'point the command object to the connection
            objCommand.Connection = objConnection
            'set the command text (stored procedure name or SQL statement)
            objCommand.CommandText = "  SELECT * FROM tblFlowers "
            objCommand.CommandText &= " WHERE Active = " & ActiveVal.ToString
            Dim OrderBy As String = SortBy & " " & SortMode
            ' The joined expression must be one or more comma-separated column names. Each name is
            ' a single word, optionally in square brackets and optionally followed by ASC or DESC
            ' in any letter case. "Variety desc" and "[TypeId], Variety ASC" pass. "f.Variety"
            ' fails because a dot is not a word character, and two empty inputs give " ", which
            ' fails because at least one word is required. A failure raises ArgumentException
            ' naming SortBy, even when the bad part came from SortMode.
            If Not Regex.IsMatch(OrderBy, "^\s*\[?\w+\]?(\s+(ASC|DESC))?(\s*,\s*\[?\w+\]?(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("Invalid sort expression.", "SortBy")
            End If
            ' The validated expression is appended as it stands, so column names must match
            ' tblFlowers exactly or the server rejects the query.
            objCommand.CommandText &= " ORDER BY " & OrderBy

            'execute the command
            DataReader = objCommand.ExecuteReader
            Do While DataReader.Read
                FlowerVarieties.Add(LoadThinFlowerVariety(DataReader))
            Loop

        Catch ex As ExecutionEngineException
            'manage the exception...obviously
            Throw ex
        Finally
            'close the connection
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try
        Return FlowerVarieties
    End Function

#End Region
End Class

' Reads and writes flower reference data in SQL Server: color, type and grade integration codes,
' recipes, type/color links, generic colors, variety clones and color categories. Each method
' opens its own SqlConnection from ConnString, runs one or a few statements, and closes and
' disposes the connection and command in a Finally block; the only instance state read is
' ConnString. The Check*ByIntegrationCode methods turn an external code into an internal id
' through a ByRef argument and return a found flag. Row-reading methods hand each reader row to a
' Load* mapper. SaveFlowerVarietyClone picks insert or update from an Id of -1, and
' InactivateFlowerVarietiesFromJalreRia must update flowers before it recomputes the type flags.
Imports System.Data.SqlClient
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums

Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class DBManagerFlowers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Flowers Color Code "


    ''' <summary>
    ''' Looks up tblFlowerColorsCodes by CodeTypeId and code; ExecuteScalar gives the first column
    ''' of the first matching row, or Nothing when no row matches, in which case False is returned
    ''' and ExternalColorId keeps its prior value. Example: code type 3 with a code whose row has
    ''' FlowerColorId 12 sets ExternalColorId to 12 and returns True. If several rows match, only
    ''' the first one read is used.
    ''' </summary>
    Public Function CheckFlowerColorByIntegrationCode(ByVal FlowerColorCode As FlowerColorCode, ByVal CodeTypeId As Integer, ByVal StandardId As Integer, ByRef ExternalColorId As Integer) As Boolean
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim SearchText As String = ""
        SearchText = " SELECT FlowerColorId FROM tblFlowerColorsCodes WHERE CodeTypeId = " + CodeTypeId.ToString
        SearchText = SearchText + " AND Code = " + FormatSQLString(FlowerColorCode.Code)
        Connection.Open()
        Command.CommandText = SearchText
        Command.Connection = Connection
        Try
            Dim FlowerColorId = Command.ExecuteScalar()
            If FlowerColorId Is Nothing Then
                Return False
            Else
                ExternalColorId = CInt(FlowerColorId)
                Return True
            End If
        Catch e As Exception
            Throw e
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

#End Region

#Region "Flowers Type Code "

    ''' <summary>
    ''' Same lookup as the color check, against tblFlowerTypesCodes: ExternalTypeId is written only
    ''' when a row is found, and the Boolean tells the caller whether it was.
    ''' </summary>
    Public Function CheckFlowerTypeByIntegrationCode(ByVal FlowerTypeCode As FlowerTypeCode, ByVal CodeTypeId As Integer, ByVal StandardId As Integer, ByRef ExternalTypeId As Integer) As Boolean
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim SearchText As String = ""
        SearchText = " SELECT FlowerTypeId FROM tblFlowerTypesCodes WHERE CodeTypeId = " + CodeTypeId.ToString
        SearchText = SearchText + " AND Code = " + FormatSQLString(FlowerTypeCode.Code)
        Connection.Open()
        Command.CommandText = SearchText
        Command.Connection = Connection
        Try
            Dim FlowerTypeId = Command.ExecuteScalar()
            If FlowerTypeId Is Nothing Then
                Return False
            Else
                ExternalTypeId = CInt(FlowerTypeId)
                Return True
            End If
        Catch e As Exception
            Throw e
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function

#End Region

#Region "Flowers Grades Code"
    ''' <summary>
    ''' Same lookup as the color and type checks, against tblFlowerGradesCodes; on no match it
    ''' returns False and ExternalGradeId is left untouched.
    ''' </summary>
    Public Function CheckFlowerGradeByIntegrationCode(ByVal FlowerGradeCode As FlowerGradeCode, ByVal CodeTypeId As Integer, ByVal StandardId As Integer, ByRef ExternalGradeId As Integer) As Boolean
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim SearchText As String = ""
        SearchText = " SELECT FlowerGradeId FROM tblFlowerGradesCodes WHERE CodeTypeId = " + CodeTypeId.ToString
        SearchText = SearchText + " AND Code = " + FormatSQLString(FlowerGradeCode.Code)
        Connection.Open()
        Command.CommandText = SearchText
        Command.Connection = Connection
        Try
            Dim FlowerGradeId = Command.ExecuteScalar()
            If FlowerGradeId Is Nothing Then
                Return False
            Else
                ExternalGradeId = CInt(FlowerGradeId)
                Return True
            End If
        Catch e As Exception
            Throw e
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function
#End Region

#Region "Flower Recipe Mode"

    ''' <summary>
    ''' Returns a new, empty ThinFlowerComponent rather than Nothing when no recipe has this Id; if
    ''' several rows share the Id, each is loaded in turn and the last one read is returned.
    ''' </summary>
    Public Function GetFlowerRecipeById(ByVal Id As Integer) As ThinFlowerComponent

        Dim FlowerComponent As New ThinFlowerComponent

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim SearchText As String = " SELECT * from tblFlowerRecipes WHERE Id = " + Id.ToString

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SearchText
        Try
            DataReader = Command.ExecuteReader()
            While DataReader.Read()
                FlowerComponent = LoadThinFlowerComponet(DataReader)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                End If
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return FlowerComponent
    End Function

#End Region

    ''' <summary>
    ''' Fetches the dictionary code for one exact type, grade, color and variety combination. With
    ''' no matching row ExecuteScalar returns Nothing, so the caller gets Nothing; any error while
    ''' executing gives "". A failure to open the connection happens before the Try and reaches the
    ''' caller.
    ''' </summary>
    Public Function GetJalreRiaIntegrationCode(ByVal FlowerTypeId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerVarietyId As Integer) As String
        Dim oConnection As New SqlConnection(Me.ConnString)
        Dim oCommand As New SqlCommand
        Dim cCode As String
        Dim cSearch As String = ""
        cSearch = " SELECT Code FROM tblJalreRiaFlowersDictionary WHERE TypeId = " + FlowerTypeId.ToString
        cSearch = cSearch + " AND GradeId = " + FlowerGradeId.ToString + " AND ColorId = " + FlowerColorId.ToString
        cSearch = cSearch + " AND VarietyId = " + FlowerVarietyId.ToString
        oConnection.Open()
        oCommand.CommandText = cSearch
        oCommand.Connection = oConnection
        Try
            ' The Object result is converted implicitly to String; a NULL Code value cannot be
            ' converted, and that exception lands in the Catch, giving "".
            cCode = oCommand.ExecuteScalar()
        Catch ex As Exception
            cCode = ""
        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
        Return cCode
    End Function

#Region "Flower Variety"
    ''' <summary>
    ''' Makes sure the placeholder grade with GradeId -1 and name '-' exists, inserting it only when
    ''' the count is 0, so repeated calls leave a single row.
    ''' </summary>
    Public Sub CreateDefaultFLowerGrade()
        Dim iResult As Integer
        Dim CountSQL As String = " SELECT COUNT(0) FROM tblFlowerGrades WHERE GradeId=-1"

        iResult = ExecuteScalar(CountSQL)
        If iResult = 0 Then
            CountSQL = "INSERT INTO tblFlowerGrades (GradeId,Name,CreationDate,Active) VALUES(-1,'-',GETDATE(),1)"
            ExecuteNonQuery(CountSQL)
        End If
    End Sub

#End Region

#Region "Flower type and color"
    ''' <summary>
    ''' Deletes type/color pairs that no flower uses as its TypeId and PrimaryColorId, and returns
    ''' the number of rows deleted. Pairs are compared as text keys, e.g. type 5 with color 12
    ''' becomes '5-12'; the hyphen keeps type 1/color 23 ('1-23') apart from type 12/color 3
    ''' ('12-3'). If any flower has a NULL TypeId or PrimaryColorId its key is NULL, and NOT IN
    ''' against a list holding NULL matches nothing, so no row is deleted.
    ''' </summary>
    Public Function DeleteFlowerAndTypeWithOutVarieties() As Integer
        Dim DeleteSQL As String = ""

        DeleteSQL = " DELETE FROM  tblFlowerTypesAndColors  WHERE  CAST( tblFlowerTypesAndColors.TypeId AS VARCHAR)    + '-' + CAST( tblFlowerTypesAndColors.ColorId AS VARCHAR) IN  ( SELECT   CAST(TypeId AS VARCHAR)   +'-'+  CAST(ColorId AS VARCHAR) from tblFlowerTypesAndColors   WHERE   CAST(tblFlowerTypesAndColors.TypeId  AS VARCHAR) +'-' + CAST(tblFlowerTypesAndColors.ColorId  AS VARCHAR)  NOT IN (select CAST(TypeId AS VARCHAR) +'-' + CAST(PrimaryColorId AS VARCHAR)  from tblflowers) ) "
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand(DeleteSQL, Connection)
        Connection.Open()
        ' There is no Catch: errors reach the caller, and Finally still closes and disposes.
        Try
            Return Command.ExecuteNonQuery()
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the colors linked to the given type through tblFlowerTypesAndColors, leaving out
    ''' generic colors and ColorId 0, sorted by color name; the list is empty when the type has no
    ''' such links.
    ''' </summary>
    Public Function GetFlowerNotTypesAndColorsGenerics(ByVal FlowerTypeId As Integer) As List(Of FlowerColor)
        Dim oConnection As New SqlConnection(Me.ConnString)
        Dim oCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing
        Dim cSearch As String
        Dim aNotTypesAndColorsGeneric As New List(Of FlowerColor)
        cSearch = "  SELECT * FROM tblFlowerColors INNER JOIN "
        cSearch = cSearch + "  tblFlowerTypesAndColors ON tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId"
        cSearch = cSearch + " WHERE tblFlowerTypesAndColors.TypeId = " + FlowerTypeId.ToString
        cSearch = cSearch + " AND tblFlowerColors.IsGenericColor=0 AND tblFlowerColors.ColorId<>0"
        cSearch = cSearch + " ORDER BY tblFlowerColors.Name"


        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = cSearch
        Try
            oDataReader = oCommand.ExecuteReader()
            While oDataReader.Read()
                Dim oQualityStressColor As FlowerColor
                oQualityStressColor = LoadFlowerColor(oDataReader)
                aNotTypesAndColorsGeneric.Add(oQualityStressColor)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()

        End Try
        Return aNotTypesAndColorsGeneric

    End Function

    'get colors not related to table tblcolors 
    Public Function GetFlowerNotColorsGenerics(ByVal SortBy As String, ByVal SortMode As String) As List(Of FlowerColor)
        ' Returns every non-generic color except ColorId 0, ordered by the caller's column and
        ' direction when they pass the check below, and by Name ascending otherwise.
        Dim oConnection As New SqlConnection(Me.ConnString)
        Dim oCommand As New SqlCommand
        Dim oDataReader As SqlDataReader = Nothing
        Dim cSearch As String
        Dim aNotColorsGeneric As New List(Of FlowerColor)
        cSearch = "SELECT * FROM tblFlowerColors "
        cSearch = cSearch + " WHERE IsGenericColor=0 AND ColorId<>0"

        ' SortBy is spliced into the SQL only if it consists of letters, digits, underscores, dots
        ' and brackets, and SortMode only if it is empty or ASC/DESC in any case after trimming.
        ' Example: "Name" with "desc" gives ORDER BY Name desc; "Name;x" fails and falls back to
        ' Name ASC. An empty SortMode leaves the server's default ascending order.
        If Not String.IsNullOrEmpty(SortBy) AndAlso Regex.IsMatch(SortBy, "^[A-Za-z0-9_\.\[\]]+$") AndAlso (String.IsNullOrEmpty(SortMode) OrElse Regex.IsMatch(SortMode.Trim(), "^(ASC|DESC)$", RegexOptions.IgnoreCase)) Then
            cSearch = cSearch + " ORDER BY " + SortBy + " " + SortMode

        Else
            cSearch = cSearch + " ORDER BY Name ASC "
        End If

        oConnection.Open()
        Try
            oCommand.Connection = oConnection
            oCommand.CommandText = cSearch
            oDataReader = oCommand.ExecuteReader()
            While oDataReader.Read()
                Dim oQualityStressColor As FlowerColor
                oQualityStressColor = LoadFlowerColor(oDataReader)
                aNotColorsGeneric.Add(oQualityStressColor)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing AndAlso Not oDataReader.IsClosed Then
                oDataReader.Close()
            End If
            oCommand.Dispose()
            oConnection.Close()
            oConnection.Dispose()
        End Try

        Return aNotColorsGeneric

    End Function

#End Region
#Region "Flower Variety Clones"

    ''' <summary>
    ''' Runs the GetFlowerVarietyClones stored procedure, passing search text, page size, page
    ''' number and sort values unchanged; searching, paging and sorting are applied inside the
    ''' procedure, and this method only maps the returned rows in order.
    ''' </summary>
    Public Function GetFlowerVarietyClones(ByVal SearchText As String, ByVal PageSize As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As List(Of FlowerVarietyClone)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim sStoreProcedure As String = "GetFlowerVarietyClones"

        Dim aFlowerVarietyClones As New List(Of FlowerVarietyClone)


        Connection.Open()
        Try

            Dim SearchTextCS As String = "''"

            Command.Connection = Connection
            Command.CommandText = sStoreProcedure
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.Add("@SearchText", SqlDbType.VarChar)
            Command.Parameters.Add("@PageSize", SqlDbType.Int)
            Command.Parameters.Add("@PageNumber", SqlDbType.Int)
            Command.Parameters.Add("@SortBy", SqlDbType.VarChar)
            Command.Parameters.Add("@SortMode", SqlDbType.VarChar)

            Command.Parameters("@SearchText").Value = SearchText
            Command.Parameters("@PageSize").Value = PageSize
            Command.Parameters("@PageNumber").Value = PageNumber
            Command.Parameters("@SortBy").Value = SortBy
            Command.Parameters("@SortMode").Value = SortMode


            DataReader = Command.ExecuteReader()

            While DataReader.Read()
                Dim oFlowerVarietyClones As FlowerVarietyClone
                ' Each row goes through LoadFlowerVarietyClone, which calls GetThinFlowerVariety
                ' for that row while this reader is still open.
                oFlowerVarietyClones = LoadFlowerVarietyClone(DataReader)
                aFlowerVarietyClones.Add(oFlowerVarietyClones)
            End While

        Catch ex As Exception
            Throw ex

        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return aFlowerVarietyClones

    End Function


    ''' <summary>
    ''' Maps one clone row. The reader must expose FlowerVarietyCloneId, FlowerVarietyId, Name,
    ''' LaboratoryVendorId, LaboratoryVendor, CloneDate, IsActive, CreationUtcDate, CreatedBy and
    ''' MaxItems. MaxItems is stored in ParentSetMaxItems.
    ''' </summary>
    Private Function LoadFlowerVarietyClone(ByVal DataReader As IDataReader) As FlowerVarietyClone
        Dim flowersManager As New DBManagerFlowers(ConnString)
        Dim varietyClone As New FlowerVarietyClone
        Dim Command As New SqlCommand
        Command.Connection = New SqlConnection(ConnString)
        Command.Connection.Open()

        Try
            varietyClone.Id = Cast(DataReader("FlowerVarietyCloneId"), TypeCode.Int32, False)
            ' FlowerVarietyId goes through CInt rather than Cast, so that column must hold a
            ' number; the variety is then fetched as a thin variety from that id.
            varietyClone.FlowerVariety = GetThinFlowerVariety(CInt(DataReader("FlowerVarietyId")))
            varietyClone.Name = Cast(DataReader("Name"), TypeCode.String, False)
            varietyClone.LaboratoryVendorId = Cast(DataReader("LaboratoryVendorId"), TypeCode.Int32, False)
            varietyClone.LaboratoryVendor = Cast(DataReader("LaboratoryVendor"), TypeCode.String, False)
            varietyClone.CloneDate = Cast(DataReader("CloneDate"), TypeCode.DateTime, False)
            varietyClone.IsActive = Cast(DataReader("IsActive"), TypeCode.Boolean, False)
            varietyClone.CreationUtcDate = Cast(DataReader("CreationUtcDate"), TypeCode.DateTime, False)
            varietyClone.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
            varietyClone.ParentSetMaxItems = Cast(DataReader("MaxItems"), TypeCode.Int32, False)

        Catch ex As Exception
            Throw ex

        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try

        Return varietyClone
    End Function

    ''' <summary>
    ''' An Id of -1 means a new clone: a name suffix is added, a new id is allocated and the row is
    ''' inserted in one transaction. Any other Id updates that row without a transaction. The same
    ''' object is returned with its new Id and Name after an insert.
    ''' </summary>
    Public Function SaveFlowerVarietyClone(ByVal FlowerVarietyClone As FlowerVarietyClone) As FlowerVarietyClone
        Dim SqlStatement As New StringBuilder
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            If (FlowerVarietyClone.Id = -1) Then
                ' The suffix takes the year from CloneDate but the week of year from today's date,
                ' so the two parts can describe different dates. Example: "Rose A" becomes "Rose
                ' A", then the CloneDate year, then today's week number, separated by spaces.
                Dim week As Integer = DatePart("ww", Today)
                FlowerVarietyClone.Name = FlowerVarietyClone.Name.ToString & " " & FlowerVarietyClone.CloneDate.Year.ToString & " " & week.ToString

                ' Next id is the current maximum plus one, or 1 on an empty table. UPDLOCK with
                ' HOLDLOCK inside the transaction keeps the lock until Commit, so a second insert
                ' running at the same time cannot read the same maximum.
                SqlStatement.Append("SELECT ISNULL(MAX(FlowerVarietyCloneId), 0) + 1 FROM tblFlowerVarietyClones WITH (UPDLOCK, HOLDLOCK)")
                ' The transaction must be started before the SELECT runs, so that the lock taken
                ' there is still held when the INSERT executes.
                Command.Transaction = Connection.BeginTransaction()
                Command.CommandText = SqlStatement.ToString()
                FlowerVarietyClone.Id = Command.ExecuteScalar

                ' A fresh builder stops the INSERT text from being appended to the SELECT text.
                SqlStatement = New StringBuilder

                SqlStatement.Append("INSERT INTO tblFlowerVarietyClones ")
                SqlStatement.Append("(FlowerVarietyCloneId, FlowerVarietyId,Name,LaboratoryVendorId,CloneDate,IsActive,CreationUtcDate,CreatedBy,ModifiedBy,DateModified)")
                SqlStatement.Append("VALUES(" + FlowerVarietyClone.Id.ToString + ",")
                SqlStatement.Append(FlowerVarietyClone.FlowerVariety.Id.ToString + ",")
                ' Name, CreatedBy and ModifiedBy go in as parameters; a Nothing CreatedBy or
                ' ModifiedBy is sent as an empty string.
                SqlStatement.Append("@Name,")
                SqlStatement.Append(FlowerVarietyClone.LaboratoryVendorId.ToString + ",")
                ' CloneDate and CreationUtcDate are written as yyyyMMdd text, which the server
                ' reads the same under any language setting; their time part is dropped here.
                ' DateModified keeps its full CStr text including the time.
                SqlStatement.Append("'" + FlowerVarietyClone.CloneDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "',")
                ' IsActive is written as 1 or 0.
                SqlStatement.Append(IIf(FlowerVarietyClone.IsActive, 1, 0).ToString + ",")
                SqlStatement.Append("'" + FlowerVarietyClone.CreationUtcDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "',")
                SqlStatement.Append("@CreatedBy,")
                SqlStatement.Append("@ModifiedBy,")
                SqlStatement.Append("'" + CStr(FlowerVarietyClone.DateModified) + "')")
                Command.CommandText = SqlStatement.ToString()
                Command.Parameters.AddWithValue("@Name", FlowerVarietyClone.Name.ToString)
                Command.Parameters.AddWithValue("@CreatedBy", If(FlowerVarietyClone.CreatedBy, ""))
                Command.Parameters.AddWithValue("@ModifiedBy", If(FlowerVarietyClone.ModifiedBy, ""))
                Command.ExecuteNonQuery()
                ' If any step before this fails, Commit is never reached, and the uncommitted
                ' transaction is rolled back when the connection is closed in Finally.
                Command.Transaction.Commit()

            Else
                ' The update rewrites every column, CreationUtcDate included, using the value now
                ' on the object. Unlike the insert, Name and ModifiedBy are trimmed here, so a
                ' Nothing in either makes Trim throw.
                SqlStatement.Append("UPDATE tblFlowerVarietyClones SET ")
                SqlStatement.Append("FlowerVarietyId=" + FlowerVarietyClone.FlowerVariety.Id.ToString() + ",")
                SqlStatement.Append("Name=@Name,")
                SqlStatement.Append("LaboratoryVendorId=" + FlowerVarietyClone.LaboratoryVendorId.ToString() + ",")
                SqlStatement.Append("CloneDate='" + FlowerVarietyClone.CloneDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "',")
                SqlStatement.Append("IsActive=" + (IIf(FlowerVarietyClone.IsActive, 1, 0)).ToString() + ",")
                SqlStatement.Append("CreationUtcDate='" + FlowerVarietyClone.CreationUtcDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "',")
                SqlStatement.Append("ModifiedBy=@ModifiedBy,")
                ' DateModified is formatted with the current culture's default date and time text,
                ' not the fixed yyyyMMdd form used for the other two dates.
                SqlStatement.Append("DateModified='" + FlowerVarietyClone.DateModified.ToString().Trim() + "' ")
                SqlStatement.Append("WHERE FlowerVarietyCloneId=" + FlowerVarietyClone.Id.ToString())

                Command.CommandText = SqlStatement.ToString
                Command.Parameters.AddWithValue("@Name", FlowerVarietyClone.Name.Trim())
                Command.Parameters.AddWithValue("@ModifiedBy", FlowerVarietyClone.ModifiedBy.Trim())
                Command.ExecuteNonQuery()
            End If

        Catch ex As Exception
            ' Every failure in the save, including opening the connection, is replaced by a new
            ' Exception with the message "nameCloneRepeat", and the original exception is not
            ' kept.
            Throw New Exception("nameCloneRepeat")
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return FlowerVarietyClone
    End Function

    ''' <summary>
    ''' Deletes the row by Id and returns True whenever the statement runs, even if no row had that
    ''' Id; errors are rethrown, so False is never returned.
    ''' </summary>
    Public Function DeleteFlowerVarietyClone(ByVal FlowerVarietyClone As FlowerVarietyClone) As Boolean
        Dim SearchText As String = ""
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Connection.Open()
        Try
            SearchText = "DELETE from tblFlowerVarietyClones where FlowerVarietyCloneId=" + FlowerVarietyClone.Id.ToString
            Command.CommandText = SearchText
            Command.Connection = Connection
            Command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

#End Region

    'Colors Category

    Public Function GetFlowerColorCategory(ByVal FlowerColorCategoryId As Integer) As FlowerColorCategory
        ' Returns a new, empty FlowerColorCategory when no row matches; if several match, the last
        ' row read wins.
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim FlowerColorCategory As New FlowerColorCategory
        Dim DataReader As SqlDataReader = Nothing

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblflowercolorcategories WHERE FlowerColorCategoryId = " + FormatSQLString(FlowerColorCategoryId)
        Try

            DataReader = Command.ExecuteReader()

            While DataReader.Read()
                FlowerColorCategory = LoadFlowerColorCategory(DataReader)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
            End If

            Command.Dispose()
            Connection.Close()
            Connection.Dispose()

        End Try

        Return FlowerColorCategory
    End Function

    ''' <summary>
    ''' Maps the Id, Code, Name and DateCreated columns of one category row.
    ''' </summary>
    Private Function LoadFlowerColorCategory(ByVal DataReader As IDataReader) As FlowerColorCategory
        Dim FlowerColorCategory As New FlowerColorCategory

        FlowerColorCategory.Id = Cast(DataReader("FlowerColorCategoryId"), TypeCode.Int32, False)
        FlowerColorCategory.Code = Cast(DataReader("Code"), TypeCode.String, False)
        FlowerColorCategory.Name = Cast(DataReader("Name"), TypeCode.String, False)
        FlowerColorCategory.DateCreated = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)

        Return FlowerColorCategory
    End Function


    ''' <summary>
    ''' Marks every flower whose FlowerId is not in VarietiesIds as inactive, then sets each type's
    ''' Active flag from whether it still has an active flower. Flowers in the list are not
    ''' reactivated; they keep their current flag.
    ''' </summary>
    Public Sub InactivateFlowerVarietiesFromJalreRia(ByVal VarietiesIds As List(Of Integer))
        Dim varietiesIdsString As String = ""
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Command.Connection = Connection

        ' Each Integer is converted to String as it is read. Example: 4, 7, 9 builds "4,7,9,", and
        ' the trailing comma is removed below.
        For Each varietyId As String In VarietiesIds
            varietiesIdsString = varietiesIdsString + varietyId + ","
        Next

        ' An empty list leaves the string empty, so none of the updates run and no flower or type
        ' changes.
        If (varietiesIdsString.Length > 0) Then
            varietiesIdsString = varietiesIdsString.Substring(0, varietiesIdsString.Length - 1)
            Try
                Connection.Open()
                ' The three statements run separately on one connection without a transaction, so
                ' an error part way leaves the earlier updates in place.
                Dim SearchText As String = "UPDATE tblFlowers SET Active=0  WHERE FlowerId NOT IN ( " + varietiesIdsString + ")"
                Command.CommandText = SearchText
                Command.ExecuteNonQuery()

                'update tblFlowerTypes
                SearchText = "UPDATE tblFlowerTypes SET Active=0  WHERE TypeId NOT IN ( SELECT DISTINCT TypeId FROM tblFlowers WHERE Active = 1)"
                ' This runs after the flower update so that it sees the new Active flags; types
                ' left with no active flower are switched off.
                Command.CommandText = SearchText
                Command.ExecuteNonQuery()

                ' Switches back on every type that still has at least one active flower, so a type
                ' deactivated earlier can become active again.
                SearchText = "UPDATE tblFlowerTypes SET Active=1  WHERE TypeId IN ( SELECT DISTINCT TypeId FROM tblFlowers WHERE Active = 1)"
                Command.CommandText = SearchText
                Command.ExecuteNonQuery()

            Catch ex As Exception
                Throw ex
            Finally
                If Command.Connection.State = ConnectionState.Open Then
                    Command.Connection.Close()
                    Command.Connection.Dispose()
                    Command.Dispose()
                End If

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Reads the settings row with Id 0, where 0 means General and any other number means
    ''' JalreRia. A missing row gives Nothing, which converts to 0 and so to General.
    ''' </summary>
    Public Function GetActiveProductModel() As ActiveProductModel
        Dim ProductModelNumber As Integer
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandText = " SELECT ActiveProductModel FROM [dbo].[Settings.Products] WHERE Id = 0 "
            ProductModelNumber = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try
        If (ProductModelNumber = 0) Then
            Return ActiveProductModel.General
        Else
            Return ActiveProductModel.JalreRia
        End If
    End Function
End Class

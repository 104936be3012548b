' Reads and writes flower type rows in tblFlowerTypes, against either the company database in
' ConnString or the shared database in GlobalConnString. Each query method opens its own
' SqlConnection, runs plain SQL and hands each row to LoadThinFlowerType, which also makes a
' further lookup for the type's codes. Saving goes through the public SaveThinFlowerType, which
' picks insert or update from the Id. For global modules it writes the global database first and
' then each company database in turn, undoing the earlier writes by hand if a later one fails.
' Several methods point the shared ConnString field at another database for a while and restore it
' in a Finally block, so any call made in between reaches that other database.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon


#Region "Flower Types"


#Region "Load Entity Methods"

    ''' <summary>
    ''' Builds one ThinFlowerType from the reader's current row, which must hold the tblFlowerTypes
    ''' columns read here. Every caller passes a reader from a SELECT * on that table.
    ''' </summary>
    Protected Function LoadThinFlowerType(ByVal DataReader As IDataReader) As ThinFlowerType

        Dim ThinFlowerType As New ThinFlowerType

        'Load Common Properties
        ThinFlowerType.Id = Cast(DataReader("TypeId"), TypeCode.Int32, False)
        ThinFlowerType.Name = Cast(DataReader("Name"), TypeCode.String, False)
        ThinFlowerType.OwnerId = Cast(DataReader("OwnerCompanyId"), TypeCode.Int32, False)
        ThinFlowerType.DateModified = Cast(DataReader("DateModified"), TypeCode.DateTime, False)
        ThinFlowerType.DateTransferred = Cast(DataReader("DateTransferred"), TypeCode.DateTime, False)
        ThinFlowerType.CreationDate = Cast(DataReader("CreationDate"), TypeCode.DateTime, False)
        ThinFlowerType.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        ' This replaces the DateModified value set from the DateModified column, so the property
        ' ends up holding the ModificationDate column.
        ThinFlowerType.DateModified = Cast(DataReader("ModificationDate"), TypeCode.DateTime, False)
        ThinFlowerType.ModifiedBy = Cast(DataReader("ModifiedBy"), TypeCode.String, False)
        ThinFlowerType.Active = Cast(DataReader("Active"), TypeCode.Boolean, False)
        ' A stored GlobalPermission of -1 maps to GlobalPermissions.AllCompanies, and any other
        ' number is kept as is. For example, -1 gives AllCompanies and 3 stays 3.
        If Cast(DataReader("GlobalPermission"), TypeCode.Int32, False) <> -1 Then
            ThinFlowerType.GlobalPermission = Cast(DataReader("GlobalPermission"), TypeCode.Int32, False)
        Else
            ThinFlowerType.GlobalPermission = GlobalPermissions.AllCompanies
        End If
        ThinFlowerType.VarietyLevel = Cast(DataReader("VarietyLevel"), TypeCode.Boolean, False)
        ' Makes a separate lookup per row while the caller's reader is still open.
        ThinFlowerType.FlowerTypeCodes = GetFlowerTypeCodes(Cast(DataReader("TypeId"), TypeCode.Int32, False))

        ThinFlowerType.PlantCycleLife = Cast(DataReader("PlantLyfeCicleDuration"), TypeCode.Int32, False)

        ' Checks the reader's schema first, so result sets without an Identifier column don't
        ' throw on the lookup. A DBNull value is also skipped before Guid.Parse.
        If DataReader.GetSchemaTable().Select("ColumnName='Identifier'").Length > 0 AndAlso Not DataReader("Identifier") Is DBNull.Value Then
            ThinFlowerType.Identifier = Guid.Parse(DataReader("Identifier").ToString())
        Else
            ThinFlowerType.Identifier = Nothing
        End If

        Return ThinFlowerType

    End Function

#End Region


#Region "Get Entity Methods"

    ''' <summary>
    ''' Returns the type whose TypeId matches, read from whatever database ConnString names at call
    ''' time, or Nothing when no row matches.
    ''' </summary>
    Public Function GetThinFlowerType(ByVal TypeId As Integer) As ThinFlowerType

        Dim Connection As New Data.SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim ThinFlowerType As ThinFlowerType = Nothing

        ' The connection is opened before the Try, so the Finally cleanup only covers failures
        ' from ExecuteReader onward.
        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblFlowerTypes " & _
                                    "WHERE TypeId = " & TypeId.ToString


        Try

            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                ThinFlowerType = LoadThinFlowerType(DataReader)
            End If

        Catch ex As Exception
            Throw ex
        Finally

            ' DataReader stays Nothing if ExecuteReader threw, hence the null check before
            ' closing.
            If Not DataReader Is Nothing Then
                If DataReader.IsClosed = False Then DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()

            Command.Dispose()

        End Try

        Return ThinFlowerType

    End Function

    ''' <summary>
    ''' Maps one tblFlowerTypesStandardCodes row. The flower type and the standard code type are
    ''' each fetched through their own connections while this reader is open, both using the current
    ''' ConnString.
    ''' </summary>
    Protected Function LoadFlowerTypeStandardCode(ByVal DataReader As IDataReader) As FlowerTypeStandardCode

        Dim FlowerTypesStandardCode As New FlowerTypeStandardCode
        Dim ObjDBManagerGeneral As New DBManagerGeneral(ConnString)
        'Load commons properties
        FlowerTypesStandardCode.Id = FormatLoadEntitieInteger(DataReader("FlowerTypeStandardCodeId"))

        FlowerTypesStandardCode.FlowerType = GetThinFlowerType(FormatLoadEntitieInteger(DataReader("FlowerTypeId")))
        FlowerTypesStandardCode.StandardCodeType = ObjDBManagerGeneral.GetStandardCodeType(FormatLoadEntitieInteger(DataReader("StandardCodeTypeId")))
        FlowerTypesStandardCode.Code = FormatLoadEntitieString(DataReader("Code"))

        Return FlowerTypesStandardCode
    End Function


    ''' <summary>
    ''' Returns Nothing when no row has the given id. The entity created up front is only replaced,
    ''' never returned empty.
    ''' </summary>
    Public Function GetFlowerTypeStandardCode(ByVal FlowerTypeStandardCodeId As Integer) As FlowerTypeStandardCode
        Dim ConnLocal As New SqlConnection(ConnString)
        Dim cmdLocal As New SqlCommand
        Dim dtrLocal As IDataReader = Nothing
        Dim FlowerTypesStandardCode As New FlowerTypeStandardCode
        Dim SQLQuery As String = "SELECT * FROM tblFlowerTypesStandardCodes WHERE FlowerTypeStandardCodeId = " & FlowerTypeStandardCodeId.ToString
        ConnLocal.Open()

        cmdLocal.Connection = ConnLocal
        cmdLocal.CommandText = SQLQuery

        Try
            dtrLocal = cmdLocal.ExecuteReader()
            If dtrLocal.Read Then
                FlowerTypesStandardCode = LoadFlowerTypeStandardCode(dtrLocal)
            Else
                FlowerTypesStandardCode = Nothing
            End If

        Catch ex As Exception
            Throw ex

        Finally
            If Not dtrLocal Is Nothing Then
                If dtrLocal.IsClosed = False Then dtrLocal.Close()
            End If
            ConnLocal.Close()
            ConnLocal.Dispose()
            cmdLocal.Dispose()
        End Try

        Return FlowerTypesStandardCode
    End Function

    ''' <summary>
    ''' Finds the flower type that owns a grade through tblFlowerTypesAndGrades. If no grade
    ''' matches, the subquery yields NULL, no row is read and the result is Nothing. If the grade is
    ''' linked to several types, SQL Server rejects the '=' subquery and the error is rethrown.
    ''' </summary>
    Public Function GetThinFlowerTypeByGrade(ByVal FlowerGradeId As Integer) As ThinFlowerType

        Dim Connection As New Data.SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim ThinFlowerType As ThinFlowerType = Nothing

        Try

            Connection.Open()

            Command.Connection = Connection
            Command.CommandText = "SELECT * FROM tblFlowerTypes " & _
                                        "WHERE TypeId = (SELECT TypeId FROM tblFlowerTypesAndGrades                 WHERE GradeId = " & FlowerGradeId.ToString & ")"


            DataReader = Command.ExecuteReader

            If DataReader.Read Then
                ThinFlowerType = LoadThinFlowerType(DataReader)
            End If

        Catch ex As Exception
            Throw ex
        Finally

            If Not DataReader Is Nothing Then
                If DataReader.IsClosed = False Then DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()

            Command.Dispose()

        End Try

        Return ThinFlowerType

    End Function


#End Region

#Region "List Entity Methods"

    ''' <summary>
    ''' The public overloads all funnel into the private GetThinFlowerTypes. Only
    ''' GetThinFlowerTypesByIds passes True for the first argument, which selects the global
    ''' database.
    ''' </summary>
    Public Function GetThinFlowerTypes(ByVal SortBy As String, ByVal SortMode As String, Optional ByVal NonGenericFlowerTypesOnly As Boolean = False) As List(Of ThinFlowerType)
        Return GetThinFlowerTypes(False, "", "", SortBy, SortMode, NonGenericFlowerTypesOnly)
    End Function

    Public Function GetThinFlowerTypes(ByVal SortBy As String, ByVal SortMode As String, ByVal FlowerTypeIds As String, Optional ByVal NonGenericFlowerTypesOnly As Boolean = False) As List(Of ThinFlowerType)
        Return GetThinFlowerTypes(False, "", FlowerTypeIds, SortBy, SortMode, NonGenericFlowerTypesOnly)
    End Function

    Public Function GetThinFlowerTypesByIds(ByVal FlowerTypeIds As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinFlowerType)
        Return GetThinFlowerTypes(True, "", FlowerTypeIds, SortBy, SortMode)
    End Function

    ''' <summary>
    ''' IsGlobalFlowerType chooses between GlobalConnString and ConnString, and the search text is
    ''' matched anywhere in Name.
    ''' </summary>
    Public Function SearchThinFlowerTypes(ByVal IsGlobalFlowerType As Boolean, ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinFlowerType)
        Return GetThinFlowerTypes(IsGlobalFlowerType, SearchText, "", SortBy, SortMode)
    End Function


    Private Function GetThinFlowerTypes(ByVal IsGlobalFlowerType As Boolean, ByVal SearchText As String, ByVal FlowerTypeIds As String, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal NonGenericFlowerTypesOnly As Boolean = False) As List(Of ThinFlowerType)
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerTypes As New List(Of ThinFlowerType)

        If IsGlobalFlowerType Then
            Connection = New Data.SqlClient.SqlConnection(GlobalConnString)
        Else
            Connection = New Data.SqlClient.SqlConnection(ConnString)
        End If

        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblFlowerTypes "

        If SearchText <> "" Then
            Command.CommandText &= "WHERE Name LIKE @SearchText "
            Command.Parameters.AddWithValue("@SearchText", "%" & SearchText & "%")
            If Not NonGenericFlowerTypesOnly Then
                Command.CommandText &= "AND IsGenericType = 0"
            End If
        ElseIf FlowerTypeIds <> "" Then
            Command.CommandText &= "WHERE TypeId IN (" & FormatIdList(FlowerTypeIds) & ") "
            If Not NonGenericFlowerTypesOnly Then
                Command.CommandText &= "AND IsGenericType = 0"
            End If
        Else
            ' In this branch SearchText and FlowerTypeIds are already empty, so only
            ' NonGenericFlowerTypesOnly decides whether the WHERE clause is added.
            If Not NonGenericFlowerTypesOnly And SearchText = "" And FlowerTypeIds = "" Then
                Command.CommandText &= "WHERE IsGenericType = 0"
            End If
        End If

        ' Sort columns and direction are rebuilt by FormatOrderBy rather than appended as given.
        Command.CommandText &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)


        Try

            DataReader = Command.ExecuteReader

            While DataReader.Read
                FlowerTypes.Add(LoadThinFlowerType(DataReader))
            End While

        Catch ex As Exception
            Throw ex
        Finally

            If Not DataReader Is Nothing Then
                If DataReader.IsClosed = False Then DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()

            Command.Dispose()

        End Try

        Return FlowerTypes
    End Function

    ''' <summary>
    ''' Same pattern as the private list query, but with a fixed filter: only rows with
    ''' IsGenericType = 0 and Active = 1, always from ConnString.
    ''' </summary>
    Public Function GetThinActiveAndNonGenericFlowerTypes(ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinFlowerType)
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerTypes As New List(Of ThinFlowerType)

        Connection = New Data.SqlClient.SqlConnection(ConnString)

        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM tblFlowerTypes "

        Command.CommandText &= "WHERE IsGenericType = 0 AND Active = 1"

        Command.CommandText &= " ORDER BY " & FormatOrderBy(SortBy, SortMode)


        Try

            DataReader = Command.ExecuteReader

            While DataReader.Read
                FlowerTypes.Add(LoadThinFlowerType(DataReader))
            End While

        Catch ex As Exception
            Throw ex
        Finally

            If Not DataReader Is Nothing Then
                If DataReader.IsClosed = False Then DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()

            Command.Dispose()

        End Try

        Return FlowerTypes
    End Function

    ''' <summary>
    ''' Turns a comma-separated column list into bracketed identifiers. For example, SortBy "Name,
    ''' t.TypeId" with SortMode "desc" gives "[Name], [t].[TypeId] DESC". A Nothing SortBy throws on
    ''' Split.
    ''' </summary>
    Private Shared Function FormatOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Columns As New List(Of String)
        For Each Column As String In SortBy.Split(","c)
            Dim Parts As New List(Of String)
            For Each Part As String In Column.Trim().Split("."c)
                ' Existing outer brackets are stripped and any inner ']' is doubled before
                ' rewrapping, so "[Name]" becomes "[Name]" and "a]b" becomes "[a]]b]".
                Parts.Add("[" & Part.Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]")
            Next
            Columns.Add(String.Join(".", Parts))
        Next
        ' SortMode is compared case-insensitively, and Nothing counts as empty. Empty leaves the
        ' direction off, and anything other than ASC or DESC throws ArgumentException.
        Dim Mode As String = If(SortMode, "").Trim().ToUpperInvariant()
        If Mode <> "" AndAlso Mode <> "ASC" AndAlso Mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return String.Join(", ", Columns) & " " & Mode
    End Function

    ''' <summary>
    ''' An empty list returns an empty list without querying.
    ''' </summary>
    Public Function GetThinGenericFlowerTypesByIds(ByVal ListFlowerTypeIds As List(Of Integer)) As List(Of ThinFlowerType)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As SqlDataReader
        Dim FlowerTypes As New List(Of ThinFlowerType)
        Dim StringIds As String = ""

        For Each ID As Integer In ListFlowerTypeIds
            StringIds &= ID.ToString & ","
        Next
        ' The ids become a comma list, so {3, 7} gives "3,7," and then "3,7" after trimming the
        ' trailing comma.
        StringIds = StringIds.TrimEnd(","c)
        If StringIds = "" Then Return FlowerTypes

        Connection.Open()

        Command.Connection = Connection
        ' Returns only rows with IsGenericType = 0 among the given ids, always sorted by Name.
        Command.CommandText = " SELECT * FROM tblFlowerTypes WHERE IsGenericType = 0 AND TypeId IN (" & StringIds & ")"
        Command.CommandText &= " ORDER BY Name ASC"

        Try

            DataReader = Command.ExecuteReader

            While DataReader.Read
                FlowerTypes.Add(LoadThinFlowerType(DataReader))
            End While

        Catch ex As Exception
            Throw ex
        Finally

            If Not DataReader Is Nothing Then
                If DataReader.IsClosed = False Then DataReader.Close()
            End If

            Connection.Close()
            Connection.Dispose()

            Command.Dispose()

        End Try

        Return FlowerTypes

    End Function

#End Region

#Region "Save Entity Methods"

    ''' <summary>
    ''' Inserts when Id is -1 and updates otherwise. A new name that already exists in the global
    ''' database is not inserted; the existing global type is returned instead. Rollback is done by
    ''' hand, without a SqlTransaction: each database that accepted the write gets the row deleted
    ''' (insert) or rewritten from the earlier snapshot (update).
    ''' </summary>
    Public Function SaveThinFlowerType(ByVal FlowerType As ThinFlowerType, ByVal ModuleName As JalriNoModule) As ThinFlowerType
        Dim ObjDBManagerCompanies As New DBManagerCompanies(ConnString)
        Dim ObjDBManagerCommon As New DBManagerCommon(ConnString)
        Dim CompaniesList As New List(Of ThinCompany)
        Dim FlowerFromDB As New ThinFlowerType
        Dim ConnectionTransaction As SqlConnection
        Dim Command As New SqlCommand
        Dim FlowerId As Integer = FlowerType.Id
        Dim ConnStringList As New List(Of String)
        Dim tmpConnString As String = ConnString

        Dim IsGlobalModule As Boolean = ObjDBManagerCommon.IsGlobalModule(ModuleName)

        Dim FlowerValidate As Integer
        ' Action 0 means insert and 1 means update. The private SaveThinFlowerType and the
        ' rollback loop branch on the same value.
        Dim Action As Integer = If(FlowerId = -1, 0, 1)

        If Action = 0 Then
            FlowerValidate = ValidateThinFlowerType(FlowerType.Name)
            ' From here GetNextID below reads the global table, so global types get ids from the
            ' global sequence. Local modules draw from the company database.
            If IsGlobalModule = True Then
                ConnString = GlobalConnString
            End If
            ' ValidateThinFlowerType returns -1 when no global row has this name.
            If FlowerValidate = -1 Then
                Try
                    FlowerType.Id = GetNextID("tblFlowerTypes", "TypeId")
                Finally
                    ConnString = tmpConnString
                End Try
            Else
                ' The name already exists globally: the global row is loaded, and if the company
                ' database lacks it, CopyThinFlowerType is called before returning. The second
                ' GetThinFlowerType runs after ConnString is restored, so it checks the company
                ' database.
                Try
                    ConnString = GlobalConnString
                    FlowerType = GetThinFlowerType(FlowerValidate)
                Finally
                    ConnString = tmpConnString
                End Try
                If GetThinFlowerType(FlowerValidate) Is Nothing Then Call CopyThinFlowerType(FlowerType)
                Return FlowerType
            End If
            ConnString = tmpConnString
        Else
            ' Companies are only needed for global updates; global inserts reach the same branch
            ' with an empty list.
            If IsGlobalModule Then
                CompaniesList = ObjDBManagerCompanies.GetThinCompanies()
            End If
            ' Snapshot of the row as it is before the update, read from ConnString and used to
            ' restore every database if a later write fails.
            FlowerFromDB = GetThinFlowerType(FlowerType.Id)
        End If

        Try

            ' Each database is appended to ConnStringList only after its write succeeds, so the
            ' rollback loop touches only databases that were actually changed.
            If IsGlobalModule Then 'Global Flower Types

                '1. Open just transaction with Global DB to save the Flower Type global info
                ConnectionTransaction = New SqlConnection(GlobalConnString)
                ConnectionTransaction.Open()
                Command.Connection = ConnectionTransaction
                'Only the Global info is save due this first call to SaveThinFlowerType
                Call SaveThinFlowerType(FlowerType, Command, Action)
                ConnStringList.Add(GlobalConnString)
                ConnectionTransaction.Close()

                '2. Once the Flower Type is save in Global DB the method try to save in each local DB
                '   This Loop execute only if exist any Company
                If CompaniesList.Count > 0 Then
                    For Each Company As ThinCompany In CompaniesList
                        ConnectionTransaction = New SqlConnection(Company.ConnString)
                        ConnectionTransaction.Open()
                        Command.Connection = ConnectionTransaction
                        Call SaveThinFlowerType(FlowerType, Command, Action)
                        ConnStringList.Add(Company.ConnString)
                        ConnectionTransaction.Close()
                    Next
                Else
                    'No companies: save in the current DB
                    ConnectionTransaction = New SqlConnection(ConnString)
                    ConnectionTransaction.Open()
                    Command.Connection = ConnectionTransaction
                    Call SaveThinFlowerType(FlowerType, Command, Action)
                    ConnStringList.Add(ConnString)
                    ConnectionTransaction.Close()
                End If

            Else 'Local Flower Types ( Always must be stored in Local DB of the company )
                ' Local modules write only here and never add to ConnStringList, so a failure
                ' leaves nothing to roll back.
                ConnectionTransaction = New SqlConnection(ConnString)
                ConnectionTransaction.Open()
                Command.Connection = ConnectionTransaction
                Call SaveThinFlowerType(FlowerType, Command, Action)
            End If

        Catch exTransaction As Exception
            ' Rollback reuses the shared Command, pointing it at a fresh connection per database.
            If ConnectionTransaction IsNot Nothing Then ConnectionTransaction.Dispose()
            For Each connstr As String In ConnStringList
                ConnectionTransaction = New SqlConnection(connstr)
                ConnectionTransaction.Open()
                Command.Connection = ConnectionTransaction

                If Action = 0 Then
                    Call DeleteThinFlowerType(FlowerType.Id, Command)
                Else
                    Call SaveThinFlowerType(FlowerFromDB, Command, Action)
                End If

                ConnectionTransaction.Close()
            Next
            ' Restores the caller's Id, which is -1 for a failed insert that was given a new id.
            FlowerType.Id = FlowerId
            Dim LastConnDB As String
            ' ConnStringList holds the global entry first, so its count minus one indexes the
            ' company whose write failed. For example, with global and company A done and company
            ' B failing, the count is 2 and CompaniesList(1) is B. A count of 1 with no companies
            ' means the current-DB write failed, and 0 means the global write failed.
            If ConnStringList.Count > 0 AndAlso ConnStringList.Count <= CompaniesList.Count Then
                LastConnDB = CompaniesList(ConnStringList.Count - 1).Code
            ElseIf ConnStringList.Count > 0 Then
                LastConnDB = "current DB"
            Else
                LastConnDB = "Global DB"
            End If
            ' The new exception carries only this message and does not keep the original one.
            exTransaction = New Exception("Error: trying save Flower Type in " & LastConnDB & "!!")
            Throw exTransaction
        Finally
            ConnectionTransaction.Dispose()
            Command.Dispose()
        End Try

        Return FlowerType
    End Function

    ''' <summary>
    ''' Writes one row using whatever connection the caller has attached to Command, and overwrites
    ''' its CommandText on every call.
    ''' </summary>
    Private Sub SaveThinFlowerType(ByVal FlowerType As ThinFlowerType, ByVal Command As SqlCommand, ByVal Action As Integer)
        ' The parameter is rebound to the DeepClone result. Being ByVal, the caller's variable is
        ' not affected.
        FlowerType = DirectCast(FlowerType.DeepClone(), ThinFlowerType)
        Try
            ' An insert sets only TypeId, Name, OwnerCompanyId, GlobalPermission, CreatedBy,
            ' Active and a server-side CreationDate. An update changes Name, GlobalPermission and
            ' ModifiedBy and stamps both DateModified and ModificationDate with GetDate(), leaving
            ' OwnerCompanyId and Active as they are.
            If Action = 0 Then
                'Insert New Flower Type
                Command.CommandText = "INSERT INTO tblFlowerTypes (TypeId, Name, OwnerCompanyId, GlobalPermission, CreationDate, CreatedBy, Active) VALUES (" + FormatSQLString(FlowerType.Id) + ", " + FormatSQLString(FlowerType.Name) + ", " + FormatSQLString(FlowerType.OwnerId) + ", " + FormatSQLString(FlowerType.GlobalPermission) + ", " + "GetDate(), " + FormatSQLString(FlowerType.CreatedBy) + ", " + FormatSQLString(FlowerType.Active) + ")"
                Command.ExecuteNonQuery()
            Else
                'Update Flower Type
                Command.CommandText = "UPDATE tblFlowerTypes " + _
                                                     "SET Name = " + FormatSQLString(FlowerType.Name) + ", " + _
                                                     "DateModified = GetDate(), " + _
                                                     "GlobalPermission = " + FormatSQLString(FlowerType.GlobalPermission) + ", " + _
                                                     "ModificationDate = GetDate(), " + _
                                                     "ModifiedBy = " + FormatSQLString(FlowerType.ModifiedBy) + " " + _
                                                     "WHERE TypeId = " + FormatSQLString(FlowerType.Id)

                Command.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Looks up an exact Name match in the global database by pointing ConnString there for the
    ''' GetScalar call and restoring it in Finally. Returns the found TypeId, or -1 when there is
    ''' none.
    ''' </summary>
    Private Function ValidateThinFlowerType(ByVal FlowerTypeName As String) As Integer
        Dim tmpConnString As String = ConnString
        ConnString = GlobalConnString
        Dim SqlScript As String = "SELECT TypeId FROM tblFlowerTypes WHERE Name = " + FormatSQLString(FlowerTypeName)
        Dim FlowerTypeId As Object
        Try
            FlowerTypeId = GetScalar(SqlScript)
        Finally
            ConnString = tmpConnString
        End Try
        ' GetScalar yielding Nothing or DBNull both mean the name was not found. The Object result
        ' is converted to Integer on return.
        If FlowerTypeId Is Nothing Or FlowerTypeId Is DBNull.Value Then
            FlowerTypeId = -1
        End If
        Return FlowerTypeId
    End Function


#End Region

#End Region

End Class

' Translates the variety, color, type and grade ids of flower components into the ids used by a
' destination database. The match is made either by name or by integration codes under a standard
' and code type. CheckFlowers drives the work: it walks the components in order, overwrites each
' id in place once a destination match is found, and stops at the first miss, which it reports
' through an ExecutionResponse. The helpers resolve a standard/code-type pair, load code rows for
' each attribute from the local codes tables, and look up a destination variety id by code. The
' Get*Codes readers and the variety check each open and dispose their own connection.
Imports GalviNor.Core.Win.DataAccess
Imports System.Data.SqlClient

Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities

Imports JalriNo.Flowers.BusinessEntities

Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess


Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region "Public Methods-Integration"

    ''' <summary>
    ''' Mutates the components it is given: by the time it returns, every component processed before
    ''' a failure carries destination ids. The failing component may be left half-converted, with
    ''' its earlier attributes already replaced. Done reflects only the last check performed, and
    ''' EventLog describes the first miss.
    ''' </summary>
    Public Function CheckFlowers(ByRef ThinFlowerComponents As List(Of ThinFlowerComponent), ByVal TransferFlowerBy As String, ByVal FlowerCodeType As String) As ExecutionResponse
        ' These are shared by every iteration and are filled by the Check* helpers through ByRef;
        ' a value is copied into a component only after its check reports success.
        Dim ExternalFlowerVarietyId As Integer
        Dim ExternalFlowerColorId As Integer
        Dim ExternalFlowerTypeId As Integer
        Dim ExternalFlowerGradeId As Integer
        Dim Response As New ExecutionResponse

        ' Only the exact string "Name" selects name matching; any other value, including Nothing,
        ' takes the integration-code branch below.
        If TransferFlowerBy = "Name" Then
            For Each ThinFlowerComponent As ThinFlowerComponent In ThinFlowerComponents
                ' The four checks are chained in the order variety, color, type, grade. Each runs
                ' only if the previous one set Done to True, so one miss skips the remaining
                ' attributes and ends the loop.
                Response.Done = CheckFlowerVariety(ThinFlowerComponent.Flower.Variety.Name, ExternalFlowerVarietyId)
                If Response.Done Then
                    ThinFlowerComponent.Flower.Variety.Id = ExternalFlowerVarietyId
                    Response.Done = CheckFlowerColor(ThinFlowerComponent.Flower.Color.Name, ExternalFlowerColorId)
                Else
                    ' The id in this message is still the local id, because ids are replaced only
                    ' after a successful check.
                    Response.EventLog = String.Concat("Error: Destination database does not contain a variety: name = '", ThinFlowerComponent.Flower.Variety.Name.Trim, "' & id = '", ThinFlowerComponent.Flower.Variety.Id.ToString, "'." & vbNewLine)
                    Exit For
                End If

                If Response.Done Then
                    ThinFlowerComponent.Flower.Color.Id = ExternalFlowerColorId
                    Response.Done = CheckFlowerType(ThinFlowerComponent.Flower.Type.Name, ExternalFlowerTypeId)
                Else
                    Response.EventLog = String.Concat("Error: Destination database does not contain a color: name = '", ThinFlowerComponent.Flower.Color.Name.Trim, "' & id = '", ThinFlowerComponent.Flower.Color.Id.ToString, "'." & vbNewLine)
                    Exit For
                End If

                If Response.Done Then
                    ThinFlowerComponent.Flower.Type.Id = ExternalFlowerTypeId
                    Response.Done = CheckFlowerGrade(ThinFlowerComponent.Flower.Grade.Name, ExternalFlowerGradeId)
                Else
                    Response.EventLog = String.Concat("Error: Destination database does not contain a flower type: name = '", ThinFlowerComponent.Flower.Type.Name.Trim, "' & id = '", ThinFlowerComponent.Flower.Type.Id.ToString, "'." & vbNewLine)
                    Exit For
                End If

                ' Grade is the last link of the chain, so its failure is reported here rather than
                ' in an Else of a following step.
                If Not Response.Done Then
                    Response.EventLog = String.Concat("Error: Destination database does not contain a flower grade: name = '", ThinFlowerComponent.Flower.Grade.Name.Trim, "' & id = '", ThinFlowerComponent.Flower.Grade.Id.ToString, "'." & vbNewLine)
                    Exit For
                Else
                    ThinFlowerComponent.Flower.Grade.Id = ExternalFlowerGradeId
                End If
            Next ThinFlowerComponent
        Else
            Dim CodeType As String
            Dim StandardCode As String
            Dim SplittedCodeType As String()
            Dim StandardDataTable As New DataTable
            Dim CodeTypeId As Integer
            Dim StandardId As Integer

            ' FlowerCodeType is expected as "Standard-CodeType". For example, "ABC-XYZ" gives
            ' StandardCode "ABC" and CodeType "XYZ". Text after a second hyphen is ignored, and a
            ' value with no hyphen has no element 1, so reading it throws.
            SplittedCodeType = FlowerCodeType.Split("-")
            CodeType = SplittedCodeType(1)
            StandardCode = SplittedCodeType(0)

            ' Resolves both codes to their numeric ids in one query. An empty result aborts before
            ' any component is touched.
            StandardDataTable = Me.GetStandardCodeType(CodeType, StandardCode)
            ' In the success case Done is set to True here, so an empty component list returns a
            ' successful response.
            If StandardDataTable.Rows.Count = 0 Then
                Response.Done = False
                Response.EventLog = "Error: Destination database does not contain a Code Type '" & FlowerCodeType.ToString & "'"
                Return Response
            Else : Response.Done = True
            End If

            ' Only the first matching row is used if the standard/code-type pair occurs more than
            ' once.
            CodeTypeId = CType(StandardDataTable.Rows(0).Item("CodeTypeId"), Integer)
            StandardId = CType(StandardDataTable.Rows(0).Item("StandardId"), Integer)

            For Each ThinFlowerComponent As ThinFlowerComponent In ThinFlowerComponents
                ' The four local ids are read before anything in this component is overwritten, so
                ' every code filter below compares against local ids.
                Dim FlowerVarietyId As Integer = ThinFlowerComponent.Flower.Variety.Id
                Dim FlowerColorId As Integer = ThinFlowerComponent.Flower.Color.Id
                Dim FlowerGradeId As Integer = ThinFlowerComponent.Flower.Grade.Id
                Dim FlowerTypeId As Integer = ThinFlowerComponent.Flower.Type.Id

                Dim FlowerVarietyCode As FlowerVarietyCode
                Dim FlowerColorCode As FlowerColorCode
                Dim FlowerTypeCode As FlowerTypeCode
                Dim FlowerGradeCode As FlowerGradeCode

                ' Filters the code list already held on the component, in memory. A code must
                ' match the local id, the code type and the standard. If several match,
                ' FirstOrDefault takes the first; if none match, it yields Nothing.
                FlowerVarietyCode = (From FlowerVarietyCodes _
                        In ThinFlowerComponent.Flower.Variety.FlowerVarietyCodes _
                        Where FlowerVarietyCodes.FlowerVarietyId = FlowerVarietyId _
                        AndAlso FlowerVarietyCodes.CodeType.Code = CodeType _
                        AndAlso FlowerVarietyCodes.CodeType.Standard.Code = StandardCode _
                        Select FlowerVarietyCodes).FirstOrDefault()

                ' A missing local code is reported separately from a missing destination code, so
                ' the log shows which side lacks the mapping.
                If FlowerVarietyCode Is Nothing Then
                    Response.Done = False
                    Response.EventLog = "Error: Local database does not contain integration code for code type '" & FlowerCodeType.ToString & "' for flower variety = '" & ThinFlowerComponent.Flower.Variety.Name.Trim & "'" & vbNewLine
                    Exit For
                End If

                ' The local code is looked up in the destination by code type. On success,
                ' ExternalFlowerVarietyId receives the destination id.
                Response.Done = CheckFlowerVarietyByIntegrationCode(FlowerVarietyCode, CodeTypeId, StandardId, ExternalFlowerVarietyId)
                If Response.Done Then
                    ThinFlowerComponent.Flower.Variety.Id = ExternalFlowerVarietyId
                Else
                    Response.EventLog = "Error: Destination database does not contain a integration code for flower variety = '" & ThinFlowerComponent.Flower.Variety.Name.Trim & "'"
                    Exit For
                End If

                ' Same selection as for the variety, applied to the color codes.
                FlowerColorCode = (From FlowerColorCodes _
                        In ThinFlowerComponent.Flower.Color.FlowerColorCodes _
                        Where FlowerColorCodes.FlowerColorId = FlowerColorId _
                        AndAlso FlowerColorCodes.CodeType.Code = CodeType _
                        AndAlso FlowerColorCodes.CodeType.Standard.Code = StandardCode _
                        Select FlowerColorCodes).FirstOrDefault()

                If FlowerColorCode Is Nothing Then
                    Response.Done = False
                    Response.EventLog = "Error: Local database does not contain integration code for code type '" & FlowerCodeType.ToString & "' for flower color = '" & ThinFlowerComponent.Flower.Color.Name.Trim & "'" & vbNewLine
                    Exit For
                End If

                Response.Done = CheckFlowerColorByIntegrationCode(FlowerColorCode, CodeTypeId, StandardId, ExternalFlowerColorId)
                If Response.Done Then
                    ThinFlowerComponent.Flower.Color.Id = ExternalFlowerColorId
                Else
                    Response.EventLog = "Error: Destination database does not contain a integration code for flower color = '" & ThinFlowerComponent.Flower.Color.Name.Trim & "'"
                    Exit For
                End If

                ' Same selection, applied to the flower type codes.
                FlowerTypeCode = (From FlowerTypeCodes _
                        In ThinFlowerComponent.Flower.Type.FlowerTypeCodes _
                        Where FlowerTypeCodes.FlowerTypeId = FlowerTypeId _
                        AndAlso FlowerTypeCodes.CodeType.Code = CodeType _
                        AndAlso FlowerTypeCodes.CodeType.Standard.Code = StandardCode _
                        Select FlowerTypeCodes).FirstOrDefault()

                If FlowerTypeCode Is Nothing Then
                    Response.Done = False
                    Response.EventLog = "Error: Local database does not contain integration code for code type '" & FlowerCodeType.ToString & "' for flower type = '" & ThinFlowerComponent.Flower.Type.Name.Trim & "'" & vbNewLine
                    Exit For
                End If

                Response.Done = CheckFlowerTypeByIntegrationCode(FlowerTypeCode, CodeTypeId, StandardId, ExternalFlowerTypeId)
                If Response.Done Then
                    ThinFlowerComponent.Flower.Type.Id = ExternalFlowerTypeId
                Else
                    Response.EventLog = "Error: Destination database does not contain a integration code for flower type = '" & ThinFlowerComponent.Flower.Type.Name.Trim & "'" & vbNewLine
                    Exit For
                End If

                ' Same selection, applied to the grade codes; grade is the last attribute
                ' converted per component.
                FlowerGradeCode = (From FlowerGradeCodes _
                        In ThinFlowerComponent.Flower.Grade.FlowerGradeCodes _
                        Where FlowerGradeCodes.FlowerGradeId = FlowerGradeId _
                        AndAlso FlowerGradeCodes.CodeType.Code = CodeType _
                        AndAlso FlowerGradeCodes.CodeType.Standard.Code = StandardCode _
                        Select FlowerGradeCodes).FirstOrDefault()

                If FlowerGradeCode Is Nothing Then
                    Response.Done = False
                    Response.EventLog = "Error: Local database does not contain integration code for code type '" & FlowerCodeType.ToString & "' for flower grade = '" & ThinFlowerComponent.Flower.Grade.Name.Trim & "'" & vbNewLine
                    Exit For
                End If

                Response.Done = CheckFlowerGradeByIntegrationCode(FlowerGradeCode, CodeTypeId, StandardId, ExternalFlowerGradeId)
                If Response.Done Then
                    ThinFlowerComponent.Flower.Grade.Id = ExternalFlowerGradeId
                Else
                    Response.EventLog = "Error: Destination database does not contain a integration code for flower grade = " & ThinFlowerComponent.Flower.Grade.Name.Trim & "'" & vbNewLine
                    Exit For
                End If
            Next
        End If
        ' The components were changed in place, so callers should check Done before using them.
        CheckFlowers = Response
    End Function

#End Region

#Region "Frequently used methods"

    ''' <summary>
    ''' Joins standards to their code types and returns the code-type columns, plus the standard's
    ''' code aliased as StandardCode and its StandardId. A pair that does not exist yields an empty
    ''' table.
    ''' </summary>
    Function GetStandardCodeType(ByVal CodeType As String, ByVal StandardCode As String) As DataTable
        Dim SQL As String = ""

        SQL = " SELECT tblCodeTypes.*, tblStandards.Code As StandardCode, tblStandards.StandardId"
        SQL &= " FROM tblStandards INNER JOIN tblCodeTypes "
        SQL &= " ON tblStandards.StandardId = tblCodeTypes.StandardId "
        ' Both codes are passed through FormatSQLString before being concatenated into the
        ' statement text.
        SQL += " WHERE tblCodeTypes.Code = " + DBManagerCommon.FormatSQLString(CodeType)
        SQL += " AND tblStandards.Code = " + DBManagerCommon.FormatSQLString(StandardCode)

        Return Me.GetDataTable(SQL)
    End Function

#Region "Code methods"

    ''' <summary>
    ''' Reads every code row for one color from tblFlowerColorsCodes on its own connection and
    ''' builds one FlowerColorCode per row. A color with no codes gives an empty list.
    ''' </summary>
    Function GetFlowerColorCodes(ByVal FlowerColorId As Integer) As List(Of FlowerColorCode)
        Dim Connection As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQL As String
        Dim oColorCodes As New List(Of FlowerColorCode)
        Dim Reader As SqlDataReader = Nothing

        ' The connection is opened before the Try, so a failure to open is thrown directly to the
        ' caller.
        Connection.Open()
        cmd.Connection = Connection

        SQL = " SELECT * FROM tblFlowerColorsCodes " + _
              " WHERE FlowerColorId = " + DBManagerCommon.FormatSQLString(FlowerColorId)
        cmd.CommandText = SQL

        Try
            Reader = cmd.ExecuteReader()

            ' Each row is converted while the reader is still open, including the code-type lookup
            ' that LoadFlowerColorCode makes for it.
            While Reader.Read()
                oColorCodes.Add(LoadFlowerColorCode(Reader))
            End While

        Catch ex As System.Exception
            ' The exception is rethrown after the Finally block has closed the reader and released
            ' the command and connection.
            Throw ex
        Finally
            ' The reader is closed before the connection so the cleanup also runs when
            ' ExecuteReader or a row load threw.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then _
                Reader.Close()
            cmd.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try

        GetFlowerColorCodes = oColorCodes
    End Function

    ''' <summary>
    ''' Maps one reader row to a FlowerColorCode. It creates a new DBManagerGeneral on
    ''' connectionString for each row, so every row costs an extra code-type lookup.
    ''' </summary>
    Function LoadFlowerColorCode(ByVal DataReader As IDataReader) As FlowerColorCode
        Dim FlowerColorCode As New FlowerColorCode
        Dim DBManagerGeneral As New DBManagerGeneral(connectionString)

        FlowerColorCode.Id = CType(Cast(DataReader.Item("FlowerColorCodeId"), TypeCode.Int32, False), Integer)
        FlowerColorCode.FlowerColorId = CType(Cast(DataReader.Item("FlowerColorId"), TypeCode.Int32, False), Integer)
        FlowerColorCode.Code = CType(Cast(DataReader.Item("Code"), TypeCode.String, False), String)
        ' Only the CodeTypeId is stored in the row; the full code type, including its standard
        ' used by the filters in CheckFlowers, is loaded by id.
        FlowerColorCode.CodeType = DBManagerGeneral.GetStandardCodeType(CType(Cast(DataReader.Item("CodeTypeId"), TypeCode.Int32, False), Integer))

        LoadFlowerColorCode = FlowerColorCode
    End Function

    ''' <summary>
    ''' Same pattern as GetFlowerColorCodes, reading tblFlowerGradesCodes for one grade.
    ''' </summary>
    Function GetFlowerGradeCodes(ByVal FlowerGradeId As Integer) As List(Of FlowerGradeCode)
        Dim Connection As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQL As String
        Dim oGradeCodes As New List(Of FlowerGradeCode)
        Dim Reader As SqlDataReader = Nothing

        Connection.Open()
        cmd.Connection = Connection

        SQL = " SELECT * FROM tblFlowerGradesCodes " + _
              " WHERE FlowerGradeId = " + DBManagerCommon.FormatSQLString(FlowerGradeId)
        cmd.CommandText = SQL

        Try
            Reader = cmd.ExecuteReader()

            While Reader.Read()
                oGradeCodes.Add(LoadFlowerGradeCode(Reader))
            End While

        Catch ex As System.Exception
            Throw ex
        Finally
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then _
                Reader.Close()
            cmd.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try

        GetFlowerGradeCodes = oGradeCodes
    End Function

    ''' <summary>
    ''' Maps one grade code row; as with colors, the code type is fetched by id for every row.
    ''' </summary>
    Function LoadFlowerGradeCode(ByVal DataReader As IDataReader) As FlowerGradeCode
        Dim FlowerGradeCode As New FlowerGradeCode
        Dim DBManagerGeneral As New DBManagerGeneral(connectionString)

        FlowerGradeCode.Id = CType(Cast(DataReader.Item("FlowerGradeCodeId"), TypeCode.Int32, False), Integer)
        FlowerGradeCode.FlowerGradeId = CType(Cast(DataReader.Item("FlowerGradeId"), TypeCode.Int32, False), Integer)
        FlowerGradeCode.Code = CType(Cast(DataReader.Item("Code"), TypeCode.String, False), String)
        FlowerGradeCode.CodeType = DBManagerGeneral.GetStandardCodeType(CType(Cast(DataReader.Item("CodeTypeId"), TypeCode.Int32, False), Integer))

        LoadFlowerGradeCode = FlowerGradeCode
    End Function

    ''' <summary>
    ''' Same pattern, reading tblFlowerTypesCodes for one flower type.
    ''' </summary>
    Function GetFlowerTypeCodes(ByVal FlowerTypeId As Integer) As List(Of FlowerTypeCode)
        Dim Connection As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQL As String
        Dim oTypeCodes As New List(Of FlowerTypeCode)
        Dim Reader As SqlDataReader = Nothing

        Connection.Open()
        cmd.Connection = Connection

        SQL = " SELECT * FROM tblFlowerTypesCodes " + _
              " WHERE FlowerTypeId = " + DBManagerCommon.FormatSQLString(FlowerTypeId)
        cmd.CommandText = SQL

        Try
            Reader = cmd.ExecuteReader()

            While Reader.Read()
                oTypeCodes.Add(LoadFlowerTypeCode(Reader))
            End While

        Catch ex As System.Exception
            Throw ex
        Finally
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then _
                Reader.Close()
            cmd.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try

        GetFlowerTypeCodes = oTypeCodes
    End Function

    ''' <summary>
    ''' Maps one flower type code row and resolves its code type by id.
    ''' </summary>
    Function LoadFlowerTypeCode(ByVal DataReader As IDataReader) As FlowerTypeCode
        Dim FlowerTypeCode As New FlowerTypeCode
        Dim DBManagerGeneral As New DBManagerGeneral(connectionString)

        FlowerTypeCode.Id = CType(Cast(DataReader.Item("FlowerTypeCodeId"), TypeCode.Int32, False), Integer)
        FlowerTypeCode.FlowerTypeId = CType(Cast(DataReader.Item("FlowerTypeId"), TypeCode.Int32, False), Integer)
        FlowerTypeCode.Code = CType(Cast(DataReader.Item("Code"), TypeCode.String, False), String)
        FlowerTypeCode.CodeType = DBManagerGeneral.GetStandardCodeType(CType(Cast(DataReader.Item("CodeTypeId"), TypeCode.Int32, False), Integer))

        LoadFlowerTypeCode = FlowerTypeCode
    End Function

    ''' <summary>
    ''' Variety codes live in tblFlowersCodes and are keyed by FlowerId, so the parameter is a
    ''' variety id despite its name.
    ''' </summary>
    Function GetFlowerVarietyCodes(ByVal FlowerId As Integer) As List(Of FlowerVarietyCode)
        Dim Connection As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQL As String
        Dim oVarietyCodes As New List(Of FlowerVarietyCode)
        Dim Reader As SqlDataReader = Nothing

        Connection.Open()
        cmd.Connection = Connection

        SQL = " SELECT * FROM tblFlowersCodes " + _
              " WHERE FlowerId = " + DBManagerCommon.FormatSQLString(FlowerId)
        cmd.CommandText = SQL

        Try
            Reader = cmd.ExecuteReader()

            While Reader.Read()
                oVarietyCodes.Add(LoadFlowerVarietyCode(Reader))
            End While

        Catch ex As System.Exception
            Throw ex
        Finally
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then _
                Reader.Close()
            cmd.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try

        GetFlowerVarietyCodes = oVarietyCodes
    End Function

    ''' <summary>
    ''' Maps a tblFlowersCodes row to a FlowerVarietyCode, translating the FlowerCodeId and FlowerId
    ''' columns into Id and FlowerVarietyId.
    ''' </summary>
    Function LoadFlowerVarietyCode(ByVal DataReader As IDataReader) As FlowerVarietyCode
        Dim FlowerVarietyCode As New FlowerVarietyCode
        Dim DBManagerGeneral As New DBManagerGeneral(connectionString)

        FlowerVarietyCode.Id = CType(Cast(DataReader.Item("FlowerCodeId"), TypeCode.Int32, False), Integer)
        FlowerVarietyCode.FlowerVarietyId = CType(Cast(DataReader.Item("FlowerId"), TypeCode.Int32, False), Integer)
        FlowerVarietyCode.Code = CType(Cast(DataReader.Item("Code"), TypeCode.String, False), String)
        FlowerVarietyCode.CodeType = DBManagerGeneral.GetStandardCodeType(CType(Cast(DataReader.Item("CodeTypeId"), TypeCode.Int32, False), Integer))

        LoadFlowerVarietyCode = FlowerVarietyCode
    End Function

#End Region

#Region "Check Methods integration"

    ''' <summary>
    ''' Looks in the destination connection for a variety with the same code under the given code
    ''' type. It returns True and sets ExternalVarietyId on a hit. On a miss it returns False and
    ''' leaves ExternalVarietyId unchanged.
    ''' </summary>
    Function CheckFlowerVarietyByIntegrationCode(ByVal FlowerVarietyCode As FlowerVarietyCode, ByVal CodeTypeId As Integer, ByVal StandardId As Integer, ByRef ExternalVarietyId As Integer) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQL As String = ""
        Dim Result As Object

        ' CodeTypeId is an Integer, so it is concatenated as digits, while the code text is bound
        ' as a parameter.
        SQL = " SELECT FlowerId FROM tblFlowersCodes WHERE CodeTypeId = " & CodeTypeId.ToString
        SQL &= " AND Code = @Code"

        Connection.Open()
        cmd.CommandText = SQL
        ' A Nothing code is sent as DBNull. With SQL's usual null comparison, Code = NULL matches
        ' no row, so the check returns False.
        cmd.Parameters.AddWithValue("@Code", If(CObj(FlowerVarietyCode.Code), DBNull.Value))
        cmd.Connection = Connection

        Try
            ' ExecuteScalar returns the first column of the first row. If several destination
            ' varieties share the code, which one wins depends on the row order the server
            ' returns.
            Result = cmd.ExecuteScalar
            ' Nothing means no row matched.
            If Result Is Nothing Then
                Return False
            Else
                ExternalVarietyId = CType(Result, Integer)
                Return True
            End If
        Catch ex As System.Exception
            Throw ex
        Finally
            ' Cleanup runs on success, on a miss and on an exception alike.
            Connection.Close()
            Connection.Dispose()
            cmd.Dispose()
        End Try
    End Function

#End Region

#End Region

End Class

' Turns SQL Server rows about flower types, colors, grades, varieties and recipe components into
' business entities, and runs the parameterized queries that fetch recipes and grades. Each Get
' method opens its own connection from the inherited ConnString, runs a query, passes each row of
' its SqlDataReader to the matching Load method, and closes the reader and connection in Finally.
' The Load methods read columns by name from whatever reader they are given. Some of them call
' further Get methods for each row, so loading one row can start more queries. Null columns become
' fixed values such as -1, 0, an empty string or a default Date.
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.Utility
Imports GalviNor.Core.Win.DataAccess

Partial Public Class DBManagerFlowers
	Inherits Common.DataAccess.DBManagerCommon

	''' <summary>
	''' Set only by the two-argument constructor, so with the one-argument constructor it stays
	''' Nothing.
	''' </summary>
	Private GlobalConnString As String

	Sub New(ByVal ConnectionString As String)
		MyBase.New(ConnectionString)
	End Sub

	''' <summary>
	''' ConnectionString goes to the base class as with the other constructor, and the second string
	''' is only stored here.
	''' </summary>
	Sub New(ByVal ConnectionString As String, ByVal GlobalConnectionString As String)
		MyBase.New(ConnectionString)
		Me.GlobalConnString = GlobalConnectionString
	End Sub

#Region "Thin Flowers"

	''' <summary>
	''' The Type, Color, Grade and Variety objects must already exist on a new ThinFlower, because
	''' only their Id and Name are set here. The single Name column fills the type's name, while the
	''' other three names have their own columns.
	''' </summary>
	Public Function LoadThinFlower(ByVal DataReader As IDataReader) As ThinFlower
		Dim lResult As New ThinFlower
		lResult.Type.Id = DBManagerCommon.Cast(DataReader.Item("TypeId"), TypeCode.Int32)
		lResult.Color.Id = DBManagerCommon.Cast(DataReader.Item("ColorId"), TypeCode.Int32)
		lResult.Grade.Id = DBManagerCommon.Cast(DataReader.Item("GradeId"), TypeCode.Int32)
		lResult.Variety.Id = DBManagerCommon.Cast(DataReader.Item("VarietyId"), TypeCode.Int32)
		lResult.Type.Name = DBManagerCommon.Cast(DataReader.Item("Name"), TypeCode.String)
		lResult.Color.Name = DBManagerCommon.Cast(DataReader.Item("Color"), TypeCode.String)
		lResult.Grade.Name = DBManagerCommon.Cast(DataReader.Item("Grade"), TypeCode.String)
		lResult.Variety.Name = DBManagerCommon.Cast(DataReader.Item("Variety"), TypeCode.String)
		lResult.VarietyLevel = DBManagerCommon.Cast(DataReader.Item("VarietyLevel"), TypeCode.Boolean)
		Return lResult
	End Function

	''' <summary>
	''' If several rows match, each pass of the loop replaces the result, so the last row wins. If
	''' none match, the caller gets the empty ThinFlowerComponent made above, not Nothing.
	''' </summary>
	Public Function GetFlowerRecipe(ByVal FlowerRecipeId As Integer) As ThinFlowerComponent
		Dim ThinFlowerComponet As New ThinFlowerComponent
		Dim cn As New SqlClient.SqlConnection(ConnString)
		Dim cmd As New SqlClient.SqlCommand
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim cmdText As String = " SELECT * from qryFlowerRecipes WHERE FlowerRecipeId = @FlowerRecipeId"

		cn.Open()
		cmd.Connection = cn
		cmd.CommandText = cmdText
		cmd.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)

		Try
			dr = cmd.ExecuteReader()
			While dr.Read
				ThinFlowerComponet = LoadThinFlowerComponet(dr)
			End While
		Catch ex As Exception
			Throw ex
		Finally
			' dr is still Nothing when ExecuteReader threw, so the check keeps Finally from
			' failing on a null reader. The reader is closed before its connection.
			If Not dr Is Nothing Then
				If Not dr.IsClosed Then
					dr.Close()
				End If
			End If
			cn.Close()
			cn.Dispose()
			cmd.Dispose()
		End Try
		Return ThinFlowerComponet
	End Function

	''' <summary>
	''' Same as the one-id overload, but the row must also match type, color, grade and variety. The
	''' last matching row still wins, and no match still gives an empty component.
	''' </summary>
	Public Function GetFlowerRecipe(ByVal FlowerRecipeId As Integer, ByVal FlowerTypeId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerVarietyId As Integer) As ThinFlowerComponent
		Dim ThinFlowerComponet As New ThinFlowerComponent
		Dim cn As New SqlClient.SqlConnection(ConnString)
		Dim cmd As New SqlClient.SqlCommand
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim cmdText As String = " SELECT * from qryFlowerRecipes WHERE FlowerRecipeId = @FlowerRecipeId"
		cmdText += " AND TypeId = @TypeId AND ColorId = @ColorId"
		cmdText += " AND GradeId = @GradeId AND VarietyId = @VarietyId"

		cn.Open()
		cmd.Connection = cn
		cmd.CommandText = cmdText
		' Parameters are matched by name, so the order of these Add calls need not follow the
		' WHERE clause or the method's argument order.
		cmd.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
		cmd.Parameters.AddWithValue("@TypeId", FlowerTypeId)
		cmd.Parameters.AddWithValue("@ColorId", FlowerColorId)
		cmd.Parameters.AddWithValue("@GradeId", FlowerGradeId)
		cmd.Parameters.AddWithValue("@VarietyId", FlowerVarietyId)

		Try
			dr = cmd.ExecuteReader()
			While dr.Read
				ThinFlowerComponet = LoadThinFlowerComponet(dr)
			End While
		Catch ex As Exception
			Throw ex
		Finally
			If Not dr Is Nothing Then
				If Not dr.IsClosed Then
					dr.Close()
				End If
			End If
			cn.Close()
			cn.Dispose()
			cmd.Dispose()
		End Try
		Return ThinFlowerComponet
	End Function

	''' <summary>
	''' Builds one recipe line from a qryFlowerRecipes row: the line's Id, its stem count, and a
	''' ThinFlower found from the row's four ids.
	''' </summary>
	Public Function LoadThinFlowerComponet(ByVal DataReader As IDataReader) As ThinFlowerComponent
		Dim tmp As New ThinFlowerComponent
		Dim FlowertypeId As Integer = FormatLoadEntitieInteger(DataReader.Item("TypeId"))
		Dim FlowerColorId As Integer = FormatLoadEntitieInteger(DataReader.Item("ColorId"))
		Dim FlowerGradeId As Integer = FormatLoadEntitieInteger(DataReader.Item("GradeId"))
		Dim FlowerVarietyId As Integer = FormatLoadEntitieInteger(DataReader.Item("VarietyId"))
		tmp.Id = FormatLoadEntitieInteger(DataReader.Item("Id"))
		' GetThinFlower takes its ids in the order type, variety, grade, color, which is not the
		' order they were read. Keep that order if the call changes.
		tmp.Flower = GetThinFlower(FlowertypeId, FlowerVarietyId, FlowerGradeId, FlowerColorId)
		tmp.Quantity = FormatLoadEntitieInteger(DataReader.Item("Stems"))
		Return tmp
	End Function

#End Region

	''' <summary>
	''' CStr on a DBNull Name throws, so the Name column must not be null here, while the other
	''' nullable columns get defaults below.
	''' </summary>
	Public Function LoadFlowerColor(ByVal DataReader As IDataReader) As FlowerColor
		Dim lColor As New FlowerColor

		lColor.Id = DataReader.Item("ColorId")
		lColor.Name = CStr(DataReader.Item("Name")).Trim
		lColor.CreationDate = DBManagerCommon.Cast(DataReader.Item("CreationDate"), TypeCode.DateTime)
		lColor.CreatedBy = DBManagerCommon.Cast(DataReader.Item("CreatedBy"), TypeCode.String)

		' When GlobalPermission is null the property keeps whatever default FlowerColor gives it.
		If DataReader.Item("GlobalPermission") IsNot DBNull.Value Then
			lColor.GlobalPermission = DataReader.Item("GlobalPermission")
		End If
		' -1 marks a color with no owning company, and ForeignId below uses the same rule.
		If DataReader.Item("OwnerCompanyId") Is DBNull.Value Then
			lColor.OwnerId = -1
		Else
			lColor.OwnerId = DataReader.Item("OwnerCompanyId")
		End If

		If DataReader.Item("ForeignId") Is DBNull.Value Then
			lColor.ForeignId = -1
		Else
			lColor.ForeignId = DataReader.Item("ForeignId")
		End If

		' New Date is Date.MinValue, which stands for "never modified" when the column is null.
		If DataReader.Item("DateModified") Is DBNull.Value Then
			lColor.DateModified = New Date
		Else
			lColor.DateModified = DataReader.Item("DateModified")
		End If

		''NOTE: Aqui se puede hacer un test para determinar si un objeto se trajo desde un Stored Procedure o no.
		If DataReader.GetSchemaTable.Select("ColumnName='Code'").Length > 0 Then
			' Reached only when the reader's schema lists a Code column, so a reader without it
			' never has Item("Code") read, which would throw. A missing column and a null value
			' both give "".
			If DataReader.Item("Code") Is DBNull.Value Then
				lColor.Code = ""
			Else
				lColor.Code = DataReader.Item("Code")
			End If
		Else
			lColor.Code = ""
		End If

		' Runs two more lookups for each color row. The category stays unset when its id column is
		' null.
		lColor.FlowerColorCodes = GetFlowerColorCodes(DataReader.Item("ColorId"))
		If DataReader.Item("FlowerColorCategoryId") IsNot DBNull.Value Then
			lColor.FlowerColorCategory = GetFlowerColorCategory(DataReader.Item("FlowerColorCategoryId"))
		End If

		Return lColor
	End Function

	''' <summary>
	''' Uses the same null rules as LoadFlowerColor: -1 for owner and foreign id, Date.MinValue for
	''' DateModified. It reads no Code column.
	''' </summary>
	Public Function LoadFlowerType(ByVal DataReader As IDataReader) As FlowerType
		Dim lType As New FlowerType

		lType.Id = DataReader.Item("TypeId")
		lType.Name = CStr(DataReader.Item("Name")).Trim
		If DataReader.Item("GlobalPermission") IsNot DBNull.Value Then
			lType.GlobalPermission = DataReader.Item("GlobalPermission")
		End If
		If DataReader.Item("OwnerCompanyId") Is DBNull.Value Then
			lType.OwnerId = -1
		Else
			lType.OwnerId = DataReader.Item("OwnerCompanyId")
		End If

		If DataReader.Item("ForeignId") Is DBNull.Value Then
			lType.ForeignId = -1
		Else
			lType.ForeignId = DataReader.Item("ForeignId")
		End If

		If DataReader.Item("DateModified") Is DBNull.Value Then
			lType.DateModified = New Date
		Else
			lType.DateModified = DataReader.Item("DateModified")
		End If
		lType.CreationDate = DBManagerCommon.Cast(DataReader.Item("CreationDate"), TypeCode.DateTime)
		lType.CreatedBy = DBManagerCommon.Cast(DataReader.Item("CreatedBy"), TypeCode.String)
		Return lType
	End Function

	''' <summary>
	''' Same mapping as LoadFlowerType, for rows keyed by GradeId.
	''' </summary>
	Public Function LoadFlowerGrade(ByVal DataReader As IDataReader) As FlowerGrade
		Dim lGrade As New FlowerGrade

		lGrade.Id = DataReader.Item("GradeId")
		lGrade.Name = CStr(DataReader.Item("Name")).Trim

		If DataReader.Item("GlobalPermission") IsNot DBNull.Value Then
			lGrade.GlobalPermission = DataReader.Item("GlobalPermission")
		End If
		If DataReader.Item("OwnerCompanyId") Is DBNull.Value Then
			lGrade.OwnerId = -1
		Else
			lGrade.OwnerId = DataReader.Item("OwnerCompanyId")
		End If

		If DataReader.Item("ForeignId") Is DBNull.Value Then
			lGrade.ForeignId = -1
		Else
			lGrade.ForeignId = DataReader.Item("ForeignId")
		End If

		If DataReader.Item("DateModified") Is DBNull.Value Then
			lGrade.DateModified = New Date
		Else
			lGrade.DateModified = DataReader.Item("DateModified")
		End If

		lGrade.CreationDate = DBManagerCommon.Cast(DataReader.Item("CreationDate"), TypeCode.DateTime)
		lGrade.CreatedBy = DBManagerCommon.Cast(DataReader.Item("CreatedBy"), TypeCode.String)

		Return lGrade
	End Function

	''' <summary>
	''' The variety's Id comes from the FlowerId column, not a VarietyId column.
	''' </summary>
	Public Function LoadFlowerVariety(ByVal DataReader As IDataReader) As FlowerVariety
		Dim lVariety As New FlowerVariety
		lVariety.Id = DataReader.Item("FlowerId")
		lVariety.Name = DBManagerCommon.Cast(DataReader.Item("Variety"), TypeCode.String).ToString.Trim
		lVariety.Type = GetFlowerType(DataReader.Item("TypeId"))
		' TypeId is copied from the loaded Type and not from the column, so it always matches the
		' object GetFlowerType returned.
		lVariety.TypeId = lVariety.Type.Id
		' PrimaryColor receives an Int32 id, and PrimaryColorId copies that same value.
		lVariety.PrimaryColor = DBManagerCommon.Cast(DataReader.Item("PrimaryColorId"), TypeCode.Int32)
		lVariety.PrimaryColorId = lVariety.PrimaryColor
		lVariety.SecondaryColor = DBManagerCommon.Cast(DataReader.Item("SecondaryColorId"), TypeCode.Int32)
		' ToString on DBNull gives an empty string, so null text columns become "" instead of
		' throwing.
		lVariety.Breeder = DataReader.Item("Breeder").ToString.Trim
		lVariety.Description = DataReader.Item("Description").ToString.Trim
		lVariety.SellingPoints = DataReader.Item("SellingPoints").ToString.Trim

		lVariety.SubstituteId1 = DBManagerCommon.Cast(DataReader.Item("SubstituteId1"), TypeCode.Int32)
		lVariety.SubstituteId2 = DBManagerCommon.Cast(DataReader.Item("SubstituteId2"), TypeCode.Int32)
		lVariety.SubstituteId3 = DBManagerCommon.Cast(DataReader.Item("SubstituteId3"), TypeCode.Int32)
		lVariety.SubstituteId4 = DBManagerCommon.Cast(DataReader.Item("SubstituteId4"), TypeCode.Int32)


		If DataReader.Item("GlobalPermission") IsNot DBNull.Value Then
			lVariety.GlobalPermission = DataReader.Item("GlobalPermission")
		End If
		If DataReader.Item("OwnerCompanyId") Is DBNull.Value Then
			lVariety.OwnerId = -1
		Else
			lVariety.OwnerId = DataReader.Item("OwnerCompanyId")
		End If

		If DataReader.Item("ForeignId") Is DBNull.Value Then
			lVariety.ForeignId = -1
		Else
			lVariety.ForeignId = DataReader.Item("ForeignId")
		End If

		If DataReader.Item("DateModified") Is DBNull.Value Then
			lVariety.DateModified = New Date
		Else
			lVariety.DateModified = DataReader.Item("DateModified")
		End If

		lVariety.CreationDate = DBManagerCommon.Cast(DataReader.Item("CreationDate"), TypeCode.DateTime)
		lVariety.CreatedBy = DBManagerCommon.Cast(DataReader.Item("CreatedBy"), TypeCode.String).Trim

		' A null inventory or rotation limit becomes 0.
		If (DataReader.Item("MaxInventoryDays") Is DBNull.Value) Then
			lVariety.MaxInventoryDays = 0
		Else
			lVariety.MaxInventoryDays = DataReader.Item("MaxInventoryDays")
		End If

		If (DataReader.Item("MaxRotationDays") Is DBNull.Value) Then
			lVariety.MaxRotationDays = 0
		Else
			lVariety.MaxRotationDays = DataReader.Item("MaxRotationDays")
		End If

		' Neither column is checked for DBNull, so both must hold a value or the assignment
		' throws.
		lVariety.Discontinued = DataReader.Item("Discontinued")
		lVariety.Active = DataReader.Item("active")

		Return lVariety
	End Function
	''' <summary>
	''' Reads by position, not name: column 0 is the id and column 1 the name. Only these two
	''' properties are set.
	''' </summary>
	Public Function LoadFlowerVarietyPos(ByVal DataReader As DataRow) As FlowerVariety
		Dim lVariety As New FlowerVariety
		lVariety.Id = DataReader(0)
		lVariety.Name = DBManagerCommon.Cast(DataReader(1), TypeCode.String).ToString.Trim
		Return lVariety
	End Function
	''' <summary>
	''' Returns the first grade row with this GradeId, or Nothing when there is none.
	''' </summary>
	Public Function GetFlowerGrade(ByVal FlowerGradeId As Integer) As FlowerGrade
		Dim cn As New SqlClient.SqlConnection(ConnString)
		Dim cmd As New SqlClient.SqlCommand
		Dim dr As SqlClient.SqlDataReader = Nothing
		Dim cmdText As String = "SELECT * FROM tblFlowerGrades "

		cmdText += " WHERE GradeId = @GradeId"
		cn.Open()
		cmd.Connection = cn
		cmd.CommandText = cmdText
		cmd.Parameters.AddWithValue("@GradeId", FlowerGradeId)

		Try
			dr = cmd.ExecuteReader()
			If dr.Read Then
				' Return inside Try still runs Finally, and it runs after LoadFlowerGrade has
				' finished reading, so the reader is open while the row is read.
				Return Me.LoadFlowerGrade(dr)
			Else
				Return Nothing
			End If

		Catch ex As Exception
			Throw ex
		Finally
			If Not dr Is Nothing Then
				If Not dr.IsClosed Then
					dr.Close()
				End If
			End If
			cn.Close()
			cn.Dispose()
			cmd.Dispose()
		End Try

	End Function



End Class

Imports JalriNo.ExternalInterfaces.JalreRia.Enums

''' <summary>
''' Reads recipe and assignment data from FoxPro sources: recipes come from the free table
''' Bridezo.dbf in the folder given by Path, and assigned orders come through an OLE DB connection
''' string.
''' </summary>
Public Class JalreRiaFoxProProductExternalInterfaces
    Inherits Common
    Implements IJalreRiaProductsExternalInterface

#Region "Fields"
    Protected _Path As String
    Protected _VFPConnectionString As String
#End Region

#Region "Constructors"
    Public Sub New(ByVal UserFullName As String, ByVal Path As String, ByVal JalriNoConnString As String)
        MyBase.New(UserFullName, JalriNoConnString)
        _Path = Path
    End Sub

    ''' <summary>
    ''' Only this constructor sets the FoxPro connection string that GetAssignedOrdersbySopo opens;
    ''' with the three-argument constructor it stays Nothing.
    ''' </summary>
    Public Sub New(ByVal UserFullName As String, ByVal Path As String, ByVal JalriNoConnString As String, ByVal VFPConnectionString As String)
        MyBase.New(UserFullName, JalriNoConnString)
        _Path = Path
        _VFPConnectionString = VFPConnectionString
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Expects a product code of the form florvaried-ccod, so ABC-12 gives florvaried ABC and ccod
    ''' 12. A code without a dash throws IndexOutOfRangeException, and text after a second dash is
    ''' ignored.
    ''' </summary>
    Public Function GetCCODRecipeByCode(ByVal ProductCode As String) As DataTable Implements IJalreRiaProductsExternalInterface.GetCCODRecipeByCode
        Dim VFPSqlQueryBridezo As String
        VFPSqlQueryBridezo = "  SELECT * FROM Bridezo "
        VFPSqlQueryBridezo += " WHERE florvaried = " + Tools.Data.FoxproTools.FormatToFoxpro(ProductCode.Split("-")(0).ToString.Trim, TypeCode.String) + " "
        VFPSqlQueryBridezo += " AND ccod= " + Tools.Data.FoxproTools.FormatToFoxpro(ProductCode.Split("-")(1).ToString.Trim, TypeCode.String) + " "

        Return Tools.Data.FoxproTools.GetFoxproDBFreeTable(VFPSqlQueryBridezo, _Path, "Bridezo.dbf")
    End Function

    ''' <summary>
    ''' Same query, with the two parts passed separately; each is trimmed before formatting.
    ''' </summary>
    Public Function GetCCODRecipeByCode(ByVal FlowerColorCode As String, ByVal CCODCode As String) As DataTable Implements IJalreRiaProductsExternalInterface.GetCCODRecipeByCode
        Dim VFPSqlQueryBridezo As String
        VFPSqlQueryBridezo = "  SELECT * FROM Bridezo "
        VFPSqlQueryBridezo += " WHERE florvaried = " + Tools.Data.FoxproTools.FormatToFoxpro(FlowerColorCode.Trim, TypeCode.String) + " "
        VFPSqlQueryBridezo += " AND ccod= " + Tools.Data.FoxproTools.FormatToFoxpro(CCODCode.Trim, TypeCode.String) + " "

        Return Tools.Data.FoxproTools.GetFoxproDBFreeTable(VFPSqlQueryBridezo, _Path, "Bridezo.dbf")
    End Function

    ''' <summary>
    ''' Flower and color codes are trimmed and joined into one florvaried value, so RO and RED match
    ''' RORED.
    ''' </summary>
    Public Function GetCCODRecipeByCode(ByVal FlowerCode As String, ByVal ColorCode As String, ByVal CCODCode As String) As DataTable Implements IJalreRiaProductsExternalInterface.GetCCODRecipeByCode
        Dim VFPSqlQueryBridezo As String
        VFPSqlQueryBridezo = "  SELECT * FROM Bridezo "
        VFPSqlQueryBridezo += " WHERE florvaried = " + Tools.Data.FoxproTools.FormatToFoxpro(FlowerCode.Trim + ColorCode.Trim, TypeCode.String) + " "
        VFPSqlQueryBridezo += " AND ccod= " + Tools.Data.FoxproTools.FormatToFoxpro(CCODCode.Trim, TypeCode.String) + " "

        Return Tools.Data.FoxproTools.GetFoxproDBFreeTable(VFPSqlQueryBridezo, _Path, "Bridezo.dbf")
    End Function

    Public Function GetAssignedOrdersbySopo(ByVal Sopo As String, ByVal DateFrom As String, ByRef DateTo As String) As DataTable
        Dim Connection As New OleDb.OleDbConnection(_VFPConnectionString)
        Dim Command As New OleDb.OleDbCommand
        Dim SqlAdapter As New OleDb.OleDbDataAdapter
        Dim dt As New DataTable
        Dim SqlString As String

        ' An empty or Nothing Sopo switches to the date-range query, because VB string comparison
        ' treats Nothing as equal to "".
        If Sopo <> "" Then

            SqlString = "  SELECT * FROM pbasigna "
            SqlString += " WHERE (sopo = ?) ORDER BY comercia"
            Command.Parameters.AddWithValue("sopo", Sopo.Trim)

        Else
            SqlString = "  SELECT * FROM pbasigna " +
                        "WHERE (fecha >= CTOD(?)) AND (fecha<=CTOD(?)) ORDER BY comercia "
            ' OLE DB parameters are positional, so datefrom must be added before dateto to match
            ' the two ? marks. Both dates are padded with spaces and converted by CTOD in the
            ' query.
            Command.Parameters.AddWithValue("datefrom", " " + DateFrom + " ")
            Command.Parameters.AddWithValue("dateto", " " + DateTo + " ")
        End If

        Try

            Command.Connection = Connection
            Command.CommandText = SqlString
            SqlAdapter.SelectCommand = Command
            SqlAdapter.Fill(dt)
        Catch ex As Exception
            Throw ex
        Finally
            ' Fill opens and closes the connection itself; this Close also runs when Fill throws.
            Connection.Close()
            Command.Dispose()
        End Try

        Return dt
    End Function

#End Region

#Region "Events"
    Public Event ExecutionEvent(ByVal ExecutionEventArgs As ExecutionEventArgs)
#End Region
End Class

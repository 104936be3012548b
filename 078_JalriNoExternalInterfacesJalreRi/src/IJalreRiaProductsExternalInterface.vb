''' <summary>
''' Looks up CCOD recipes as DataTables in three ways: by product code alone, by flower-color code
''' plus CCOD code, or by separate flower, color and CCOD codes.
''' </summary>
Public Interface IJalreRiaProductsExternalInterface
#Region "Methods Declaration"
    Function GetCCODRecipeByCode(ByVal ProductCode As String) As DataTable
    Function GetCCODRecipeByCode(ByVal FlowerColorCode As String, ByVal CCODCode As String) As DataTable
    Function GetCCODRecipeByCode(ByVal FlowerCode As String, ByVal ColorCode As String, ByVal CCODCode As String) As DataTable
#End Region
End Interface

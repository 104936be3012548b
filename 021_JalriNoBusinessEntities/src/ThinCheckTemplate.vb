#Region "Base Entities"
#End Region

#Region "Complex Entities"
#End Region

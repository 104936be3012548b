Imports System.Web.Script.Services
Imports GalviNor.Core.Win.Data
Imports System.ComponentModel.DataAnnotations

#Region "Base Entities"
#End Region

#Region "Complex Entities"
#End Region

' Links a price level to a season as a row of tblPriceLevelSeasons, serializable by the runtime
' and as a data contract.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports GalviNor.Core.Data
Imports System.Web.Script.Services
Imports System.Runtime.Serialization

<Serializable()> _
<DataContract()> _
<DatabaseTable(Schema:="dbo", Name:="tblPriceLevelSeasons", PrimaryKey:="PriceLevelSeasonId", PrimaryKeyAuto:=False)> _
<ScriptService()> _
Public Class PriceLevelSeason
    Inherits BusinessEntity

    <DataMember()> _
    <DatabaseColumn(ColumnName:="PriceLevelId", AllowNullValue:=False)> _
    Public Property PriceLevelId As Integer
    ''' <summary>
    ''' Lacking DataMember, Season is skipped by data contract serialization.
    ''' </summary>
    Public Property Season As Season

End Class

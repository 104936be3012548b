Imports System
Imports System.Web.Script.Services

''' <summary>
''' Adds no members to ThinSeason. All data and behaviour come from it.
''' </summary>
<Serializable()> _
<ScriptService()> _
Public Class Season
    Inherits ThinSeason

#Region "Private Members"

#End Region   ' #Region "Private Members"
#Region "Properties"

#End Region   ' #Region "Properties"
End Class

' Extends ThinCollection with the list of seasons that belong to a collection.
Imports System
Imports System.Collections.Generic
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class Collection
    Inherits ThinCollection

#Region "Private Members"

    ''' <summary>
    ''' Starts as an empty list, so adding seasons needs no setup. The setter accepts Nothing, and
    ''' reads then return Nothing.
    ''' </summary>
    Protected _Seasons As New List(Of Season)

#End Region   ' #Region "Private Members"
#Region "Properties"

    Public Property Seasons() As List(Of Season)
        Get
            Return Me._Seasons
        End Get
        Set(ByVal Value As List(Of Season))
            Me._Seasons = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class

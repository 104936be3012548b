' Holds a named category together with its creation time; AdjustmentType points to one through
' MonetaryAdjustmentCategory.
Imports System
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class AdjustmentCategory
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

#Region "Private Members"
    Protected _Name As String
    ''' <summary>
    ''' Never set by this class, so an instance that was never filled in reads DateTime.MinValue,
    ''' not the current time.
    ''' </summary>
    Protected _DateCreated As DateTime
#End Region   ' #Region "Private Members"

#Region "Properties"
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property
    Public Property DateCreated() As DateTime
        Get
            Return Me._DateCreated
        End Get
        Set(ByVal value As DateTime)
            Me._DateCreated = value
        End Set
    End Property
#End Region   ' #Region "Properties"
End Class

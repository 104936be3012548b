' Pairs a display name with an ApplicationMode value so the mode can travel as an object, as
' SupplyChainRoutesAdjustment does through its ApplicationMode property.
Imports System
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class AdjustmentApplicationMode
    Inherits BusinessEntity

#Region "Private Members"

    ''' <summary>
    ''' Nothing until set; no code here derives the name from _ApplicationMode or checks that the
    ''' two agree.
    ''' </summary>
    Protected _Name As String
    Protected _ApplicationMode As ApplicationMode

#End Region   ' #Region "Private Members"
#Region "Properties"

    ' Made protected _Name into public
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property

    Public Property ApplicationMode() As ApplicationMode
        Get
            Return Me._ApplicationMode
        End Get
        Set(ByVal Value As ApplicationMode)
            Me._ApplicationMode = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class

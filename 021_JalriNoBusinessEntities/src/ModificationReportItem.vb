' Records one changed field as a pair of old and new text values, plus product text and integer
' line and store ids. Properties pass straight through to protected fields without checks, so
' typed values must be turned into text by whoever fills them.
Imports System.Web.Script.Services
Imports JalriNo.Common
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class ModificationReportItem
    Inherits BusinessEntity

    Protected _FieldName As String
    Protected _OldValue As String
    Protected _NewValue As String
    Protected _Product As String
    ''' <summary>
    ''' LineId and StoreId start at -1 rather than 0, so an item that never had them set reads -1.
    ''' Filters for items without a line or store must test for -1, not 0.
    ''' </summary>
    Protected _LineId As Integer = -1
    Protected _StoreId As Integer = -1


    Public Property FieldName As String
        Get
            Return _FieldName
        End Get
        Set(ByVal value As String)
            _FieldName = value
        End Set
    End Property

    Public Property OldValue As String
        Get
            Return _OldValue
        End Get
        Set(ByVal value As String)
            _OldValue = value
        End Set
    End Property

    Public Property NewValue As String
        Get
            Return _NewValue
        End Get
        Set(ByVal value As String)
            _NewValue = value
        End Set
    End Property

    Public Property Product As String
        Get
            Return _Product
        End Get
        Set(ByVal value As String)
            _Product = value
        End Set
    End Property

    Public Property LineId As Integer
        Get
            Return _LineId
        End Get
        Set(ByVal value As Integer)
            _LineId = value
        End Set
    End Property

    Public Property StoreId As Integer
        Get
            Return _StoreId
        End Get
        Set(ByVal value As Integer)
            _StoreId = value
        End Set
    End Property

End Class

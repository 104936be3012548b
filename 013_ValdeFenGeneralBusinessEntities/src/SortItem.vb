' Pairs a column, given by its caption and name, with a sort mode string. The class is
' Serializable, so SortItemColumn must also be serializable when a SortItem is serialized with a
' column set.
Imports System

<Serializable()> _
Public Class SortItem

    Protected _Column As SortItemColumn
    Protected _SortMode As String

    ''' <summary>
    ''' Leaves Column as Nothing, so Column.Name throws NullReferenceException until a column is
    ''' assigned.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal ColumCaption As String, ByVal ColumName As String, ByVal SortMode As String)
        ' Each item built here gets its own new column object, so two such items never share one.
        Me._Column = New SortItemColumn()
        Me._Column.Caption = ColumCaption
        Me._Column.Name = ColumName
        Me._SortMode = SortMode
    End Sub


    Public Property Column() As SortItemColumn
        Get
            Return Me._Column
        End Get
        Set(ByVal value As SortItemColumn)
            Me._Column = value
        End Set
    End Property
    Public Property SortMode() As String
        Get
            Return Me._SortMode
        End Get
        Set(ByVal value As String)
            Me._SortMode = value
        End Set
    End Property


End Class

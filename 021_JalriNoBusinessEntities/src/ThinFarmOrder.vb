' Maps a farm order header to dbo.tblFarmOrders through the DatabaseTable, DatabaseColumn and
' DatabasePrimaryKey attributes, which name each property's column and say whether it may be null.
' Each property just stores into a protected field, so the attributes are the only place where
' column names, nullability and the key are set. FarmOrderId is the key, named both on the class
' attribute and on its property, and the two must stay in agreement. DueYear, DueMonth and DueDay
' are flagged as computed values and are not derived from DueDate by this class.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
<Serializable, DatabaseTable(Schema:="dbo", Name:="tblFarmOrders", PrimaryKey:="FarmOrderId"), ScriptService>
Public Class ThinFarmOrder
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

    Protected _OrderId As Integer
    Protected _VendorId As Integer
    Protected _Reference As String
    Protected _SequenceNumber as Integer

    Protected _DateCreated As DateTime
    Protected _DueDate As DateTime
    Protected _DueYear As Integer
    Protected _DueMonth As Integer
    Protected _DueDay As Integer

    ''' <summary>
    ''' Left unset, it holds whichever SalesProgram member equals 0, or plain 0 if none does.
    ''' </summary>
    Protected _SalesProgram As Enums.SalesProgram
    Protected _DateExported As DateTime
    Protected _FarmOrderId As Integer
    Protected _BoxesInPO As Integer
    Protected _CreatedFromId As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' AllowNullValue is True, yet the property is a plain Integer, so an unset order id reads 0,
    ''' not Nothing.
    ''' </summary>
    <DatabaseColumn(ColumnName:="OrderId", AllowNullValue:=True)>
    Public Property OrderId As Integer
        Get
            Return _OrderId
        End Get
        Set(value As Integer)
            _OrderId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="VendorId", AllowNullValue:=False)>
    Public Property VendorId As Integer
        Get
            Return _VendorId
        End Get
        Set(value As Integer)
            _VendorId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="Reference", AllowNullValue:=True)>
    Public Property Reference As String
        Get
            Return _Reference
        End Get
        Set(value As String)
            _Reference = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="SequenceNumber", AllowNullValue:=False)>
    Public Property SequenceNumber As Integer
        Get
            Return _SequenceNumber
        End Get
        Set(value As Integer)
            _SequenceNumber = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="DateCreated", AllowNullValue:=False)>
    Public Property DateCreated As DateTime
        Get
            Return _DateCreated
        End Get
        Set(value As DateTime)
            _DateCreated = value
        End Set
    End Property

    ''' <summary>
    ''' Plain DateTime despite the nullable column flag, so an unset due date reads
    ''' DateTime.MinValue.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DueDate", AllowNullValue:=True)>
    Public Property DueDate As DateTime
        Get
            Return _DueDate
        End Get
        Set(value As DateTime)
            _DueDate = value
        End Set
    End Property

    ''' <summary>
    ''' Flagged ComputedValue. The setter stores whatever it is given and does not check it against
    ''' DueDate.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DueYear", AllowNullValue:=True, ComputedValue:=True)>
    Public Property DueYear As Integer
        Get
            Return _DueYear
        End Get
        Set(value As Integer)
            _DueYear = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="DueMonth", AllowNullValue:=True, ComputedValue:=True)>
    Public Property DueMonth As Integer
        Get
            Return _DueMonth
        End Get
        Set(value As Integer)
            _DueMonth = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="DueDay", AllowNullValue:=True, ComputedValue:=True)>
    Public Property DueDay As Integer
        Get
            Return _DueDay
        End Get
        Set(value As Integer)
            _DueDay = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="SalesProgram", AllowNullValue:=False)>
    Public Property SalesProgram As Enums.SalesProgram
        Get
            Return _SalesProgram
        End Get
        Set(value As Enums.SalesProgram)
            _SalesProgram = value
        End Set
    End Property

    ''' <summary>
    ''' Plain DateTime under a nullable column flag, so when unset it reads DateTime.MinValue.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DateExported", AllowNullValue:=True)>
    Public Property DateExported As DateTime
        Get
            Return _DateExported
        End Get
        Set(value As DateTime)
            _DateExported = value
        End Set
    End Property

    ''' <summary>
    ''' The class attribute also names this column as the key, so renaming either side alone would
    ''' make the two disagree.
    ''' </summary>
    <DatabasePrimaryKey(ColumnName:="FarmOrderId")>
    Public Property FarmOrderId As Integer
        Get
            Return _FarmOrderId
        End Get
        Set(value As Integer)
            _FarmOrderId = value
        End Set
    End Property


    ''' <summary>
    ''' A plain count stored as given, with no range check; it starts at 0.
    ''' </summary>
    <DatabaseColumn(ColumnName:="BoxesInPO", AllowNullValue:=False)>
    Public Property BoxesInPO As Integer
        Get
            Return _BoxesInPO
        End Get
        Set(value As Integer)
            _BoxesInPO = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="CreatedFromId", AllowNullValue:=False)>
    Public Property CreatedFromId As Integer
        Get
            Return _CreatedFromId
        End Get
        Set(value As Integer)
            _CreatedFromId = value
        End Set
    End Property
End Class

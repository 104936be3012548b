' Maps one farm order line to dbo.tblFarmLines with SubLineId as the key, using the same column
' attributes as ThinFarmOrder. It does not inherit BusinessEntity and declares its own Id. Several
' fields start at -1 rather than 0, so a freshly built line reports -1, which differs from an id
' of 0. Nullable dates start as Nothing, while plain DateTime fields start at DateTime.MinValue.
' Id, TotalStems and State carry no column attribute, and the line points to a header through the
' nullable FarmOrderId.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data

<Serializable, DatabaseTable(Schema:="dbo", Name:="tblFarmLines", PrimaryKey:="SubLineId"), ScriptService>
Public Class ThinFarmOrderLine

    ''' <summary>
    ''' Declared here because this class has no base entity. It has no column attribute and is
    ''' separate from SubLineId.
    ''' </summary>
    Protected _Id As Integer

    Protected _SubLineId As Integer
    Protected _LineId As Integer
    Protected _BoxCode As String
    Protected _Boxes As Integer
    Protected _Pack As Integer
    Protected _Cost As Decimal
    ''' <summary>
    ''' Starts at -1, not 0: a new line reports ComponentId -1 until a component is assigned, even
    ''' though the column flag allows null.
    ''' </summary>
    Protected _ComponentId As Integer = -1
    Protected _VendorId As Integer
    Protected _ProductCode As String
    Protected _SleeveCode As String

    Protected _DateCreated As DateTime
    Protected _CreatedBy As String
    ''' <summary>
    ''' The Nothing initializer is the same as the default for Nullable(Of DateTime); Nothing here
    ''' means no assignment date recorded.
    ''' </summary>
    Protected _DateAssigned As Nullable(Of DateTime) = Nothing
    Protected _DateModified As Nullable(Of DateTime)
    Protected _AssignedBy As String
    Protected _DatePreBooked As Nullable(Of DateTime) = Nothing
    Protected _PreBookedBy As String
    Protected _Comments As String
    ''' <summary>
    ''' False until set. The column disallows null, and a Boolean always holds a value.
    ''' </summary>
    Protected _RecipeDifferent As Boolean
    Protected _DateExported As Nullable(Of DateTime) = Nothing
    Protected _SequenceNumber as Integer
    ''' <summary>
    ''' Explicitly 0, the same as the Integer default.
    ''' </summary>
    Protected _BoxesInPO As Integer = 0
    Protected _LabelType As String
    Protected _FoodType As String
    Protected _SleeveCode2 As String
    Protected _Exported As Boolean
    ''' <summary>
    ''' Holds a whole Recipe object, though its column attribute names ProductId. It starts as
    ''' Nothing, since the constructor does not fill it.
    ''' </summary>
    Protected _Recipe As Products.BusinessEntities.Recipe
    ''' <summary>
    ''' CustomerId and CustomerGroupId both start at -1, so a new line reports -1 for each until
    ''' assigned.
    ''' </summary>
    Protected _CustomerId As Integer = -1
    Protected _CustomerGroupId As Integer = -1
    Protected _RequestDate As DateTime
    ''' <summary>
    ''' Nullable, so Nothing can mean no farm order, distinct from an id of 0.
    ''' </summary>
    Protected _FarmOrderId As Nullable(Of Integer) = Nothing
    ''' <summary>
    ''' Starts at -1, so a line not yet numbered reports -1.
    ''' </summary>
    Protected _FarmLineNumber As Integer = -1
    Protected _TotalStems As Integer = 0
    Protected _ModifiedBy As String
    ''' <summary>
    ''' Separate from Boxes. The Boxes setter does not copy the old value here, so this changes only
    ''' when assigned directly.
    ''' </summary>
    Protected _BoxesLastValue As Nullable(Of Integer)
    ''' <summary>
    ''' Nullable enum; Nothing means no state recorded. No setter in this class updates it when
    ''' other properties change.
    ''' </summary>
    Protected _State As Nullable(Of Enums.ObjectState)

    Public Sub New()

    End Sub

    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' No ColumnName is given; the class attribute already names SubLineId as the key.
    ''' </summary>
    <DatabasePrimaryKey>
    Public Property SubLineId As Integer
        Get
            Return _SubLineId
        End Get
        Set(value As Integer)
            _SubLineId = value
        End Set
    End Property

    ''' <summary>
    ''' AllowNullValue is True, but the type is a plain Integer, so an unset line id reads 0.
    ''' </summary>
    <DatabaseColumn(ColumnName:="LineId", AllowNullValue:=True)>
    Public Property LineId As Integer
        Get
            Return _LineId
        End Get
        Set(value As Integer)
            _LineId = value
        End Set
    End Property

    ''' <summary>
    ''' The String starts as Nothing, so it must be assigned to satisfy the non-null column flag.
    ''' </summary>
    <DatabaseColumn(ColumnName:="BoxCode", AllowNullValue:=False)>
    Public Property BoxCode As String
        Get
            Return _BoxCode
        End Get
        Set(value As String)
            _BoxCode = value
        End Set
    End Property


    ''' <summary>
    ''' Boxes and Pack are independent integers. Neither setter checks range or updates TotalStems.
    ''' </summary>
    <DatabaseColumn(ColumnName:="Boxes", AllowNullValue:=False)>
    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="Pack", AllowNullValue:=False)>
    Public Property Pack As Integer
        Get
            Return _Pack
        End Get
        Set(value As Integer)
            _Pack = value
        End Set
    End Property


    ''' <summary>
    ''' Decimal cost stored as given, with no rounding.
    ''' </summary>
    <DatabaseColumn(ColumnName:="Cost", AllowNullValue:=False)>
    Public Property Cost As Decimal
        Get
            Return _Cost
        End Get
        Set(value As Decimal)
            _Cost = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="ComponentId", AllowNullValue:=True)>
    Public Property ComponentId As Integer
        Get
            Return _ComponentId
        End Get
        Set(value As Integer)
            _ComponentId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="VendorId", AllowNullValue:=True)>
    Public Property VendorId As Integer
        Get
            Return _VendorId
        End Get
        Set(value As Integer)
            _VendorId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="ProductCode", AllowNullValue:=True)>
    Public Property ProductCode As String
        Get
            Return _ProductCode
        End Get
        Set(value As String)
            _ProductCode = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="SleeveCode", AllowNullValue:=True)>
    Public Property SleeveCode As String
        Get
            Return _SleeveCode
        End Get
        Set(value As String)
            _SleeveCode = value
        End Set
    End Property

    ''' <summary>
    ''' Plain DateTime despite the nullable column flag, so an unset creation date reads
    ''' DateTime.MinValue.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DateCreated", AllowNullValue:=True)>
    Public Property DateCreated As DateTime
        Get
            Return _DateCreated
        End Get
        Set(value As DateTime)
            _DateCreated = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="CreatedBy", AllowNullValue:=True)>
    Public Property CreatedBy As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Set independently of DateModified; neither setter stamps the other.
    ''' </summary>
    <DatabaseColumn(ColumnName:="ModifiedBy", AllowNullValue:=True)>
    Public Property ModifiedBy As String
        Get
            Return _ModifiedBy
        End Get
        Set(value As String)
            _ModifiedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a caller assigns it; this setter does not also set AssignedBy.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DateAssigned", AllowNullValue:=True)>
    Public Property DateAssigned As Nullable(Of DateTime)
        Get
            Return _DateAssigned
        End Get
        Set(value As Nullable(Of DateTime))
            _DateAssigned = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="AssignedBy", AllowNullValue:=True)>
    Public Property AssignedBy As String
        Get
            Return _AssignedBy
        End Get
        Set(value As String)
            _AssignedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, unlike DateCreated, so Nothing stands for no modification date recorded.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DateModified", AllowNullValue:=True)>
    Public Property DateModified As Nullable(Of DateTime)
        Get
            Return _DateModified
        End Get
        Set(value As Nullable(Of DateTime))
            _DateModified = value
        End Set
    End Property

    ''' <summary>
    ''' DatePreBooked and PreBookedBy pair a nullable date with a name string, and each is set on
    ''' its own.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DatePreBooked", AllowNullValue:=True)>
    Public Property DatePreBooked As Nullable(Of DateTime)
        Get
            Return _DatePreBooked
        End Get
        Set(value As Nullable(Of DateTime))
            _DatePreBooked = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="PreBookedBy", AllowNullValue:=True)>
    Public Property PreBookedBy As String
        Get
            Return _PreBookedBy
        End Get
        Set(value As String)
            _PreBookedBy = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="Comments", AllowNullValue:=True)>
    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="RecipeDifferent", AllowNullValue:=False)>
    Public Property RecipeDifferent As Boolean
        Get
            Return _RecipeDifferent
        End Get
        Set(value As Boolean)
            _RecipeDifferent = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of the Exported flag; setting one does not set the other.
    ''' </summary>
    <DatabaseColumn(ColumnName:="DateExported", AllowNullValue:=True)>
    Public Property DateExported As Nullable(Of DateTime)
        Get
            Return _DateExported
        End Get
        Set(value As Nullable(Of DateTime))
            _DateExported = value
        End Set
    End Property

    ''' <summary>
    ''' Plain Integer under a nullable column flag, so when unset it reads 0.
    ''' </summary>
    <DatabaseColumn(ColumnName:="SequenceNumber", AllowNullValue:=True)>
    Public Property SequenceNumber As Integer
        Get
            Return _SequenceNumber
        End Get
        Set(value As Integer)
            _SequenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from Boxes; nothing here keeps the two equal.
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

    <DatabaseColumn(ColumnName:="LabelType", AllowNullValue:=True)>
    Public Property LabelType As String
        Get
            Return _LabelType
        End Get
        Set(value As String)
            _LabelType = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="FoodType", AllowNullValue:=True)>
    Public Property FoodType As String
        Get
            Return _FoodType
        End Get
        Set(value As String)
            _FoodType = value
        End Set
    End Property

    ''' <summary>
    ''' A second sleeve code kept in its own column beside SleeveCode; neither setter affects the
    ''' other.
    ''' </summary>
    <DatabaseColumn(ColumnName:="SleeveCode2", AllowNullValue:=True)>
    Public Property SleeveCode2 As String
        Get
            Return _SleeveCode2
        End Get
        Set(value As String)
            _SleeveCode2 = value
        End Set
    End Property

    ''' <summary>
    ''' False until set; the column disallows null.
    ''' </summary>
    <DatabaseColumn(ColumnName:="Exported", AllowNullValue:=False)>
    Public Property Exported As Boolean
        Get
            Return _Exported
        End Get
        Set(value As Boolean)
            _Exported = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="ProductId", AllowNullValue:=True)>
    Public Property Recipe As Products.BusinessEntities.Recipe
        Get
            Return _Recipe
        End Get
        Set(value As Products.BusinessEntities.Recipe)
            _Recipe = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="CustomerId", AllowNullValue:=True)>
    Public Property CustomerId As Integer
        Get
            Return _CustomerId
        End Get
        Set(value As Integer)
            _CustomerId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="BoxesLastValue", AllowNullValue:=True)>
    Public Property BoxesLastValue As Nullable(Of Integer)
        Get
            Return _BoxesLastValue
        End Get
        Set(value As Nullable(Of Integer))
            _BoxesLastValue = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="CustomerGroupId", AllowNullValue:=True)>
    Public Property CustomerGroupId As Integer
        Get
            Return _CustomerGroupId
        End Get
        Set(value As Integer)
            _CustomerGroupId = value
        End Set
    End Property

    ''' <summary>
    ''' Plain DateTime under a nullable column flag; when unset it reads DateTime.MinValue.
    ''' </summary>
    <DatabaseColumn(ColumnName:="RequestDate", AllowNullValue:=True)>
    Public Property RequestDate As DateTime
        Get
            Return _RequestDate
        End Get
        Set(value As DateTime)
            _RequestDate = value
        End Set
    End Property


    <DatabaseColumn(ColumnName:="FarmOrderId", AllowNullValue:=True)>
    Public Property FarmOrderId As Nullable(Of Integer)
        Get
            Return _FarmOrderId
        End Get
        Set(value As Nullable(Of Integer))
            _FarmOrderId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="FarmLineNumber", AllowNullValue:=True)>
    Public Property FarmLineNumber As Integer
        Get
            Return _FarmLineNumber
        End Get
        Set(value As Integer)
            _FarmLineNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Has no column attribute, so the table mapping attributes name no column for it. It starts at
    ''' 0, and nothing here sums it from Boxes or Pack.
    ''' </summary>
    Public Property TotalStems As Integer
        Get
            Return _TotalStems
        End Get
        Set(value As Integer)
            _TotalStems = value
        End Set
    End Property

    ''' <summary>
    ''' Also has no column attribute; it stays Nothing until assigned.
    ''' </summary>
    Public Property State As Nullable(Of Enums.ObjectState)
        Get
            Return _State
        End Get
        Set(value As Nullable(Of Enums.ObjectState))
            _State = value
        End Set
    End Property

End Class

Imports System.Web.Script.Services
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Summary description for ThinFlowerVariety
''' </summary>
<Serializable()> _
<ScriptService> _
Public Class ThinFlowerVariety
    Inherits GlobalBusinessEntity

    ''' <summary>
    ''' This is held apart from Type, and nothing here keeps TypeId equal to the Id of Type.
    ''' </summary>
    Protected _TypeId As Integer
    ''' <summary>
    ''' Name, Breeder, Description, SellingPoints and the two RHS strings start as Nothing until
    ''' their setters run. No setter here trims, checks length or replaces Nothing, so code that
    ''' reads them must allow for Nothing before calling string methods.
    ''' </summary>
    Protected _Name As String
    ''' <summary>
    ''' PrimaryColorId and PrimaryColor are separate fields with no link between them. The same is
    ''' true of the secondary pair.
    ''' </summary>
    Protected _PrimaryColorId As Integer
    ''' <summary>
    ''' This field is Nullable, so a missing second color reads as Nothing here. SecondaryColor is a
    ''' plain Integer and reads 0 in the same case.
    ''' </summary>
    Protected _SecondaryColorId As Nullable(Of Integer)
    Protected _Breeder As String
    Protected _Description As String
    Protected _SellingPoints As String
    ''' <summary>
    ''' The substitutes are plain Integers, so an unset slot reads as 0, not Nothing. The four slots
    ''' are independent, and nothing stops two slots from holding the same Id.
    ''' </summary>
    Protected _SubstituteId1 As Integer
    Protected _SubstituteId2 As Integer
    Protected _SubstituteId3 As Integer
    Protected _SubstituteId4 As Integer
    ''' <summary>
    ''' VaseLife is a whole number with no unit or range check, so a stored 0 looks the same as a
    ''' value that was never set.
    ''' </summary>
    Protected _VaseLife As Integer
    ''' <summary>
    ''' No range is enforced here. The scale is whatever callers store.
    ''' </summary>
    Protected _OpeningPercentage As Double
    ''' <summary>
    ''' FlowersPerStem is an Integer and can hold only whole counts. BudSize and FlowerSize are
    ''' Double and keep any fraction they are given.
    ''' </summary>
    Protected _FlowersPerStem As Integer
    Protected _BudSize As Double
    Protected _FlowerSize As Double
    ''' <summary>
    ''' The RHS strings are kept apart from the color Id fields. Nothing here checks their format or
    ''' matches them to PrimaryColorId, SecondaryColorId, PrimaryColor or SecondaryColor.
    ''' </summary>
    Protected _PrimaryRHS As String
    Protected _SecondaryRHS As String
    ''' <summary>
    ''' StemStrength and Scent are plain Integers with no range. The scale for each is whatever
    ''' callers store, as with OpeningPercentage.
    ''' </summary>
    Protected _StemStrength As Integer
    ''' <summary>
    ''' These are six fixed fields rather than a list, so another length needs its own field and
    ''' property.
    ''' </summary>
    Protected _StemLength30 As Double
    Protected _StemLength40 As Double
    Protected _StemLength50 As Double
    Protected _StemLength60 As Double
    Protected _StemLength70 As Double
    Protected _StemLength80 As Double
    ''' <summary>
    ''' The week numbers and the values come in five numbered slots each. Nothing here ties
    ''' ProductivityWeekN to ProductivityN or checks that the weeks are in order.
    ''' </summary>
    Protected _ProductivityWeek1 As Integer
    Protected _ProductivityWeek2 As Integer
    Protected _ProductivityWeek3 As Integer
    Protected _ProductivityWeek4 As Integer
    Protected _ProductivityWeek5 As Integer
    Protected _Productivity1 As Double
    Protected _Productivity2 As Double
    Protected _Productivity3 As Double
    Protected _Productivity4 As Double
    Protected _Productivity5 As Double
    Protected _Scent As Integer
    ''' <summary>
    ''' Active and Discontinued are two independent flags. Nothing here stops both from being True
    ''' or both from being False, so code that reads them has to decide how the pair is read.
    ''' </summary>
    Protected _Active As Boolean
    ''' <summary>
    ''' This is a FlowerType, unlike the ThinFlowerType held by ThinFlower. The constructor leaves
    ''' it Nothing.
    ''' </summary>
    Protected _Type As FlowerType
    Protected _PrimaryColor As Integer
    Protected _SecondaryColor As Integer
    Protected _Discontinued As Boolean
    ''' <summary>
    ''' This list starts as Nothing, not as an empty list, so callers must check for Nothing before
    ''' iterating over it or adding to it. Because the class is marked Serializable, binary
    ''' serialization also needs FlowerVarietyCode and FlowerType to be serializable whenever these
    ''' fields are not Nothing.
    ''' </summary>
    Protected _FlowerVarietyCodes As List(Of FlowerVarietyCode)
    ''' <summary>
    ''' Day counts are not validated, and 0 is both the default and a valid stored value.
    ''' </summary>
    Protected _MaxInventoryDays As Integer
    ''' <summary>
    ''' MaxRotationDays has no link to MaxInventoryDays, and either one may be larger than the
    ''' other.
    ''' </summary>
    Protected _MaxRotationDays As Integer
    ''' <summary>
    ''' Nothing means no identifier has been assigned yet.
    ''' </summary>
    Protected _Identifier As Nullable(Of Guid)

    ''' <summary>
    ''' Only Id is set here. Type, FlowerVarietyCodes and all strings stay Nothing, and numeric
    ''' fields start at 0.
    ''' </summary>
    Public Sub New()
        ' The -1 differs from the 0 that every other Integer field here starts with. A check on Id
        ' alone can therefore tell a freshly constructed instance from one whose Id was set to 0
        ' or higher.
        _Id = -1
    End Sub

    ''' <summary>
    ''' The setter stores any Integer and does not touch Type. A caller that changes the type has to
    ''' set both TypeId and Type itself.
    ''' </summary>
    Public Property TypeId As Integer
        Get
            Return _TypeId
        End Get
        Set(value As Integer)
            _TypeId = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property PrimaryColorId As Integer
        Get
            Return _PrimaryColorId
        End Get
        Set(value As Integer)
            _PrimaryColorId = value
        End Set
    End Property

    ''' <summary>
    ''' A caller that reads .Value without first checking HasValue gets an InvalidOperationException
    ''' when no second color has been set.
    ''' </summary>
    Public Property SecondaryColorId As Nullable(Of Integer)
        Get
            Return _SecondaryColorId
        End Get
        Set(value As Nullable(Of Integer))
            _SecondaryColorId = value
        End Set
    End Property

    Public Property Breeder As String
        Get
            Return _Breeder
        End Get
        Set(value As String)
            _Breeder = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Public Property SellingPoints As String
        Get
            Return _SellingPoints
        End Get
        Set(value As String)
            _SellingPoints = value
        End Set
    End Property

    ''' <summary>
    ''' Callers that build a list of substitutes must skip zero slots and drop repeats themselves.
    ''' For example, slots holding 12, 0, 12 and 7 give only the two distinct Ids 12 and 7.
    ''' </summary>
    Public Property SubstituteId1 As Integer
        Get
            Return _SubstituteId1
        End Get
        Set(value As Integer)
            _SubstituteId1 = value
        End Set
    End Property

    Public Property SubstituteId2 As Integer
        Get
            Return _SubstituteId2
        End Get
        Set(value As Integer)
            _SubstituteId2 = value
        End Set
    End Property

    Public Property SubstituteId3 As Integer
        Get
            Return _SubstituteId3
        End Get
        Set(value As Integer)
            _SubstituteId3 = value
        End Set
    End Property

    Public Property SubstituteId4 As Integer
        Get
            Return _SubstituteId4
        End Get
        Set(value As Integer)
            _SubstituteId4 = value
        End Set
    End Property

    Public Property VaseLife As Integer
        Get
            Return _VaseLife
        End Get
        Set(value As Integer)
            _VaseLife = value
        End Set
    End Property

    ''' <summary>
    ''' A value such as 0.75 and a value such as 75 are both stored as given. Code that compares or
    ''' shows this percentage has to agree with the scale the writer used.
    ''' </summary>
    Public Property OpeningPercentage As Double
        Get
            Return _OpeningPercentage
        End Get
        Set(value As Double)
            _OpeningPercentage = value
        End Set
    End Property

    Public Property FlowersPerStem As Integer
        Get
            Return _FlowersPerStem
        End Get
        Set(value As Integer)
            _FlowersPerStem = value
        End Set
    End Property

    Public Property BudSize As Double
        Get
            Return _BudSize
        End Get
        Set(value As Double)
            _BudSize = value
        End Set
    End Property

    Public Property FlowerSize As Double
        Get
            Return _FlowerSize
        End Get
        Set(value As Double)
            _FlowerSize = value
        End Set
    End Property

    Public Property PrimaryRHS As String
        Get
            Return _PrimaryRHS
        End Get
        Set(value As String)
            _PrimaryRHS = value
        End Set
    End Property

    Public Property SecondaryRHS As String
        Get
            Return _SecondaryRHS
        End Get
        Set(value As String)
            _SecondaryRHS = value
        End Set
    End Property

    Public Property StemStrength As Integer
        Get
            Return _StemStrength
        End Get
        Set(value As Integer)
            _StemStrength = value
        End Set
    End Property

    ''' <summary>
    ''' Each StemLength property reads and writes only its own field. Nothing here computes the
    ''' number in the name, and nothing requires the six values to sum to any total.
    ''' </summary>
    Public Property StemLength30 As Double
        Get
            Return _StemLength30
        End Get
        Set(value As Double)
            _StemLength30 = value
        End Set
    End Property

    Public Property StemLength40 As Double
        Get
            Return _StemLength40
        End Get
        Set(value As Double)
            _StemLength40 = value
        End Set
    End Property

    Public Property StemLength50 As Double
        Get
            Return _StemLength50
        End Get
        Set(value As Double)
            _StemLength50 = value
        End Set
    End Property

    Public Property StemLength60 As Double
        Get
            Return _StemLength60
        End Get
        Set(value As Double)
            _StemLength60 = value
        End Set
    End Property

    Public Property StemLength70 As Double
        Get
            Return _StemLength70
        End Get
        Set(value As Double)
            _StemLength70 = value
        End Set
    End Property

    Public Property StemLength80 As Double
        Get
            Return _StemLength80
        End Get
        Set(value As Double)
            _StemLength80 = value
        End Set
    End Property

    ''' <summary>
    ''' Week slots and value slots are set one at a time. An object can hold week 12 in
    ''' ProductivityWeek1 and still have Productivity1 at 0 if only the week was assigned.
    ''' </summary>
    Public Property ProductivityWeek1 As Integer
        Get
            Return _ProductivityWeek1
        End Get
        Set(value As Integer)
            _ProductivityWeek1 = value
        End Set
    End Property

    Public Property ProductivityWeek2 As Integer
        Get
            Return _ProductivityWeek2
        End Get
        Set(value As Integer)
            _ProductivityWeek2 = value
        End Set
    End Property

    Public Property ProductivityWeek3 As Integer
        Get
            Return _ProductivityWeek3
        End Get
        Set(value As Integer)
            _ProductivityWeek3 = value
        End Set
    End Property

    Public Property ProductivityWeek4 As Integer
        Get
            Return _ProductivityWeek4
        End Get
        Set(value As Integer)
            _ProductivityWeek4 = value
        End Set
    End Property

    Public Property ProductivityWeek5 As Integer
        Get
            Return _ProductivityWeek5
        End Get
        Set(value As Integer)
            _ProductivityWeek5 = value
        End Set
    End Property

    Public Property Productivity1 As Double
        Get
            Return _Productivity1
        End Get
        Set(value As Double)
            _Productivity1 = value
        End Set
    End Property

    Public Property Productivity2 As Double
        Get
            Return _Productivity2
        End Get
        Set(value As Double)
            _Productivity2 = value
        End Set
    End Property

    Public Property Productivity3 As Double
        Get
            Return _Productivity3
        End Get
        Set(value As Double)
            _Productivity3 = value
        End Set
    End Property

    Public Property Productivity4 As Double
        Get
            Return _Productivity4
        End Get
        Set(value As Double)
            _Productivity4 = value
        End Set
    End Property

    Public Property Productivity5 As Double
        Get
            Return _Productivity5
        End Get
        Set(value As Double)
            _Productivity5 = value
        End Set
    End Property

    Public Property Scent As Integer
        Get
            Return _Scent
        End Get
        Set(value As Integer)
            _Scent = value
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored FlowerType reference itself, so changes made through it appear
    ''' in this object. It stays Nothing until a caller sets it.
    ''' </summary>
    Public Property Type As FlowerType
        Get
            Return _Type
        End Get
        Set(value As FlowerType)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' Setting PrimaryColor leaves PrimaryColorId as it was. After PrimaryColorId = 4 and
    ''' PrimaryColor = 9, both values are kept exactly as given.
    ''' </summary>
    Public Property PrimaryColor As Integer
        Get
            Return _PrimaryColor
        End Get
        Set(value As Integer)
            _PrimaryColor = value
        End Set
    End Property

    ''' <summary>
    ''' Copying SecondaryColorId into this property needs a HasValue check first, because converting
    ''' an empty Nullable(Of Integer) to Integer throws InvalidOperationException.
    ''' </summary>
    Public Property SecondaryColor As Integer
        Get
            Return _SecondaryColor
        End Get
        Set(value As Integer)
            _SecondaryColor = value
        End Set
    End Property

    Public Property Discontinued As Boolean
        Get
            Return _Discontinued
        End Get
        Set(value As Boolean)
            _Discontinued = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the stored list itself, so items a caller adds or removes change this
    ''' object. The setter keeps the caller's list reference, and setting Nothing returns the
    ''' property to its starting state.
    ''' </summary>
    Public Property FlowerVarietyCodes As List(Of FlowerVarietyCode)
        Get
            Return _FlowerVarietyCodes
        End Get
        Set(value As List(Of FlowerVarietyCode))
            _FlowerVarietyCodes = value
        End Set
    End Property

    Public Property MaxInventoryDays As Integer
        Get
            Return _MaxInventoryDays
        End Get
        Set(value As Integer)
            _MaxInventoryDays = value
        End Set
    End Property

    ''' <summary>
    ''' As with MaxInventoryDays, the setter accepts negative numbers and 0 without complaint.
    ''' </summary>
    Public Property MaxRotationDays As Integer
        Get
            Return _MaxRotationDays
        End Get
        Set(value As Integer)
            _MaxRotationDays = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a Guid stores it. Assigning Nothing clears any earlier identifier, so a later
    ''' HasValue check returns False again.
    ''' </summary>
    Public Property Identifier As Nullable(Of Guid)
        Get
            Return _Identifier
        End Get
        Set(value As Nullable(Of Guid))
            _Identifier = value
        End Set
    End Property
End Class

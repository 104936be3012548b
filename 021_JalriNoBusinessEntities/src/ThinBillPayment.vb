Imports System.Web.Script.Services
Imports GalviNor.Core.Win.Data
Imports JalriNo.Common.BusinessEntities


#Region "Complex Entities"

''' <summary>
''' AccountPayable and Check are references, and either may be Nothing.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ThinBillPayment
    Inherits BusinessEntity

    ''' <summary>
    ''' Holds whatever reference the setter is given; nothing here links it to the Check field or to
    ''' Amount.
    ''' </summary>
    Protected _AccountPayable As ThinAccountPayable
    ''' <summary>
    ''' Nothing until set; the setter stores the string as given, with no trimming, format or
    ''' uniqueness check.
    ''' </summary>
    Protected _ReferenceNumber As String
    ''' <summary>
    ''' Not checked against Check.Amount or AccountPayable.Balance, so it can differ from both.
    ''' </summary>
    Protected _Amount As Double
    ''' <summary>
    ''' A plain Date, so an unset payment date reads as Date.MinValue; it is not compared with
    ''' DateCreated.
    ''' </summary>
    Protected _PaymentDate As Date
    ''' <summary>
    ''' PaymentType, SubTypeId and PaymentMethod are bare Integers with no enum, so any value is
    ''' accepted.
    ''' </summary>
    Protected _PaymentType As Integer
    Protected _SubTypeId As Integer
    Protected _PaymentMethod As Integer
    ''' <summary>
    ''' Comments and CreatedBy start as Nothing, and empty strings are kept as given rather than
    ''' turned back into Nothing.
    ''' </summary>
    Protected _Comments As String
    ''' <summary>
    ''' Reads as Date.MinValue until assigned.
    ''' </summary>
    Protected _DateCreated As Date
    Protected _CreatedBy As String
    Protected _Check As ThinBankCheck

    ''' <summary>
    ''' Every property in this class passes straight through to its Protected field: the setter
    ''' calls nothing else, and subclasses can write the fields directly without going through it.
    ''' </summary>
    Public Property AccountPayable As ThinAccountPayable
        Get
            Return _AccountPayable
        End Get
        Set(value As ThinAccountPayable)
            _AccountPayable = value
        End Set
    End Property

    Public Property ReferenceNumber As String
        Get
            Return _ReferenceNumber
        End Get
        Set(value As String)
            _ReferenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a binary Double, so decimal amounts may not be exact; for example 0.1 + 0.2
    ''' compares unequal to 0.3. Zero and negative amounts are accepted.
    ''' </summary>
    Public Property Amount As Double
        Get
            Return _Amount
        End Get
        Set(value As Double)
            _Amount = value
        End Set
    End Property

    Public Property PaymentDate As Date
        Get
            Return _PaymentDate
        End Get
        Set(value As Date)
            _PaymentDate = value
        End Set
    End Property

    Public Property PaymentType As Integer
        Get
            Return _PaymentType
        End Get
        Set(value As Integer)
            _PaymentType = value
        End Set
    End Property

    Public Property SubTypeId As Integer
        Get
            Return _SubTypeId
        End Get
        Set(value As Integer)
            _SubTypeId = value
        End Set
    End Property

    Public Property PaymentMethod As Integer
        Get
            Return _PaymentMethod
        End Get
        Set(value As Integer)
            _PaymentMethod = value
        End Set
    End Property

    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property

    Public Property DateCreated As Date
        Get
            Return _DateCreated
        End Get
        Set(value As Date)
            _DateCreated = value
        End Set
    End Property

    Public Property CreatedBy As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of AccountPayable; a payment can carry a check, an account payable, both or
    ''' neither.
    ''' </summary>
    Public Property Check As ThinBankCheck
        Get
            Return _Check
        End Get
        Set(value As ThinBankCheck)
            _Check = value
        End Set
    End Property
End Class

#End Region

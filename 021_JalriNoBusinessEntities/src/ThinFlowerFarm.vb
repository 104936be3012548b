' Describes a flower farm by code and name, with its address, city, state, zip code, phone and
' fax, each a pass-through property over a protected field. The constructor creates an empty State
' object, so State is not Nothing on a new farm. Every String field starts as Nothing.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
<Serializable, ScriptService>
Public Class ThinFlowerFarm
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

    Protected _Code As String
    Protected _Name As String

    ''' <summary>
    ''' Holds a General.BusinessEntities.State object. Assigning a new one replaces the instance
    ''' made in the constructor, and assigning Nothing leaves State empty.
    ''' </summary>
    Protected _State As General.BusinessEntities.State
    Protected _Address As String
    Protected _City As String
    Protected _Phone As String
    Protected _Fax As String
    ''' <summary>
    ''' Kept as a String, so codes with leading zeros or letters are stored exactly as written.
    ''' </summary>
    Protected _ZipCode As String

    Public Sub New()
        _State = New General.BusinessEntities.State()

    End Sub

    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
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

    Public Property State As General.BusinessEntities.State
        Get
            Return _State
        End Get
        Set(value As General.BusinessEntities.State)
            _State = value
        End Set
    End Property

    Public Property City As String
        Get
            Return _City
        End Get
        Set(value As String)
            _City = value
        End Set
    End Property

    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(value As String)
            _Address = value
        End Set
    End Property

    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(value As String)
            _Phone = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            _Fax = value
        End Set
    End Property

    Public Property ZipCode As String
        Get
            Return _ZipCode
        End Get
        Set(value As String)
            _ZipCode = value
        End Set
    End Property
End Class

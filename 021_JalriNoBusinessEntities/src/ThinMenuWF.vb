' Describes one menu entry, which can nest further entries through Items, and builds its launch
' URL when Source is read. The full constructor stores the session id, company code, version, user
' email and embedded endpoint. The Source getter then uses these to substitute markers in the
' stored URL and to append query parameters, so they must be set before Source is read for an
' absolute URL. Relative, empty or unparsable sources come back unchanged.
Imports JalriNo.Enums
Imports System.Web

<Serializable()>
<ScriptService()>
Public Class ThinMenuWF

    ''' <summary>
    ''' Leaves the session id, company code, version, email and endpoint as Nothing. Of these, only
    ''' UserEmail and VUEndpointEmbedded can be set afterwards through properties.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal sessionId As String, ByVal companyCode As String, ByVal version As String, ByVal userEmail As String, VUEndpointEmbedded As String)
        _SessionId = sessionId
        _CompanyCode = companyCode
        _version = version
        _UserEmail = userEmail
        _VUEndpointEmbedded = VUEndpointEmbedded
    End Sub

#Region "properties"

    Protected _MenuItemId As String
    ''' <summary>
    ''' A public auto-property despite its underscore name. VendorRole reads and writes this same
    ''' value, so both names expose one setting.
    ''' </summary>
    Property _VendoRole As Boolean?

    Public Property MenuItemId() As String
        Get
            Return _MenuItemId
        End Get
        Set(ByVal Value As String)
            _MenuItemId = Value
        End Set
    End Property

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Protected _Position As Integer
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal Value As Integer)
            _Position = Value
        End Set
    End Property

    Protected _ApplicationId As Integer
    Public Property ApplicationId() As Integer
        Get
            Return _ApplicationId
        End Get
        Set(ByVal Value As Integer)
            _ApplicationId = Value
        End Set
    End Property

    Protected _ParentId As Integer
    Public Property ParentId() As Integer
        Get
            Return _ParentId
        End Get
        Set(ByVal Value As Integer)
            _ParentId = Value
        End Set
    End Property

    Protected _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property

    Protected _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    Protected _Source As String
    Public Property Source() As String
        Get
            Dim u As Uri
            If Not String.IsNullOrEmpty(_Source) And Uri.TryCreate(_Source, UriKind.RelativeOrAbsolute, u) Then
                If u.IsAbsoluteUri Then
                    ' The query is parsed from the URL before any marker replacement. In both
                    ' routes the final query is this original one plus the added parameters, so
                    ' markers inside the query string are not substituted.
                    Dim queryParameters As Specialized.NameValueCollection = HttpUtility.ParseQueryString(u.Query)
                    ' This replacement and the one below are written back into _Source, so they
                    ' persist in the field after this read. When the version is Nothing,
                    ' String.Replace simply removes the marker.
                    _Source = _Source.Replace("_slot_", _version)

                    ' For example, take version v2 and a stored source whose scheme and host are
                    ' the embedded marker and whose path is /a/_slot_/b?x=1. The result is the
                    ' endpoint value followed by /a/v2/b?x=1&sessionId= and the encoded email.
                    If _Source.Contains("_VUEndpointEmbedded_") Then 'if new route
                        _Source = _Source.Replace("https://_VUEndpointEmbedded_", _VUEndpointEmbedded)
                        Uri.TryCreate(_Source, UriKind.RelativeOrAbsolute, u)
                        ' On this route the sessionId parameter carries UserEmail, not _SessionId.
                        ' UserEmail must not be Nothing, or ToString throws.
                        queryParameters.Add("sessionId", UserEmail.ToString())
                        ' GetLeftPart(UriPartial.Path) keeps the scheme, authority and path and
                        ' drops the old query and fragment, so the rebuilt query string takes
                        ' their place.
                        Return String.Format("{0}?{1}", u.GetLeftPart(UriPartial.Path), queryParameters.ToString())
                    End If

                    'if old route
                    queryParameters.Add("sessionId", _SessionId.ToString())
                    ' Rebuilds u from the slot-substituted source. The sessionId parameter above
                    ' and the companyCode parameter below both call ToString, so _SessionId and
                    ' _CompanyCode must be non-Nothing, as the full constructor sets them.
                    Uri.TryCreate(_Source, UriKind.RelativeOrAbsolute, u)
                    queryParameters.Add("companyCode", _CompanyCode.ToString())

                    Dim uriBuilder As New UriBuilder(u)
                    ' Setting Query replaces whatever query u carried with the merged parameters,
                    ' URL-encoded by the collection's ToString.
                    uriBuilder.Query = queryParameters.ToString

                    Return uriBuilder.ToString


                Else
                    Return _Source
                End If
            End If
            Return _Source
        End Get
        Set(ByVal Value As String)
            _Source = Value
        End Set
    End Property

    Protected _Args As String

    Public Property Args() As String
        Get
            Return _Args
        End Get
        Set(ByVal Value As String)
            _Args = Value
        End Set
    End Property

    Protected _MainSystemViewId As String
    Public Property MainSystemViewId() As String
        Get
            Return _MainSystemViewId
        End Get
        Set(ByVal Value As String)
            _MainSystemViewId = Value
        End Set
    End Property

    ''' <summary>
    ''' Child entries of the same type. The list starts as Nothing, so a leaf may have no list at
    ''' all rather than an empty one.
    ''' </summary>
    Protected _Items As Generic.List(Of ThinMenuWF)
    Public Property Items() As Generic.List(Of ThinMenuWF)
        Get
            Return _Items
        End Get
        Set(ByVal Value As Generic.List(Of ThinMenuWF))
            _Items = Value
        End Set
    End Property

    Protected _xapApplicationName As String
    Public Property xapApplicationName() As String
        Get
            Return _xapApplicationName
        End Get
        Set(ByVal Value As String)
            _xapApplicationName = Value
        End Set
    End Property

    Protected _AllowReadOnly As Boolean?
    ''' <summary>
    ''' obsolete for advance permissions not match with this one
    ''' </summary>
    Public Property AllowReadOnly() As Boolean?
        Get
            Return _AllowReadOnly
        End Get
        Set(ByVal Value As Boolean?)
            _AllowReadOnly = Value
        End Set
    End Property

    Protected _AllowSpecialPermissions As Boolean?
    ''' <summary>
    ''' obsolete for advance permissions not match with this one
    ''' </summary>
    Public Property AllowSpecialPermissions() As Boolean?
        Get
            Return _AllowSpecialPermissions
        End Get
        Set(ByVal Value As Boolean?)
            _AllowSpecialPermissions = Value
        End Set
    End Property

    Public Property VendorRole() As Boolean?
        Get
            Return _VendoRole
        End Get
        Set(ByVal Value As Boolean?)
            _VendoRole = Value
        End Set
    End Property

    ''' <summary>
    ''' _SessionId, _CompanyCode and _version have no public properties, so only the full
    ''' constructor or a derived class sets them.
    ''' </summary>
    Protected _SessionId As String
    Protected _CompanyCode As String

    Protected _version As String
    Protected _UserEmail As String
    Public Property UserEmail() As String
        Get
            Return _UserEmail
        End Get
        Set(ByVal Value As String)
            _UserEmail = Value
        End Set
    End Property

    Protected _VUEndpointEmbedded As String
    Public Property VUEndpointEmbedded() As String
        Get
            Return _VUEndpointEmbedded
        End Get
        Set(ByVal value As String)
            _VUEndpointEmbedded = value
        End Set
    End Property

    Protected _IsBookmark As Boolean = False
    Public Property IsBookmark() As Boolean
        Get
            Return _IsBookmark
        End Get
        Set(ByVal Value As Boolean)
            _IsBookmark = Value
        End Set
    End Property

#End Region


End Class

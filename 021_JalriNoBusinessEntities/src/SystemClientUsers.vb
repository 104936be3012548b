' Links a SystemClient to a SystemUsers record with an owner flag. The class is mapped to a table
' in the System schema, keyed by the string SystemClientUserId.
imports GalviNor.Core.Data
<Serializable()>
<ScriptService()>
<DatabaseTable("SystemClientsUsers","System","SystemClientUserId")>
Public Class SystemClientUsers

    Protected _SystemClientUserId As String
    <DatabaseColumn("SystemClientUserId ",False)>
    Public Property SystemClientUserId As String
        Get
            Return _SystemClientUserId
        End Get
        Set
            _SystemClientUserId=value
        End Set
    End Property

    ''' <summary>
    ''' Both references start as new instances, so their getters return objects rather than Nothing
    ''' until a caller assigns Nothing. Neither carries a DatabaseColumn attribute, unlike the key
    ''' and IsOwner.
    ''' </summary>
    Protected _SystemClient As SystemClient = new SystemClient()
    Public Property SystemClient As SystemClient
        Get
            Return _SystemClient
        End Get
        Set
            _SystemClient=value
        End Set
    End Property

    Protected _SystemUser As SystemUsers = new SystemUsers()
    Public Property SystemUser As SystemUsers
        Get
            Return _SystemUser
        End Get
        Set
            _SystemUser=value
        End Set
    End Property

    Protected _IsOwner As Boolean
    <DatabaseColumn("IsOwner ",False)>
    Public Property IsOwner As Boolean
        Get
            Return _IsOwner
        End Get
        Set
            _IsOwner=value
        End Set
    End Property

End Class

' Describes a printer reached through a gateway, with an id, the gateway and printer names, an IP
' and a port. The id is stored as text but exposed as an Integer, so it is converted on every get
' and set.
Imports System

Public Class RemotePrinter
    ''' <summary>
    ''' Held as a String even though IdImpresora is an Integer property.
    ''' </summary>
    Protected _idImpresora As String

    Protected _nombreGateway As String

    Protected _nombreImpresora As String

    Protected _ip As String

    Protected _port As String

    Public Sub New()
    End Sub

    Public Property IdImpresora() As Integer
        Get
            ' After the parameterless constructor the field is Nothing, which CInt turns into 0.
            ' Non-numeric text placed in the field by a subclass would throw InvalidCastException.
            Return CInt(Me._idImpresora)
        End Get
        Set(value As Integer)
            ' CStr writes 42 as "42", so a value set here reads back unchanged.
            Me._idImpresora = CStr(value)
        End Set
    End Property

    Public Property NombreGateway() As String
        Get
            Return Me._nombreGateway
        End Get
        Set(value As String)
            Me._nombreGateway = value
        End Set
    End Property

    Public Property NombreImpresora() As String
        Get
            Return Me._nombreImpresora
        End Get
        Set(value As String)
            Me._nombreImpresora = value
        End Set
    End Property

    ''' <summary>
    ''' No format check is made on Ip or Port; any text is kept.
    ''' </summary>
    Public Property Ip() As String
        Get
            Return Me._ip
        End Get
        Set(value As String)
            Me._ip = value
        End Set
    End Property

    Public Property Port() As String
        Get
            Return Me._port
        End Get
        Set(value As String)
            Me._port = value
        End Set
    End Property
End Class

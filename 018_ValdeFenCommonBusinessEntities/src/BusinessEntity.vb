Imports System.Xml.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Serializable is required because DeepClone runs the binary formatter on this instance. Every
''' derived class and every field type must carry it too, or DeepClone throws. The XmlType
''' namespace decides the XML namespace this type uses when exchanged with the web services.
''' </summary>
<Serializable(), _
 System.CodeDom.Compiler.GeneratedCode("wsdl", "2.0.50727.42"), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategory("code"), _
 XmlType(Namespace:="http://galvinor/jalrino/services/")> _
 Public Class BusinessEntity

#Region " Constructors "

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to build instances.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Starts at -1 on every new instance and stays -1 after XML deserialization when no Id
    ''' element is present.
    ''' </summary>
    Protected _Id As Integer = -1
    ''' <summary>
    ''' Gets or Sets the Id
    ''' </summary>
    ''' <value>[Integer] representing the Id</value>
    ''' <returns>The Unique Id</returns>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Holds Date.MinValue until it is set.
    ''' </summary>
    Protected _CreationDate As Date
    ''' <summary>
    ''' Gets or Sets the CreationDate
    ''' </summary>
    ''' <value>A [Date] representing the CreationDate</value>
    ''' <returns>The Creation Date</returns>
    Public Property CreationDate() As Date
        Get
            Return _CreationDate
        End Get
        Set(ByVal value As Date)
            _CreationDate = value
        End Set
    End Property

    Protected _DateModified As Date
    ''' <summary>
    ''' Gets or Sets the DateModified
    ''' </summary>
    ''' <value>A [Date] representing the DateModified</value>
    ''' <returns>The DateModified</returns>
    Public Property DateModified() As Date
        Get
            Return _DateModified
        End Get
        Set(ByVal value As Date)
            _DateModified = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until set.
    ''' </summary>
    Protected _CreatedBy As String
    ''' <summary>
    ''' Gets or Sets the Created By who
    ''' </summary>
    ''' <value>A [String] representing the Created By Value</value>
    ''' <returns>The who created the remark</returns>
    Public Property CreatedBy() As String
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As String)
            _CreatedBy = value
        End Set
    End Property

    Protected _ModifiedBy As String
    ''' <summary>
    ''' Gets or Sets the Remodified By who
    ''' </summary>
    ''' <value>A [String] representing the Modified By Value</value>
    ''' <returns>The who modified the remark</returns>
    Public Property ModifiedBy() As String
        Get
            Return _ModifiedBy
        End Get
        Set(ByVal value As String)
            _ModifiedBy = value
        End Set
    End Property

    Protected _IsLoaded As Boolean = False
    ''' <summary>
    ''' Gets or Sets whether the object is loaded
    ''' </summary>
    ''' <value>A [Boolean] representing the IsLoaded value</value>
    ''' <returns>True/False</returns>
    Public Property IsLoaded() As Boolean
        Get
            Return _IsLoaded
        End Get
        Set(ByVal value As Boolean)
            _IsLoaded = value
        End Set
    End Property

    Protected _IsBuiltIn As Boolean = False
    ''' <summary>
    ''' Gets or Sets whether the object is BuiltIn
    ''' </summary>
    ''' <value>A [Boolean] representing the IsBuiltIn value</value>
    ''' <returns>True/False</returns>
    Public Property IsBuiltIn() As Boolean
        Get
            Return _IsBuiltIn
        End Get
        Set(ByVal value As Boolean)
            _IsBuiltIn = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Performs a deep copy of the object
    ''' </summary>
    ''' <returns>New Deep-Copied Object</returns>
    Public Function DeepClone() As Object
        Dim stream As New MemoryStream
        Dim serializer As New BinaryFormatter()
        ' The runtime type of Me is written, so the copy has the derived type, not just
        ' BusinessEntity.
        serializer.Serialize(stream, Me)
        ' Serialize leaves the position at the end, and reading from there would find no data
        ' and throw.
        stream.Position = 0
        ' Returns Object, so callers must cast the result back to their own type.
        Return serializer.Deserialize(stream)
    End Function

End Class

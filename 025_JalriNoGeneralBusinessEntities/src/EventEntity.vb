' Holds one application event: company, time, table, user, action, module and description, all set
' by callers. Unlike most types here it does not inherit BusinessEntity, so it carries no
' inherited fields. Its attributes fix the XML namespace that XmlSerializer uses and make the
' debugger step over its property bodies.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Xml.Serialization

<Serializable()> _
<ScriptService()> _
<DebuggerStepThrough()> _
<GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
<DesignerCategoryAttribute("code")> _
<XmlTypeAttribute([Namespace]:="http://galvinor/jalrino/services/")> _
Public Class EventEntity

#Region "Private Members"
    ''' <summary>
    ''' Starts at -1 rather than 0, so an event whose company was never assigned reads -1;
    ''' ThinDepartment's CompanyId has no such initializer.
    ''' </summary>
    Protected _CompanyId As Int32 = -1
    Protected _DateEvent As Date
    Protected _Table As String
    Protected _User As String
    ''' <summary>
    ''' Free text here, unlike EntityActivityLog, which types its action as DatabaseAction.
    ''' </summary>
    Protected _Action As String
    Protected _Module As String
    Protected _Description As String
#End Region
#Region "Properties"
    Public Property CompanyId() As Int32
        Get
            Return Me._CompanyId
        End Get
        Set(ByVal value As Int32)
            Me._CompanyId = value
        End Set
    End Property
    Public Property DateEvent() As Date
        Get
            Return Me._DateEvent
        End Get
        Set(ByVal value As Date)
            Me._DateEvent = value
        End Set
    End Property
    Public Property Table() As String
        Get
            Return Me._Table
        End Get
        Set(ByVal value As String)
            Me._Table = value
        End Set
    End Property
    Public Property User() As String
        Get
            Return Me._User
        End Get
        Set(ByVal value As String)
            Me._User = value
        End Set
    End Property
    Public Property Action() As String
        Get
            Return Me._Action
        End Get
        Set(ByVal value As String)
            Me._Action = value
        End Set
    End Property
    ''' <summary>
    ''' The brackets are needed because Module is a reserved word in Visual Basic; callers still see
    ''' the property as Module.
    ''' </summary>
    Public Property [Module]() As String
        Get
            Return Me._Module
        End Get
        Set(ByVal value As String)
            Me._Module = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property
#End Region ' #Region "Properties"
End Class

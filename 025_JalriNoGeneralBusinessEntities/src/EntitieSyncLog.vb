' Records one sync run: when it started and finished, a numeric result and a free-text comment.
' The XmlType attribute places the type in a fixed XML namespace when XmlSerializer handles it, so
' changing that namespace changes the serialized form that callers expect.
Imports System
Imports JalriNo.Common.BusinessEntities

Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Xml.Serialization


<Serializable()> _
<ScriptService()> _
<System.Diagnostics.DebuggerStepThroughAttribute()> _
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
<System.ComponentModel.DesignerCategoryAttribute("code")> _
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://galvinor/jalrino/services/")> _
Public Class EntitieSyncLog
    Inherits BusinessEntity

#Region "Private Members"

    Protected _DateStarted As Date
    ''' <summary>
    ''' Date defaults to Date.MinValue, so a run with no finish time set reads that value rather
    ''' than Nothing.
    ''' </summary>
    Protected _DateFinished As Date
    ''' <summary>
    ''' A plain Integer with no meaning fixed here; an unset result reads as 0.
    ''' </summary>
    Protected _ProcessResult As Integer
    Protected _Comment As String

#End Region   ' #Region "Private Members"
#Region "Properties"

    Public Property DateStarted() As Date
        Get
            Return Me._DateStarted
        End Get
        Set(ByVal Value As Date)
            Me._DateStarted = Value
        End Set
    End Property

    Public Property DateFinished() As Date
        Get
            Return Me._DateFinished
        End Get
        Set(ByVal Value As Date)
            Me._DateFinished = Value
        End Set
    End Property

    Public Property ProcessResult() As Integer
        Get
            Return Me._ProcessResult
        End Get
        Set(ByVal Value As Integer)
            Me._ProcessResult = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return Me._Comment
        End Get
        Set(ByVal Value As String)
            Me._Comment = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class

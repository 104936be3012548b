' Holds the settings for printing a label: a script text, the label height and width, the
' resolution and a flag to force the size. Each value lives in a protected field behind a
' read/write property with no checks. They can be set all at once through the five-argument
' constructor or one at a time through the properties.
Imports System

Public Class PrinterSettings

    ''' <summary>
    ''' Fields are Protected, so subclasses can read and change them directly without going through
    ''' the properties.
    ''' </summary>
    Protected _script As String

    Protected _labelHeight As Decimal

    Protected _labelWidth As Decimal

    Protected _dpi As Decimal

    Protected _forceSize As Boolean

    ''' <summary>
    ''' Leaves Script as Nothing, the three Decimal values at 0 and ForceSize False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Arguments are stored exactly as passed: zero or negative sizes, a zero Dpi and a Nothing
    ''' script are all accepted.
    ''' </summary>
    Public Sub New(ByVal Script As String, ByVal LabelHeight As Decimal, ByVal LabelWidth As Decimal, ByVal Dpi As Decimal, ByVal ForceSize As Boolean)
        Me._script = Script
        Me._labelHeight = LabelHeight
        Me._labelWidth = LabelWidth
        Me._dpi = Dpi
        Me._forceSize = ForceSize
    End Sub

    Public Property Script() As String
        Get
            Return Me._script
        End Get
        Set(value As String)
            Me._script = value
        End Set
    End Property

    Public Property LabelHeight() As Decimal
        Get
            Return Me._labelHeight
        End Get
        Set(value As Decimal)
            Me._labelHeight = value
        End Set
    End Property

    Public Property LabelWidth() As Decimal
        Get
            Return Me._labelWidth
        End Get
        Set(value As Decimal)
            Me._labelWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Dpi is a Decimal, so a fractional value is kept without rounding.
    ''' </summary>
    Public Property Dpi() As Decimal
        Get
            Return Me._dpi
        End Get
        Set(value As Decimal)
            Me._dpi = value
        End Set
    End Property

    Public Property ForceSize() As Boolean
        Get
            Return Me._forceSize
        End Get
        Set(value As Boolean)
            Me._forceSize = value
        End Set
    End Property
End Class

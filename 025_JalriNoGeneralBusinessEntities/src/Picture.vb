' Links a stored picture to an entity through a table name and an entity key, with its relative
' path, its ordering and its size. The keys here are strings, not integers.
Imports System
Imports JalriNo.Common.BusinessEntities
''' <summary>
''' Picture
''' </summary>
Public Class Picture
	Inherits JalriNo.Common.BusinessEntities.BusinessEntity

#Region "Private Members"
	Protected _PictureId As String
	Protected _TableName As String
	Protected _EntityId As String
	Protected _RelativePath As String
	''' <summary>
	''' Nullable so that "unset" can be stored, but the properties hide it: Sequence and Size read 0
	''' when unset, so a new Picture reports Size = 0. The setters always store a value, so unset
	''' cannot be restored through them.
	''' </summary>
	Protected _Sequence As Integer?
	Protected _Size As Integer?
#End Region   ' #Region "Private Members"

#Region "Properties"
	Public Property PictureId() As String
		Get
			Return Me._PictureId
		End Get
		Set(ByVal value As String)
			Me._PictureId = value
		End Set
	End Property
	Public Property TableName() As String
		Get
			Return Me._TableName
		End Get
		Set(ByVal value As String)
			Me._TableName = value
		End Set
	End Property
	Public Property EntityId() As String
		Get
			Return Me._EntityId
		End Get
		Set(ByVal value As String)
			Me._EntityId = value
		End Set
	End Property
	Public Property RelativePath() As String
		Get
			Return Me._RelativePath
		End Get
		Set(ByVal value As String)
			Me._RelativePath = value
		End Set
	End Property

	Public Property Sequence() As Integer
		Get
			Return Me._Sequence.GetValueOrDefault()
		End Get
		Set(ByVal value As Integer)
			Me._Sequence = value
		End Set
	End Property

	Public Property Size() As Integer
		Get
			Return Me._Size.GetValueOrDefault()
		End Get
		Set(ByVal value As Integer)
			Me._Size = value
		End Set
	End Property
#End Region

End Class

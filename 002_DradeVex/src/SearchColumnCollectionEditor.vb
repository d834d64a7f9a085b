' Supplies a design-time collection editor whose Add button creates SearchColumn items, and the
' SearchColumn type, which the property grid shows as an expandable entry holding a column name.
Imports System.ComponentModel.Design
Imports System.ComponentModel

Public Class SearchColumnCollectionEditor
	Inherits CollectionEditor

	' Constructors
	Public Sub New(ByVal Type As Type)
		MyBase.New(Type)
	End Sub 'New



	' Properties
	Protected Overrides Function CreateCollectionItemType() As System.Type
		' The base editor creates new items of this type, which works because SearchColumn has the
		' implicit parameterless constructor.
		Return GetType(SearchColumn)
	End Function

End Class

<TypeConverter(GetType(ExpandableObjectConverter))> Public Class SearchColumn
	Dim _ColumnName As String = "" ' Field Name to search


	''' <summary>
	''' Edits to this value are reported to the parent property in the grid.
	''' </summary>
	<NotifyParentProperty(True)> Public Property ColumnName() As String
		Get
			Return Me._ColumnName
		End Get
		Set(ByVal fieldnamevalue As String)
			Me._ColumnName = fieldnamevalue
		End Set
	End Property

End Class

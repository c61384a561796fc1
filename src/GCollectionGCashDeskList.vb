Option Strict Off
Option Explicit On
''' <summary>
''' The cash desks found by GetGDCashDesks and GetAllConfiguredCashDesks, 1-based.
''' </summary>
Public Class GCollectionGCashDeskList
	Implements System.Collections.IEnumerable

	Private mCol As New Collection

	''' <summary>
	''' Items are added without a key, so duplicates are kept and Item can reach them only by
	''' position.
	''' </summary>
	Public Sub Add(ByVal Item As GCashDeskList)
		mCol.Add(Item)
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Count = mCol.Count()
		End Get
	End Property

	''' <summary>
	''' An integer Index is a 1-based position, so Item(1) is the first desk; an out-of-range
	''' position throws from Collection.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal Index As Object) As GCashDeskList
		Get
			Item = mCol.Item(Index)
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		GetEnumerator = mCol.GetEnumerator
	End Function
End Class

Option Strict Off
Option Explicit On
''' <summary>
''' The lines read from a planning file, 1-based like a VB Collection.
''' </summary>
Public Class GCollectionGPlanningLine
	Implements System.Collections.IEnumerable

	Private mCol As New Collection

	''' <summary>
	''' Key, Before and After go straight to Collection.Add: Nothing leaves one unused, a duplicate
	''' Key throws, and Before or After place the line relative to an existing position or key.
	''' </summary>
	Public Sub Add(ByVal Item As GPlanningLine, ByVal Key As Object, ByVal Before As Object, ByVal After As Object)
		mCol.Add(Item, Key, Before, After)
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Count = mCol.Count()
		End Get
	End Property

	''' <summary>
	''' Index is either a 1-based position or a Key given to Add.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal Index As Object) As GPlanningLine
		Get
			Item = mCol.Item(Index)
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		GetEnumerator = mCol.GetEnumerator
	End Function
End Class

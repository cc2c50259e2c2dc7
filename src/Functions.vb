' Holds a quicksort partition step over an ArrayList of Info.Table items ordered by OrderId, plus
' a version string builder; Option Strict Off permits the implicit conversions used here.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports SQLDumperConsole.Dumper

Module Functions
	Function Partition(ByRef szArray As Collections.ArrayList, ByVal nLower As Integer, ByVal nUpper As Integer) As Integer
		Dim nLeft As Integer
		Dim nRight As Integer
		Dim vPivot As Info.Table
		Dim vTemp As Info.Table
		nLeft = nLower + 1
		' The first element is the pivot; items with OrderId at or below it gather left, larger
		' ones right. Example OrderIds [5,7,3], range 0..2: 7 and 3 swap, giving [5,3,7], then the
		' pivot swaps to index 1, giving [3,5,7], and 1 is returned.
		vPivot = DirectCast(szArray(nLower), Info.Table)
		nRight = nUpper
		Do While nLeft <= nRight
			Do While (nLeft <= nRight) AndAlso (CType(szArray(nLeft), Info.Table).OrderId <= vPivot.OrderId)
				nLeft = nLeft + 1
			Loop
			Do While (nLeft <= nRight) AndAlso (CType(szArray(nRight), Info.Table).OrderId > vPivot.OrderId)
				nRight = nRight - 1
			Loop
			If nLeft < nRight Then
				vTemp = DirectCast(szArray(nLeft), Info.Table)
				szArray(nLeft) = szArray(nRight)
				szArray(nRight) = vTemp
				nLeft = nLeft + 1
				nRight = nRight - 1
			End If
		Loop
		' nRight now marks the last slot holding an OrderId no greater than the pivot, so the
		' pivot lands at its final sorted position.
		vTemp = DirectCast(szArray(nLower), Info.Table)
		szArray(nLower) = szArray(nRight)
		szArray(nRight) = vTemp
		Partition = nRight
	End Function

    Public Function Version() As String
		Version = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
	End Function
End Module

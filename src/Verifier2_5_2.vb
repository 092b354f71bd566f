' Passes only when IsSameTabColor returns True for the target sheet, which is given by name rather
' than by index.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "請求書"

	Protected Overrides Function VerifyInner() As Boolean
		If Not IsSameTabColor(TargetSheetName) Then Return False

		Return True
	End Function
End Class

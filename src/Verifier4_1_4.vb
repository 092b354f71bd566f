' Passes or fails solely on IsSameTabColor for the sheet named 緑町注文数分析, which is passed by name
' rather than by index.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_4
    Inherits AbstractSpreadsheetVerifier

    '確認対象シート名(右にスクロールすれば目視可能)
    Private Const TargetSheetName As String = "緑町注文数分析"

    ''' <summary>
    ''' 確認を行います。(オーバーライドして下さい。)
    ''' </summary>
    ''' <returns>確認結果</returns>
    Protected Overrides Function VerifyInner() As Boolean
        Return IsSameTabColor(TargetSheetName)
    End Function
End Class

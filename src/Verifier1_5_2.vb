' Passes only when both target sheets are hidden and both non-target sheets are visible in the
' submitted workbook. The answer workbook is never consulted. Both loops return at the first sheet
' in the wrong state.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_5_2
    Inherits AbstractSpreadsheetVerifier

    Private Shared ReadOnly Property TargetSheetNameList As List(Of String)
        Get
            ' The list is built on first read and then shared by every instance. The same object
            ' is returned on every later call.
            If _targetSheetNameList Is Nothing Then
                _targetSheetNameList = New List(Of String)
                _targetSheetNameList.Add("5月の売上")
                _targetSheetNameList.Add("6月の売上")
            End If
            Return _targetSheetNameList
        End Get
    End Property
    Private Shared _targetSheetNameList As List(Of String)

    Private Shared ReadOnly Property NonTargetSheetNameList As List(Of String)
        Get
            If _nonTargetSheetNameList Is Nothing Then
                _nonTargetSheetNameList = New List(Of String)
                _nonTargetSheetNameList.Add("売上集計")
                _nonTargetSheetNameList.Add("移動店舗売上集計")
            End If
            Return _nonTargetSheetNameList
        End Get
    End Property
    Private Shared _nonTargetSheetNameList As List(Of String)

    Protected Overrides Function VerifyInner() As Boolean

        For Each targetSheetName In TargetSheetNameList

            ' シート index
            Dim workSheetIndex = WorkDocument.GetSheetIndex(targetSheetName)

            ' シートの表示非表示判定
            If WorkDocument.IsVisibleSheet(workSheetIndex) Then
                ' A target sheet that is still visible fails the check, and the remaining sheets
                ' are not examined.
                Return False
            End If
        Next

        For Each nonTargetSheetName In NonTargetSheetNameList

            ' シート index
            Dim workSheetIndex = WorkDocument.GetSheetIndex(nonTargetSheetName)

            ' シートの表示非表示判定
            If Not WorkDocument.IsVisibleSheet(workSheetIndex) Then
                ' If a sheet that must stay visible is hidden, the check fails even when both
                ' targets are correctly hidden.
                Return False
            End If

        Next

        Return True

    End Function

End Class

' Checks that the work file's "1月履歴" sheet has a table whose reference is exactly A4:H79. That
' table's columns must match the answer's table of the same reference, first by declared column
' count and then by header name in order.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_3_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "1月履歴"
    ' MOS Excel2016 試験では、テーブルが
    ' セル範囲A4:H79で作成されている前提で作成された検証コードとなっています。
    ' 行数が異なる、または作成したテーブルのセル範囲が少し異なる場合でも、
    ' 検証が失敗してしまいます。
    Private Const TargetAddress As String = "A4:H79"

    Protected Overrides Function VerifyInner() As Boolean
        Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If targetSheetIndex < 0 Then
            Return False
        End If

        ' 範囲が指定と一致する表があるか（なければnull）
        Dim tables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = WorkDocument.GetTables(targetSheetIndex)
        ' Exact string equality on the reference, so a table at A4:H80 is not found. Only the
        ' first matching table is used.
        Dim table As DocumentFormat.OpenXml.Spreadsheet.Table =
            tables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim tables_Answer As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim table_Answer As DocumentFormat.OpenXml.Spreadsheet.Table =
            tables_Answer.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If table Is Nothing Then
            Return False
        End If

        ' 列数に違いがあればfalse
        If Not IsSameVal_OpenXmlSimpleType(table.TableColumns.Count, table_Answer.TableColumns.Count) Then
            Return False
        End If

        ' すべての列見出しの内容が一致しなければfalse
        Dim data As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.TableColumn) =
            table.TableColumns.Elements(Of DocumentFormat.OpenXml.Spreadsheet.TableColumn)()
        Dim data_Answer As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.TableColumn) =
            table_Answer.TableColumns.Elements(Of DocumentFormat.OpenXml.Spreadsheet.TableColumn)()
        ' Columns are paired by position, so headers with the same names in a different order
        ' fail.
        For i As Integer = 0 To (data.Count - 1)
            Dim c As DocumentFormat.OpenXml.Spreadsheet.TableColumn = data(i)
            Dim c_Answer As DocumentFormat.OpenXml.Spreadsheet.TableColumn = data_Answer(i)
            If Not IsSameVal_OpenXmlSimpleType(c.Name, c_Answer.Name) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel

Partial Public MustInherit Class AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Whether the sparkline in this cell (row from 1, column letter) is the same on both sheets:
    ''' same type, same data range, and the same points shown (markers, high, low, first, last,
    ''' negative) and axis flag. No sparkline on both sides is the same; on one side only, not.
    ''' </summary>
    Protected Function IsSameSparkLine(ByVal workSheetIndex As Integer, ByVal answerSheetIndex As Integer, ByVal rowNumber As Integer, ByVal columnLetter As String) As Boolean
        Dim reference As String = columnLetter & rowNumber
        Dim work As X14.Sparkline = GetSparkLine(WorkDocument, workSheetIndex, reference)
        Dim answer As X14.Sparkline = GetSparkLine(AnswerDocument, answerSheetIndex, reference)
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer

        If Not DataRange(work).Equals(DataRange(answer)) Then Return False

        Dim workGroup As X14.SparklineGroup = work.Ancestors(Of X14.SparklineGroup)().First()
        Dim answerGroup As X14.SparklineGroup = answer.Ancestors(Of X14.SparklineGroup)().First()
        If SparkLineType(workGroup) <> SparkLineType(answerGroup) Then Return False

        Dim flags As Func(Of X14.SparklineGroup, BooleanValue)() = {
            Function(g) g.Markers, Function(g) g.High, Function(g) g.Low, Function(g) g.First,
            Function(g) g.Last, Function(g) g.Negative, Function(g) g.DisplayXAxis}
        Return flags.All(Function(flag) If(flag(workGroup)?.Value, False) = If(flag(answerGroup)?.Value, False))
    End Function

    ''' <summary>The sparkline placed in this cell, or Nothing.</summary>
    Private Shared Function GetSparkLine(ByVal document As SpreadsheetDocument, ByVal sheetIndex As Integer, ByVal reference As String) As X14.Sparkline
        Dim extensions As WorksheetExtensionList = document.GetWorkSheet(sheetIndex).GetFirstChild(Of WorksheetExtensionList)()
        If extensions Is Nothing Then Return Nothing
        Return extensions.Descendants(Of X14.Sparkline)().FirstOrDefault(Function(s) reference.Equals(s.ReferenceSequence?.Text))
    End Function

    ''' <summary>The sparkline's data range without $ signs and quotes, so that 'Sheet'!$A$1:$B$1 equals Sheet!A1:B1.</summary>
    Private Shared Function DataRange(ByVal sparkLine As X14.Sparkline) As String
        Return If(sparkLine.Formula?.Text, String.Empty).Replace("$", String.Empty).Replace("'", String.Empty)
    End Function

    ''' <summary>The group's type; a missing type attribute means a line.</summary>
    Private Shared Function SparkLineType(ByVal group As X14.SparklineGroup) As X14.SparklineTypeValues
        Return If(group.Type?.Value, X14.SparklineTypeValues.Line)
    End Function
End Class

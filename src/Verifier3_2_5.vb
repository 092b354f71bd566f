''' <summary>
''' 3_2_5 「分類別」シートを印刷するとき、大きさが1ページ以内に収まるようにしてください。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_2_5
    Inherits Mos2016.Core.AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "分類別"
    ''' <summary>
    ''' A different sheet, used only by VerifyInnerMistake, so that page settings changed on it by
    ''' mistake are caught.
    ''' </summary>
    Private Const TargetMistakeSheetName As String = "年代別"

    Protected Overrides Function VerifyInner() As Boolean

        Dim index As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        '印刷範囲の設定をチェック
        If index < 0 Then Return False

        Dim workSheetProperties As DocumentFormat.OpenXml.Spreadsheet.SheetProperties =
            MyBase.WorkDocument.GetWorkSheet(index).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetProperties).FirstOrDefault
        Dim answerSheetProperties As DocumentFormat.OpenXml.Spreadsheet.SheetProperties =
            MyBase.AnswerDocument.GetWorkSheet(answerIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetProperties).FirstOrDefault

        ' Only the work side must have SheetProperties; the ?. below gives Nothing when
        ' PageSetupProperties is absent, and that Nothing is what gets compared.
        If workSheetProperties Is Nothing Then Return False

        ' FitToPage turns on scale-to-fit printing; FitToHeight and FitToWidth below hold the page
        ' counts it fits to, e.g. 1 and 1 for one page.
        If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.BooleanValue)(
                workSheetProperties.PageSetupProperties?.FitToPage, answerSheetProperties.PageSetupProperties?.FitToPage, Nothing) = False Then Return False

        Dim workPageSetup As DocumentFormat.OpenXml.Spreadsheet.PageSetup = MyBase.WorkDocument.GetPageSetup(index)
        Dim answerPageSetup As DocumentFormat.OpenXml.Spreadsheet.PageSetup = MyBase.AnswerDocument.GetPageSetup(answerIndex)

        ' Without a PageSetup element the fit counts cannot be read, so the task fails.
        If workPageSetup Is Nothing Then
            Return False
        Else

            ' The counts are compared with the answer's values rather than with a fixed 1, so
            ' whatever the answer file holds is what is required.
            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                    workPageSetup.FitToHeight, answerPageSetup.FitToHeight, Nothing) = False Then Return False

            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                    workPageSetup.FitToWidth, answerPageSetup.FitToWidth, Nothing) = False Then Return False

        End If

        ' Passing needs a matching FitToPage flag and matching height and width counts.
        Return True

    End Function

    ''' <summary>
    ''' Checks that the other sheet's page setup still matches the answer in paper size, orientation
    ''' and both print resolutions.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim index As Integer = MyBase.WorkDocument.GetSheetIndex(TargetMistakeSheetName)
        Dim answerIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetMistakeSheetName)

        '印刷範囲の設定をチェック
        If index < 0 Then Return False

        Dim workSheetProperties As DocumentFormat.OpenXml.Spreadsheet.SheetProperties =
            MyBase.WorkDocument.GetWorkSheet(index).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetProperties).FirstOrDefault
        Dim answerSheetProperties As DocumentFormat.OpenXml.Spreadsheet.SheetProperties =
            MyBase.AnswerDocument.GetWorkSheet(answerIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetProperties).FirstOrDefault

        ' Xor fails only when one side has SheetProperties and the other does not; both missing or
        ' both present passes this step.
        If workSheetProperties Is Nothing Xor answerSheetProperties Is Nothing Then Return False

        Dim workPageSetup As DocumentFormat.OpenXml.Spreadsheet.PageSetup = MyBase.WorkDocument.GetPageSetup(index)
        Dim answerPageSetup As DocumentFormat.OpenXml.Spreadsheet.PageSetup = MyBase.AnswerDocument.GetPageSetup(answerIndex)

        ' A missing work PageSetup fails; the answer side's PageSetup is then read field by field.
        If workPageSetup Is Nothing Then
            Return False
        Else

            '用紙サイズ
            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                    workPageSetup.PaperSize, answerPageSetup.PaperSize, Nothing) = False Then Return False

            '印刷の向き
            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.EnumValue(Of DocumentFormat.OpenXml.Spreadsheet.OrientationValues))(
                    workPageSetup.Orientation, answerPageSetup.Orientation, Nothing) = False Then Return False

            '横方向の解像度
            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                    workPageSetup.HorizontalDpi, answerPageSetup.HorizontalDpi, Nothing) = False Then Return False

            '縦方向の解像度
            If MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.UInt32Value)(
                    workPageSetup.VerticalDpi, answerPageSetup.VerticalDpi, Nothing) = False Then Return False

        End If

        ' Reached only when all four PageSetup attributes equal the answer's.
        Return True
    End Function

End Class

' Checks the display-unit settings on the bar chart's axes against the answer chart, first for the
' category axis and then for the value axis. VerifyInner uses the data sheet on both sides.
' VerifyRealInner tries the chart sheet for the work chart and falls back to the data sheet, while
' the answer always comes from the chart sheet. Both go through IsSameChart, which requires a plot
' area and a bar chart before IsSameDisplayUnits compares the display units, their built-in unit
' and their label.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 2-3 データ範囲は指定したが文字として認識されておりグラフが異なってしまうパターン
''' </summary>
Public Class Verifier3_4_3
    Inherits AbstractSpreadsheetVerifier

    '' シート名
    Const TargetSheetName As String = "成績上位者"
    Const GraphSheetName As String = "上位5位グラフ"

    ''' <summary>
    ''' 検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only the work sheet must exist; the answer index is used as found.
        If targetIndexWork = -1 Then
            Return False
        End If

        '' グラフの設定項目が同じであることを確認
        If Not IsSameChart(targetIndexWork, targetIndexAnswer) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 正解データなしの検証を行う
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyRealInner() As Boolean
        Dim targetIndexWork As Integer = WorkDocument.GetSheetIndex(GraphSheetName)
        ' The chart may sit on its own chart sheet or stay on the data sheet; -1 from both names
        ' fails.
        If targetIndexWork = -1 Then
            targetIndexWork = WorkDocument.GetSheetIndex(TargetSheetName)
            If targetIndexWork = -1 Then
                Return False
            End If
        End If
        Dim targetIndexAnswer As Integer = AnswerDocument.GetSheetIndex(GraphSheetName)

        '' グラフの設定項目が同じであることを確認
        If Not IsSameChart(targetIndexWork, targetIndexAnswer) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Takes the first chart from each side's sheet; the first mismatch in the steps below returns
    ''' False.
    ''' </summary>
    Private Function IsSameChart(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        '' グラフを取得
        Dim workChart As Chart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault
        Dim answerChart As Chart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault
        If workChart Is Nothing Then
            Return False
        End If

        '' PlotArea要素が必ず存在していることを確認
        Dim workPlotArea As PlotArea = workChart.Elements(Of PlotArea).FirstOrDefault
        Dim answerPlotArea As PlotArea = answerChart.Elements(Of PlotArea).FirstOrDefault
        If workPlotArea Is Nothing Then
            Return False
        End If

        '' Bar Chartかを判定
        If workChart.Descendants(Of BarChart).FirstOrDefault Is Nothing Then
            Return False
        End If

        '' 表示単位その他のチェック 上位5位グラフ
        Dim workCatDispUnits As DisplayUnits = workPlotArea.Elements(Of CategoryAxis).FirstOrDefault.Elements(Of DisplayUnits).FirstOrDefault
        Dim answerCatDispUnits As DisplayUnits = answerPlotArea.Elements(Of CategoryAxis).FirstOrDefault.Elements(Of DisplayUnits).FirstOrDefault
        If Not IsSameDisplayUnits(workCatDispUnits, answerCatDispUnits) Then
            Return False
        End If

        '' 表示単位その他のチェック 上位5位グラフ
        Dim workValDispUnits As DisplayUnits = workPlotArea.Elements(Of ValueAxis).FirstOrDefault.Elements(Of DisplayUnits).FirstOrDefault
        Dim answerValDispUnits As DisplayUnits = answerPlotArea.Elements(Of ValueAxis).FirstOrDefault.Elements(Of DisplayUnits).FirstOrDefault
        If Not IsSameDisplayUnits(workValDispUnits, answerValDispUnits) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The check runs at three levels: units, unit value, then label. At each level one side
    ''' missing fails, and both missing ends the check as a match. Deeper levels are then not
    ''' compared. A label that keeps its default text has no text or text properties of its own:
    ''' these read as empty.
    ''' </summary>
    Private Function IsSameDisplayUnits(workDisplayUnits As DisplayUnits, answerDisplayUnits As DisplayUnits) As Boolean
        '' どちらかがnullならfalse
        If workDisplayUnits Is Nothing Xor answerDisplayUnits Is Nothing Then
            ' Reached when exactly one side has DisplayUnits. For example, work present and answer
            ' absent gives False Xor True, which is True.
            Return False
        End If
        '' 両方nullならok ※答えにはないがwork側には書いていない場合ありうる
        If workDisplayUnits Is Nothing And answerDisplayUnits Is Nothing Then
            Return True
        End If

        '' Units
        Dim workBuiltInUnit As BuiltInUnit = workDisplayUnits.Elements(Of BuiltInUnit).FirstOrDefault
        Dim answerBuiltInUnit As BuiltInUnit = answerDisplayUnits.Elements(Of BuiltInUnit).FirstOrDefault
        '' どちらかがnullならfalse
        If workBuiltInUnit Is Nothing Xor answerBuiltInUnit Is Nothing Then
            Return False
        End If
        '' 両方nullならok ※答えにはあるがwork側にはUnitをもっていない場合（現在なし）
        If workBuiltInUnit Is Nothing And answerBuiltInUnit Is Nothing Then
            Return True
        End If
        '' 値が同じことの確認 Log
        If Not IsSameVal_OpenXmlSimpleType(workBuiltInUnit.Val, answerBuiltInUnit.Val, Nothing) Then
            Return False
        End If

        '' DisplayUnitsLabel
        Dim workDisplayUnitsLabel As DisplayUnitsLabel = workDisplayUnits.Elements(Of DisplayUnitsLabel).FirstOrDefault
        Dim answerDisplayUnitsLabel As DisplayUnitsLabel = answerDisplayUnits.Elements(Of DisplayUnitsLabel).FirstOrDefault
        '' どちらかがnullならfalse
        If workDisplayUnitsLabel Is Nothing Xor answerDisplayUnitsLabel Is Nothing Then
            Return False
        End If
        '' 両方nullならok ※答えにはあるがwork側にはUnitsLabelをもっていない場合
        If workDisplayUnitsLabel Is Nothing And answerDisplayUnitsLabel Is Nothing Then
            Return True
        End If
        '' DisplayUnitsLabelのChartText（ラベルというがタイトルに設定できる項目）値の確認
        Dim workBodyProperties As DocumentFormat.OpenXml.Drawing.BodyProperties = If(workDisplayUnitsLabel.ChartText?.RichText?.BodyProperties, New DocumentFormat.OpenXml.Drawing.BodyProperties())
        Dim answerBodyProperties As DocumentFormat.OpenXml.Drawing.BodyProperties = If(answerDisplayUnitsLabel.ChartText?.RichText?.BodyProperties, New DocumentFormat.OpenXml.Drawing.BodyProperties())
        If Not IsSameVal_OpenXmlSimpleType(workBodyProperties.Rotation, answerBodyProperties.Rotation, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workBodyProperties.VerticalOverflow, answerBodyProperties.VerticalOverflow, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workBodyProperties.Vertical, answerBodyProperties.Vertical, Nothing) Then
            Return False
        End If
        ' Shared String.Equals treats two Nothing values as equal, so two labels without rich text
        ' match. Nothing compared with an empty string fails, and so does text that differs only
        ' in case.
        If Not String.Equals(workDisplayUnitsLabel.ChartText?.RichText?.InnerText, answerDisplayUnitsLabel.ChartText?.RichText?.InnerText) Then
            Return False
        End If

        '' DisplayUnitsLabelのTextProperties（ラベルというが文字表記に関する項目）値の確認
        workBodyProperties = If(workDisplayUnitsLabel.TextProperties?.BodyProperties, New DocumentFormat.OpenXml.Drawing.BodyProperties())
        answerBodyProperties = If(answerDisplayUnitsLabel.TextProperties?.BodyProperties, New DocumentFormat.OpenXml.Drawing.BodyProperties())
        If Not IsSameVal_OpenXmlSimpleType(workBodyProperties.Rotation, answerBodyProperties.Rotation, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workBodyProperties.VerticalOverflow, answerBodyProperties.VerticalOverflow, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workBodyProperties.Vertical, answerBodyProperties.Vertical, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class

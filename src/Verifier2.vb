' Grades spreadsheet exercises by comparing a worked copy (WorkDocument) with a model copy
' (AnswerDocument), one class per question, each overriding VerifyInner to return True only when
' every check passes. Each verifier looks up its target sheet by name in both documents. It then
' reads the relevant parts, such as defined names, shapes, cell styles and alignment, fonts,
' merged ranges or pictures, and returns False at the first mismatch. Many checks require the
' work-side element to exist but read the model-side element without such a check. Value
' comparisons go through helpers on AbstractSpreadsheetVerifier, or, in Verifier2_2_1, through
' private overloads that treat a value missing on either side as a match.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 【2-1】問5
''' </summary>
Public Class Verifier2_1_5
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "売上記録"
    ''' <summary>
    ''' Compared as an exact string, so an equivalent reference written another way, such as a
    ''' quoted sheet name or a different row span like $3:$4, does not match.
    ''' </summary>
    Private Const DefinedRowAddress As String = "売上記録!$3:$3"
    ''' <summary>
    ''' _xlnm.Print_Titles is the built-in SpreadsheetML name for rows or columns repeated on every
    ''' printed page; with the address above it means row 3 repeats.
    ''' </summary>
    Private Const DefinedName As String = "_xlnm.Print_Titles"
    Public Sub New()

    End Sub

    Protected Overrides Function VerifyInner() As Boolean
        Dim targetSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim definedNames As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName) = MyBase.WorkDocument.GetDefinedNames(targetSheetIndex)
        ' The entry must match both the built-in name and the exact row reference, so a
        ' Print_Titles entry covering other rows still leads to False.
        Dim foundDefinedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName = definedNames.FirstOrDefault(Function(n As DocumentFormat.OpenXml.Spreadsheet.DefinedName) As Boolean
                                                                                                                 Return n.Name.Value.Equals(DefinedName) AndAlso n.InnerText.Equals(DefinedRowAddress)
                                                                                                             End Function)
        If foundDefinedName Is Nothing Then
            Return False
        End If
        Return True
    End Function
End Class
''' <summary>
''' 【2-2】問1
''' </summary>
Public Class Verifier2_2_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "案内"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Picks the graded shape as the first one carrying a gradient fill anywhere in its tree. It
    ''' then requires the name, text-box flag, text and gradient to match the model shape. It also
    ''' requires that the first run has no solid text fill.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim shapes As List(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Shape) = MyBase.WorkDocument.GetShapes(workSheetIndex)
        ' Choosing by gradient presence rather than by name means the shape is found only once a
        ' gradient exists; with several gradient shapes, the first one GetShapes returns is used.
        Dim targetShape As DocumentFormat.OpenXml.Drawing.Spreadsheet.Shape = shapes.FirstOrDefault(Function(s As DocumentFormat.OpenXml.Drawing.Spreadsheet.Shape) As Boolean
                                                                                                        Return s.Descendants(Of GradientFill).Count <> 0
                                                                                                    End Function)
        '解答Sheet
        Dim answerShapes As List(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.Shape) = MyBase.AnswerDocument.GetShapes(answerSheetIndex)

        ' The model shape is chosen by the same rule, so in a matching document both sides refer
        ' to the same shape.
        Dim answerShape As DocumentFormat.OpenXml.Drawing.Spreadsheet.Shape = answerShapes.FirstOrDefault(Function(s As DocumentFormat.OpenXml.Drawing.Spreadsheet.Shape) As Boolean
                                                                                                            Return s.Descendants(Of GradientFill).Count <> 0
                                                                                                        End Function)

        ' No gradient-filled shape on the work sheet means the fill was not applied, so grading
        ' stops before any property is read.
        If targetShape Is Nothing Then
            Return False
        End If
        ' Matching the shape name ties the gradient to the intended shape rather than to some
        ' other shape that also received one.
        If Not MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue) _
            (targetShape.NonVisualShapeProperties.NonVisualDrawingProperties.Name, answerShape.NonVisualShapeProperties.NonVisualDrawingProperties.Name, Nothing) Then
            Return False
        End If

        If Not MyBase.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.BooleanValue) _
           (targetShape.NonVisualShapeProperties.NonVisualShapeDrawingProperties.TextBox, answerShape.NonVisualShapeProperties.NonVisualShapeDrawingProperties.TextBox, Nothing) Then
            Return False
        End If

        ' InnerText joins all text in the body without separators, so the wording must match
        ' exactly while paragraph boundaries are not compared.
        If Not targetShape.TextBody.InnerText.Equals(answerShape.TextBody.InnerText) Then
            Return False
        End If
        ' Only the first run of the first paragraph is inspected; later runs are not examined for
        ' a text fill.
        Dim targetRun As Run = targetShape.TextBody.GetFirstChild(Of Paragraph).GetFirstChild(Of Run)
        Dim answerRun As Run = answerShape.TextBody.GetFirstChild(Of Paragraph).GetFirstChild(Of Run)
        ' Any solid fill in that run's properties, meaning an explicit text colour, makes the
        ' check fail.
        Dim targetSolidFill As SolidFill = targetRun.RunProperties.GetFirstChild(Of SolidFill)
        If targetSolidFill IsNot Nothing Then
            Return False
        End If

        ' Only a gradient placed directly under ShapeProperties counts here, unlike the descendant
        ' search that found the shape, so a gradient that sits only deeper in the shape passes
        ' that search but fails this step.
        Dim targetGradientFill As GradientFill = targetShape.ShapeProperties.Elements(Of GradientFill).FirstOrDefault
        Dim answerGradientFill As GradientFill = answerShape.ShapeProperties.Elements(Of GradientFill).FirstOrDefault
        If targetGradientFill Is Nothing Then
            Return False
        End If

        If Not IsSameGradientFill(targetGradientFill, answerGradientFill) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Requires every model gradient stop to have a counterpart among the work stops, then compares
    ''' linear gradient settings; stops present only in the work fill are not examined, so extra
    ''' stops still pass.
    ''' </summary>
    Private Function IsSameGradientFill(targetFill As GradientFill, answerFill As GradientFill) As Boolean
        If targetFill Is Nothing AndAlso answerFill Is Nothing Then
            Return True
        End If

        If targetFill Is Nothing OrElse answerFill Is Nothing Then
            Return False
        End If

        Dim targetStopList As IEnumerable(Of GradientStop) = targetFill.Descendants(Of GradientStop)
        Dim answerStopList As IEnumerable(Of GradientStop) = answerFill.Descendants(Of GradientStop)

        ' A work stop matches a model stop when position, scheme colour name, luminance
        ' modulation, luminance offset and alpha all agree; for example, a model stop at 50000
        ' (50%) in accent1 passes only if some work stop sits at 50000 in accent1.
        For Each answerStop As GradientStop In answerStopList
            Dim match As Boolean = False
            For Each targetStop As GradientStop In targetStopList
                If targetStop.Position.Value <> answerStop.Position.Value Then
                    Continue For
                End If

                ' A work stop coloured by RGB instead of a theme colour has no SchemeColor and can
                ' never match.
                If targetStop.SchemeColor Is Nothing OrElse targetStop.SchemeColor.Val.InnerText <> answerStop.SchemeColor.Val.InnerText Then
                    Continue For
                End If
                ' These helpers receive the whole stops and read the first descendant of each
                ' type, so a modifier missing on either side counts as agreement.
                If Not IsSamePercentageTypeVal(Of LuminanceModulation)(targetStop, answerStop) Then
                    Continue For
                End If

                If Not IsSamePercentageTypeVal(Of LuminanceOffset)(targetStop, answerStop) Then
                    Continue For
                End If

                If Not IsSamePositiveFixedPercentageType(Of Alpha)(targetStop, answerStop) Then
                    Continue For
                End If

                ' Scanning continues after a match; match only records that at least one work stop
                ' qualified, and several model stops may match the same work stop.
                match = True
            Next
            If Not match Then
                Return False
            End If
        Next

        ' No linear gradient on either side passes, as with two path gradients; a linear gradient
        ' on one side only fails.
        Dim targetLinearGradientFill As LinearGradientFill = targetFill.Descendants(Of LinearGradientFill).FirstOrDefault
        Dim answerLinearGradientFill As LinearGradientFill = answerFill.Descendants(Of LinearGradientFill).FirstOrDefault
        If targetLinearGradientFill Is Nothing AndAlso answerLinearGradientFill Is Nothing Then
            Return True
        End If
        If targetLinearGradientFill Is Nothing OrElse answerLinearGradientFill Is Nothing Then
            Return False
        End If
        ' Angle is an Int32Value in 60000ths of a degree; the overload used passes when either
        ' side omits it.
        If Not Me.IsSameVal(targetLinearGradientFill.Angle, answerLinearGradientFill.Angle) Then
            Return False
        End If
        If Not Me.IsSameVal(targetLinearGradientFill.Scaled, answerLinearGradientFill.Scaled) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Looks up the first descendant of type T in each element; a missing element on either side is
    ''' treated as a match, not a failure.
    ''' </summary>
    Private Function IsSamePercentageTypeVal(Of T As PercentageType)(arg0 As OpenXmlElement, arg1 As OpenXmlElement) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        Return Me.IsSameVal(arg0.Descendants(Of T).FirstOrDefault, arg1.Descendants(Of T).FirstOrDefault)
    End Function
    Private Function IsSamePositiveFixedPercentageType(Of T As PositiveFixedPercentageType)(arg0 As OpenXmlElement, arg1 As OpenXmlElement) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        Return Me.IsSameVal(arg0.Descendants(Of T).FirstOrDefault, arg1.Descendants(Of T).FirstOrDefault)
    End Function

    ''' <summary>
    ''' Same lenient pattern for chart boolean elements: one or both elements missing yields True,
    ''' otherwise the first descendants of type T are compared.
    ''' </summary>
    Private Function IsSameBooleanTypeVal(Of T As DocumentFormat.OpenXml.Drawing.Charts.BooleanType)(arg0 As OpenXmlElement, arg1 As OpenXmlElement) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        Return Me.IsSameVal(arg0.Descendants(Of T).FirstOrDefault, arg1.Descendants(Of T).FirstOrDefault)
    End Function
    ''' <summary>
    ''' Every missing element or missing Val, on one side or both, yields True; only two present
    ''' values are actually compared.
    ''' </summary>
    Private Function IsSameVal(arg0 As DocumentFormat.OpenXml.Drawing.Charts.BooleanType, arg1 As DocumentFormat.OpenXml.Drawing.Charts.BooleanType) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        If arg0.Val Is Nothing AndAlso arg1.Val Is Nothing Then
            Return True
        End If
        If arg0.Val Is Nothing OrElse arg1.Val Is Nothing Then
            Return True
        End If

        Return arg0.Val.Value = arg1.Val.Value
    End Function

    ''' <summary>
    ''' Returns True when either reference is missing or neither holds a value; otherwise the stored
    ''' booleans are compared, as for the Scaled flag of a linear gradient.
    ''' </summary>
    Private Function IsSameVal(arg0 As DocumentFormat.OpenXml.BooleanValue, arg1 As DocumentFormat.OpenXml.BooleanValue) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        If Not arg0.HasValue AndAlso Not arg1.HasValue Then
            Return True
        End If

        Return arg0.Value = arg1.Value
    End Function
    ''' <summary>
    ''' Val is in thousandths of a percent, for example lumMod 75000 is 75%; a value present on only
    ''' one side is accepted.
    ''' </summary>
    Private Function IsSameVal(arg0 As PercentageType, arg1 As PercentageType) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        If arg0.Val Is Nothing AndAlso arg1.Val Is Nothing Then
            Return True
        End If
        If arg0.Val Is Nothing OrElse arg1.Val Is Nothing Then
            Return True
        End If

        Return arg0.Val.Value = arg1.Val.Value
    End Function
    ''' <summary>
    ''' Same rule for alpha: a work alpha of 40000 against a model alpha of 60000 fails, while a
    ''' work stop with no alpha passes.
    ''' </summary>
    Private Function IsSameVal(arg0 As PositiveFixedPercentageType, arg1 As PositiveFixedPercentageType) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        If arg0.Val Is Nothing AndAlso arg1.Val Is Nothing Then
            Return True
        End If
        If arg0.Val Is Nothing OrElse arg1.Val Is Nothing Then
            Return True
        End If

        Return arg0.Val.Value = arg1.Val.Value
    End Function
    ''' <summary>
    ''' Both-missing and one-missing cases pass; only two values that are both present decide the
    ''' result.
    ''' </summary>
    Private Function IsSameVal(arg0 As Int32Value, arg1 As Int32Value) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        End If
        If arg0 Is Nothing OrElse arg1 Is Nothing Then
            Return True
        End If

        If Not arg0.HasValue AndAlso Not arg1.HasValue Then
            Return True
        End If

        Return arg0.Value = arg1.Value
    End Function
End Class

''' <summary>
''' 【2-2】問2
''' </summary>
Public Class Verifier2_2_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "案内"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Rows 5 to 12 of column B are compared top-down with the model, cell style first and then
    ''' alignment, and the first differing row returns False.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        'セルスタイルの比較
        '計算対象は5～12行目まで。
        '5～12行目まで順にチェック
        For rowIndex As Integer = 5 To 12
            ' Work and model sheets are addressed by the same row and column, so the two documents
            ' must share the same layout.
            Dim isSame As Boolean = MyBase.IsSameCellStyle(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex)
            If Not isSame Then
                Return False
            End If
            isSame = MyBase.IsSameCellAlignment(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex)

            If Not isSame Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Checks the neighbouring cells A6 and C6 with the same style and alignment comparisons,
    ''' returning True only when both agree with the model.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        'セルスタイルの比較
        '各計算対象にて初めてNGとなったものに対して
        '失敗したケースを判断するための処理
        '6行目
        Dim isSame As Boolean = MyBase.IsSameCellStyle(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex)
        If Not isSame Then
            Return False
        End If
        If Not MyBase.IsSameCellAlignment(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
            Return False
        End If

        isSame = MyBase.IsSameCellStyle(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex)
        If Not isSame Then
            Return False
        End If
        If Not MyBase.IsSameCellAlignment(workSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function
End Class

''' <summary>
''' 【2-2】問3
''' </summary>
Public Class Verifier2_2_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "案内"
    Private Const TargetMergeCell As String = "A13:B13"
    ''' <summary>
    ''' Shared across all instances, so the list is built once on first access and then reused.
    ''' </summary>
    Private Shared _targetColumnLetterList As List(Of String)
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Lazily fills the shared list with A, B and C, the columns of row 13 checked below.
    ''' </summary>
    Private ReadOnly Property TargetColumnLetterList As List(Of String)
        Get
            If _targetColumnLetterList Is Nothing Then
                _targetColumnLetterList = New List(Of String)
                _targetColumnLetterList.Add("A")
                _targetColumnLetterList.Add("B")
                _targetColumnLetterList.Add("C")
            End If
            Return _targetColumnLetterList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A negative index is treated as a missing sheet and fails before any lookup uses it.
        If workSheetIndex < 0 Then
            Return False
        End If
        ' The work sheet must contain a merge for A13:B13; without it the formatting below is
        ' never checked.
        If MyBase.WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell) Is Nothing Then
            Return False
        End If
        '指定した書式を設定してあるか
        For Each columnLetter As String In Me.TargetColumnLetterList
            If Not MyBase.IsSameCellStyle(workSheetIndex, 13, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex) Then
                Return False
            End If
            If Not MyBase.IsSameCellAlignment(workSheetIndex, 13, SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter), answerSheetIndex) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class

''' <summary>
''' 【2-2】問4
''' </summary>
Public Class Verifier2_2_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "案内"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Compares the block A14:D18 cell by cell against the model, full cell style first and then
    ''' font, returning False at the first difference.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If
        ' Letters are turned into column numbers so the loop can step through A to D numerically.
        Dim minColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim maxColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")
        ' Columns form the outer loop, so cells are visited A14 to A18, then B14 to B18, through
        ' D18, 20 cells in all.
        For iColumn As Integer = minColumn To maxColumn
            For iRow As Integer = 14 To 18
                '取得元のセルのスタイル
                Dim copySourceCellStyle As DocumentFormat.OpenXml.Spreadsheet.CellStyle = MyBase.WorkDocument.GetCellStyle(workSheetIndex, iRow, iColumn)
                Dim answerCellStyle As DocumentFormat.OpenXml.Spreadsheet.CellStyle = MyBase.AnswerDocument.GetCellStyle(answerSheetIndex, iRow, iColumn)

                If Not MyBase.IsSameCellStyleFull(copySourceCellStyle, answerCellStyle) Then
                    Return False
                End If

                Dim copySourceCellFont As DocumentFormat.OpenXml.Spreadsheet.Font = MyBase.WorkDocument.GetCellFont(workSheetIndex, iRow, iColumn)
                Dim answerCellFont As DocumentFormat.OpenXml.Spreadsheet.Font = MyBase.AnswerDocument.GetCellFont(answerSheetIndex, iRow, iColumn)
                If Not MyBase.IsSameFont(copySourceCellFont, answerCellFont) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
End Class

''' <summary>
''' 【2-2】問5
''' </summary>
Public Class Verifier2_2_5
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "案内"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Walks a fixed path through the first picture's ShapeProperties: preset geometry, then the
    ''' outer shadow with its colour and alpha, then the top bevel. Each work-side element must
    ''' exist and each compared attribute must match the model.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = MyBase.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = MyBase.AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then
            Return False
        End If

        ' Only the first picture on each sheet is compared, so with several pictures the order
        ' GetPictures returns decides which two are paired.
        Dim copySourcePicture As DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture = MyBase.WorkDocument.GetPictures(workSheetIndex).FirstOrDefault
        Dim answerPicture As DocumentFormat.OpenXml.Drawing.Spreadsheet.Picture = MyBase.AnswerDocument.GetPictures(answerSheetIndex).FirstOrDefault

        If copySourcePicture Is Nothing Then
            Return False
        End If

        Dim copySourceSp As DocumentFormat.OpenXml.Drawing.Spreadsheet.ShapeProperties = copySourcePicture.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.ShapeProperties).FirstOrDefault
        Dim answerSp As DocumentFormat.OpenXml.Drawing.Spreadsheet.ShapeProperties = answerPicture.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.ShapeProperties).FirstOrDefault
        If copySourcePicture Is Nothing Then
            Return False
        End If
        ' A work picture with no preset geometry in its shape properties fails before any effect
        ' is examined.
        Dim copySourcePg As PresetGeometry = copySourceSp.Elements(Of PresetGeometry).FirstOrDefault
        Dim answerPg As PresetGeometry = answerSp.Elements(Of PresetGeometry).FirstOrDefault
        If copySourcePg Is Nothing Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourcePg.Preset, answerPg.Preset, Nothing) Then
            Return False
        End If
        Dim copySourceEffectList As EffectList = copySourceSp.Elements(Of EffectList).FirstOrDefault
        Dim answerEffectList As EffectList = answerSp.Elements(Of EffectList).FirstOrDefault
        If copySourceEffectList Is Nothing Then
            Return False
        End If
        ' Only the first outer shadow in the effect list is read; other effects in the list are
        ' not compared.
        Dim copySourceOs As OuterShadow = copySourceEffectList.Elements(Of OuterShadow).FirstOrDefault
        Dim answerOs As OuterShadow = answerEffectList.Elements(Of OuterShadow).FirstOrDefault
        If copySourceOs Is Nothing Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceOs.Alignment, answerOs.Alignment, Nothing) Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceOs.BlurRadius, answerOs.BlurRadius, Nothing) Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceOs.RotateWithShape, answerOs.RotateWithShape, Nothing) Then
            Return False
        End If

        ' The shadow colour must be an RGB hex colour on the work side; a theme-coloured shadow
        ' has no RgbColorModelHex and fails.
        Dim copySourceRch As RgbColorModelHex = copySourceOs.Elements(Of RgbColorModelHex).FirstOrDefault
        Dim answerRch As RgbColorModelHex = answerOs.Elements(Of RgbColorModelHex).FirstOrDefault
        If copySourceRch Is Nothing Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceRch.Val, answerRch.Val, Nothing) Then
            Return False
        End If

        ' Alpha is nested inside the RGB colour, so the colour check must pass before the shadow's
        ' transparency is compared.
        Dim copySourceAlpha As Alpha = copySourceRch.Elements(Of Alpha).FirstOrDefault
        Dim answerAlpha As Alpha = answerRch.Elements(Of Alpha).FirstOrDefault
        If copySourceAlpha Is Nothing Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceAlpha.Val, answerAlpha.Val, Nothing) Then
            Return False
        End If

        Dim copySourceShape3DType As Shape3DType = copySourceSp.Elements(Of Shape3DType).FirstOrDefault
        Dim answerShape3DType As Shape3DType = answerSp.Elements(Of Shape3DType).FirstOrDefault
        If copySourceShape3DType Is Nothing Then
            Return False
        End If
        ' Only the top bevel is compared, and only by height and width; its preset type and any
        ' bottom bevel are not examined.
        Dim copySourceBevelTop As BevelTop = copySourceShape3DType.Elements(Of BevelTop).FirstOrDefault
        Dim answerBevelTop As BevelTop = answerShape3DType.Elements(Of BevelTop).FirstOrDefault

        If copySourceBevelTop Is Nothing Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceBevelTop.Height, answerBevelTop.Height, Nothing) Then
            Return False
        End If
        If Not MyBase.IsSameVal_OpenXmlSimpleType(copySourceBevelTop.Width, answerBevelTop.Width, Nothing) Then
            Return False
        End If
        Return True
    End Function
End Class

' Checks the Quick Access Toolbar customization that Excel keeps in its Excel.officeUI settings
' file rather than in the workbook. The file must mark the print preview control visible and must
' not mark the file print menu control visible. The mistake check fails when the workbook package
' itself holds a toolbar customization part.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_1_3
    Inherits AbstractSpreadsheetVerifier

#Region "定数"

    Private Const IdQPrintPreviewAndPrint As String = "mso:PrintPreviewAndPrint"

    Private Const idQFilePrintMenu As String = "mso:FilePrintMenu"

#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim officeUI = New IO.FileInfo(IO.Path.Combine(FileUtility.GetOfficeUiSettingsDirectory().FullName, "Excel.officeUI"))

        If Not officeUI.Exists Then
            Return False
        End If

        Dim doc = New Xml.XmlDocument()
        ' Clearing the resolver stops the loader from resolving any external DTD or entity
        ' referenced by the file.
        doc.XmlResolver = Nothing
        doc.Load(officeUI.FullName)

        Dim root = doc.DocumentElement

        If (root Is Nothing) Then
            Return False
        End If

        Dim printPreview = False
        For Each node As Xml.XmlElement In root.GetElementsByTagName("mso:control")

            Dim idQ = node.GetAttribute("idQ")

            If idQ = IdQPrintPreviewAndPrint Then
                printPreview = "true".Equals(node.GetAttribute("visible"))

            ElseIf idQ = idQFilePrintMenu Then

                If "true".Equals(node.GetAttribute("visible")) Then
                    Return False
                End If

            End If

        Next

        Return printPreview

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim quickAccessToolbarCustomizationsPart = WorkDocument.Document.QuickAccessToolbarCustomizationsPart

        If Not quickAccessToolbarCustomizationsPart Is Nothing Then
            Return False
        End If

        Return True
    End Function

End Class

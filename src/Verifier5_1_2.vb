' Checks a Quick Access Toolbar customization. The main path reads the Excel.officeUI file from
' the Office UI settings directory and passes only if the control whose idQ is
' mso:FileSaveAsPdfOrXps is marked visible. The mistake path passes only when the work workbook
' carries no embedded toolbar customizations part, so a customization stored inside the file is
' rejected.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports System.Xml
Imports System.IO

Public Class Verifier5_1_2
    Inherits AbstractSpreadsheetVerifier

    Private Const IdQFileSaveAsPdfOrXps As String = "mso:FileSaveAsPdfOrXps"

    Protected Overrides Function VerifyInner() As Boolean

        Dim officeUiFileInfo As FileInfo = New FileInfo(Path.Combine(FileUtility.GetOfficeUiSettingsDirectory.FullName, "Excel.officeUI"))

        If Not officeUiFileInfo.Exists Then
            Return False
        End If

        Dim officeUiDocument As XmlDocument = New XmlDocument()
        ' With no resolver set, the parser does not fetch external DTDs or entities referenced by
        ' the settings file.
        officeUiDocument.XmlResolver = Nothing
        officeUiDocument.Load(officeUiFileInfo.FullName)

        Dim root As XmlElement = officeUiDocument.DocumentElement
        If root Is Nothing Then
            Return False
        End If

        Dim isFileSaveAsPdfOrXpsEnable As Boolean = False

        ' Each matching control overwrites the earlier result, so if the id appears more than
        ' once, the last one decides.
        For Each node As XmlElement In root.GetElementsByTagName("mso:control")
            Dim idQ As String = node.GetAttribute("idQ")
            If idQ <> IdQFileSaveAsPdfOrXps Then
                Continue For
            End If

            ' The comparison is exact and case-sensitive, so a value such as "True" or "1" counts
            ' as not visible.
            isFileSaveAsPdfOrXpsEnable = "true".Equals(node.GetAttribute("visible"))

        Next

        ' Stays False when no control with the target id is present.
        Return isFileSaveAsPdfOrXpsEnable

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim officeUiPart As QuickAccessToolbarCustomizationsPart = WorkDocument.Document.QuickAccessToolbarCustomizationsPart
        If officeUiPart IsNot Nothing Then
            Return False
        End If

        Return True
    End Function

End Class

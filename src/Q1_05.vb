' Grades a macro-recording task by comparing the active document's VBA code with two expected
' recorded macros. Mark gets the code lines through GetMacroCodeList and then makes three checks.
' The line count must equal that of the 49-line answer, every answer line must appear in order
' according to _IsRightWith, and macro recording must have stopped. Each check adds one result to
' tkResult, whose IsRight is returned.
Imports Microsoft.Office.Interop
Public Class Q1_05
    Inherits Q1_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ105")

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim tkResult As clsResult = New clsResult
        logger.Info("QE01")

        Try
            Dim wdDoc As Word.Document = _Word.App.ActiveDocument

            ' A document without VBA components adds no result at all, so the return value is
            ' whatever IsRight reports for an empty clsResult.
            If wdDoc.VBProject.VBComponents.Count > 0 Then
                Dim cmpCodes As List(Of String) = GetMacroCodeList(wdDoc.VBProject.VBComponents)
                ' The expected text of both macros, 49 lines in total; _IsRightWith matches these
                ' lines in this order.
                Dim ansCodes() As String = {
                    "Sub 段組み()",
                    "    If ActiveWindow.View.SplitSpecial <> wdPaneNone Then",
                    "        ActiveWindow.Panes(2).Close",
                    "    End If",
                    "    If ActiveWindow.ActivePane.View.Type <> wdPrintView Then",
                    "        ActiveWindow.ActivePane.View.Type = wdPrintView",
                    "    End If",
                    "    With Selection.PageSetup.TextColumns",
                    "        .SetCount NumColumns:=3",
                    "        .EvenlySpaced = True",
                    "        .LineBetween = False",
                    "        .Width = MillimetersToPoints(73.6)",
                    "        .Spacing = MillimetersToPoints(12.7)",
                    "    End With",
                    "End Sub",
                    "Sub 用紙サイズ設定()",
                    "    Selection.WholeStory",
                    "    With ActiveDocument.Styles(wdStyleNormal).Font",
                    "        If .NameFarEast = .NameAscii Then",
                    "            .NameAscii = """"",
                    "        End If",
                    "        .NameFarEast = """"",
                    "    End With",
                    "    With ActiveDocument.PageSetup",
                    "        .LineNumbering.Active = False",
                    "        .Orientation = wdOrientLandscape",
                    "        .TopMargin = MillimetersToPoints(19)",
                    "        .BottomMargin = MillimetersToPoints(19)",
                    "        .LeftMargin = MillimetersToPoints(25.4)",
                    "        .RightMargin = MillimetersToPoints(25.4)",
                    "        .Gutter = MillimetersToPoints(0)",
                    "        .HeaderDistance = MillimetersToPoints(12.7)",
                    "        .PageWidth = MillimetersToPoints(419.9)",
                    "        .PageHeight = MillimetersToPoints(297)",
                    "        .FirstPageTray = wdPrinterDefaultBin",
                    "        .OtherPagesTray = wdPrinterDefaultBin",
                    "        .OddAndEvenPagesHeaderFooter = False",
                    "        .DifferentFirstPageHeaderFooter = False",
                    "        .VerticalAlignment = wdAlignVerticalTop",
                    "        .SuppressEndnotes = True",
                    "        .MirrorMargins = False",
                    "        .TwoPagesOnOne = False",
                    "        .BookFoldPrinting = False",
                    "        .BookFoldRevPrinting = False",
                    "        .BookFoldPrintingSheets = 1",
                    "        .GutterPos = wdGutterPosLeft",
                    "        .LayoutMode = wdLayoutModeDefault",
                    "    End With",
                    "End Sub"}

                ' ansCodes has 49 lines, so this check and the equality check below together
                ' require exactly 49 code lines. Combined with the in-order match, each captured
                ' line must then match the answer line at the same position.
                tkResult.AddResult(cmpCodes.Count >= 49)

                Dim tkResult2 As clsResult = New clsResult
                tkResult2.AddResult(_IsRightWith(cmpCodes.ToArray, ansCodes))

                tkResult.AddResult(tkResult2.IsRight)

                tkResult.AddResult(cmpCodes.Count = ansCodes.Length)

                '記録中
                tkResult.AddResult(_Word.IsMacroRecording() = False)

                wdDoc.UndoClear()
            End If
        Catch ex As Exception
            logger.Warn("QE03")
            tkResult.AddResult(False)

        End Try
        logger.Info("QE02")
        Return tkResult.IsRight
    End Function

    ''' <summary>
    ''' Walks codeLines once and advances through rightLines each time a line matches the next
    ''' expected one via clsOfficeQuest.CompCode. The expected lines must therefore appear in order,
    ''' but unmatched lines may sit between them. For example, code [A, X, B] checked against [A,
    ''' B]: A advances the index to 1, X is skipped, and B reaches 2, which ends the loop with a
    ''' pass. If codeLines run out first, rightIndex stays short and the result is False.
    ''' </summary>
    Private Function _IsRightWith(codeLines() As String, rightLines() As String) As Boolean
        Dim tkResult As clsResult = New clsResult
        Try
            Dim rightIndex As Integer = 0
            For Each codeLine As String In codeLines
                If clsOfficeQuest.CompCode(codeLine, rightLines(rightIndex)) Then
                    rightIndex += 1
                    If rightIndex >= rightLines.Length Then
                        Exit For
                    End If
                End If
            Next
            tkResult.AddResult(rightIndex >= rightLines.Length)
        Catch ex As Exception
            ' An exception counts as a failure, for example one raised by indexing rightLines(0)
            ' when rightLines is empty and codeLines is not.
            tkResult.AddResult(False)
        End Try
        Return tkResult.IsRight
    End Function
End Class

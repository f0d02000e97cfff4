' Scores a Word quest that requires a recorded macro named 文字書式設定 and character formatting on the
' text カレーベース. Mark first reads word\vbaData.xml from an extracted copy of the active document. It
' then inspects the NewMacros module of the VBA project and checks bold and border on each
' occurrence of カレーベース. Every check is added to a clsResult, whose IsRight gives the verdict.
' _IsCode builds the expected macro text from fixed line blocks, chosen by the recorded code's
' length, and _IsRightWith matches those lines in order against the module's code.
Imports log4net
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic
Imports Microsoft.Office.Interop

''' <summary>
''' Class Q4_02.
''' </summary>
''' <remarks></remarks>
Public Class Q4_02
    Inherits Q4_Pj1Base
    Dim logger As ILog = LogManager.GetLogger("LQ402")

    ''' <summary>
    ''' Mark this instance
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        logger.Info("QE01")
        ' Collects one Boolean per check, so the number of entries varies with how many paragraphs
        ' and characters are inspected.
        Dim result As New clsResult
        Dim resultPath As String = ""
        Try
            With _Word.App.ActiveDocument
                Dim paras As Word.Paragraphs = .Paragraphs
                Dim count As Integer = paras.Count
                Dim xmlDoc As New XmlDocument
                Dim nametable As XmlNameTable = xmlDoc.NameTable
                Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(nametable)
                clsXml.AddNamespace(nsmgr)

                ' A folder named after the document with a __ prefix under the current study
                ' folder. vbaData.xml is read from its word subfolder, so the folder must already
                ' hold the document's extracted package.
                resultPath = IO.Path.Combine(StudyCurrentFolderPath, "__" & .Name)

                clsXml.AddNamespace(nsmgr)
                nsmgr.AddNamespace("wne", "http://schemas.microsoft.com/office/word/2006/wordml")
                xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(resultPath, "word\vbaData.xml")))
                ' Second top-level node of the XML; if it is missing, the property access throws
                ' and the Catch records False. The check passes when its markup contains 文字書式設定
                ' anywhere.
                Dim strxml = xmlDoc.ChildNodes.Item(1).InnerXml
                If strxml.Contains("文字書式設定") = True Then
                    result.AddResult(True)
                Else
                    result.AddResult(False)
                End If

                Dim Istrue = False
                ' VBComponents is 1-based, hence the loop from 1 to Count.
                If (.VBProject.VBComponents.Count > 0) Then
                    Dim codeString As New List(Of String)
                    For i As Integer = 1 To .VBProject.VBComponents.Count
                        With .VBProject.VBComponents.Item(i)
                            ' Only the module named NewMacros is inspected; all other modules are
                            ' ignored.
                            Select Case .CodeModule.Name
                                Case "NewMacros"
                                    codeString = GetMacroCodeList(.CodeModule)
                                    ' The macro is accepted with the Sub line first, or with
                                    ' Option Explicit first and the Sub line second. In the second
                                    ' case _IsCode expects every line one index later. An empty
                                    ' code list throws on codeString(0) and falls to the Catch.
                                    Select Case codeString(0)
                                        Case "Sub 文字書式設定()"
                                            result.AddResult(_IsCode(codeString.Count))
                                            Istrue = True
                                        Case "Option Explicit"
                                            If (codeString(1) = "Sub 文字書式設定()") Then
                                                result.AddResult(_IsCode(codeString.Count, True))
                                                Istrue = True
                                            End If
                                    End Select
                            End Select
                        End With
                    Next
                End If
                ' Records whether the Sub line was found at all, separately from _IsCode's
                ' verdict. A missing macro therefore adds one False here and no _IsCode result.
                result.AddResult(Istrue)
                Istrue = False
                ' Paragraphs are 1-based. A match in the last paragraph always goes to the ElseIf
                ' branch, because paraIndex <> count fails there.
                For paraIndex = 1 To count
                    Dim r = paras.Item(paraIndex).Range.Text
                    ' InStr returns 0 for no match, which converts to False; any match position is
                    ' nonzero and counts as True.
                    If (InStr(r, "カレーベース") AndAlso paraIndex <> count) Then
                        ' Only an occurrence followed by a paragraph containing あいびき肉 must be
                        ' formatted; every other occurrence must stay plain.
                        If (InStr(paras.Item(paraIndex + 1).Range.Text, "あいびき肉") > 0) Then
                            ' InStr and Characters are both 1-based, so the six characters from the
                            ' match start are checked. Example: a match at 3 checks characters 3
                            ' to 8.
                            For k = InStr(r, "カレーベース") - 1 To InStr(r, "カレーベース") + 4
                                ' Two results are added per character, bold and the LineStyle of
                                ' Borders item 1, so the six characters add twelve entries.
                                result.AddResult(.Paragraphs(paraIndex).Range.Characters.Item(k + 1).Font.Bold)
                                result.AddResult(.Paragraphs(paraIndex).Range.Characters.Item(k + 1).Font.Borders.Item(1).LineStyle = 1)
                            Next
                            ' If no paragraph qualifies, this stays False and the check after the
                            ' loop adds a False.
                            Istrue = True
                        End If
                    ElseIf (InStr(r, "カレーベース")) Then
                        For k = InStr(r, "カレーベース") - 1 To InStr(r, "カレーベース") + 4
                            ' The same six characters, here required to be not bold and to have no
                            ' border.
                            result.AddResult(Not paras.Item(paraIndex).Range.Characters.Item(k + 1).Font.Bold)
                            result.AddResult(paras.Item(paraIndex).Range.Characters.Item(k + 1).Font.Borders.Item(1).LineStyle = Word.WdLineStyle.wdLineStyleNone)
                        Next
                    End If
                Next
                result.AddResult(Istrue)
            End With
        Catch ex As Exception
            ' Entries added before the failure stay in result, and this False is appended to them.
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function


    ''' <summary>
    ''' codeLength is the line count Mark read from NewMacros. explicit means the module starts with
    ''' Option Explicit, which moves the whole expected text down one line.
    ''' </summary>
    Private Function _IsCode(codeLength As Integer, Optional ByVal explicit As Boolean = False) As Boolean
        Try
            With _Word.App.ActiveDocument
                ' Reads the code of the NewMacros module, the one Mark matched by name.
                Dim codeString As List(Of String) = GetMacroCodeList(.VBProject.VBComponents.Item("NewMacros").CodeModule)
                Dim lineString As New List(Of String)

                ' Recordings longer than 54 lines, or 55 with Option Explicit, are rejected before
                ' any comparison.
                If codeLength > If(explicit, 55, 54) Then
                    Return False
                End If

                ' A shared header of five lines, six with Option Explicit, that starts every
                ' expected macro.
                If explicit Then lineString.Add("Option Explicit")
                lineString.Add("Sub 文字書式設定()")
                lineString.Add("'")
                lineString.Add("' 文字書式設定 Macro")
                lineString.Add("'")
                lineString.Add("'")

                ' strbold is the one-line toggle form of bold.
                Dim strbold As New List(Of String)
                strbold.Add("    Selection.Font.Bold = wdToggle")

                ' strwith1 sets bold through a full With Selection.Font block of 35 lines.
                Dim strwith1 As New List(Of String)
                strwith1.Add("    With Selection.Font")
                strwith1.Add("        .NameFarEast = ""+本文のフォント - 日本語""")
                strwith1.Add("        .NameAscii = ""+本文のフォント""")
                strwith1.Add("        .NameOther = ""+本文のフォント""")
                strwith1.Add("        .Name = ""+本文のフォント - 日本語""")
                strwith1.Add("        .Size = 10.5")
                strwith1.Add("        .Bold = True")
                strwith1.Add("        .Italic = False")
                strwith1.Add("        .Underline = wdUnderlineNone")
                strwith1.Add("        .UnderlineColor = wdColorAutomatic")
                strwith1.Add("        .StrikeThrough = False")
                strwith1.Add("        .DoubleStrikeThrough = False")
                strwith1.Add("        .Outline = False")
                strwith1.Add("        .Emboss = False")
                strwith1.Add("        .Shadow = False")
                strwith1.Add("        .Hidden = False")
                strwith1.Add("        .SmallCaps = False")
                strwith1.Add("        .AllCaps = False")
                strwith1.Add("        .Color = wdColorAutomatic")
                strwith1.Add("        .Engrave = False")
                strwith1.Add("        .Superscript = False")
                strwith1.Add("        .Subscript = False")
                strwith1.Add("        .Spacing = 0")
                strwith1.Add("        .Scaling = 100")
                strwith1.Add("        .Position = 0")
                strwith1.Add("        .Kerning = 1")
                strwith1.Add("        .Animation = wdAnimationNone")
                strwith1.Add("        .DisableCharacterSpaceGrid = False")
                strwith1.Add("        .EmphasisMark = wdEmphasisMarkNone")
                strwith1.Add("        .Ligatures = wdLigaturesNone")
                strwith1.Add("        .NumberSpacing = wdNumberSpacingDefault")
                strwith1.Add("        .NumberForm = wdNumberFormDefault")
                strwith1.Add("        .StylisticSet = wdStylisticSetDefault")
                strwith1.Add("        .ContextualAlternates = 0")
                strwith1.Add("    End With")

                ' strif is the nine-line toggle form of the border.
                Dim strif As New List(Of String)
                strif.Add("    With Selection.Font.Borders(1)")
                strif.Add("        If .LineStyle = wdLineStyleNone Then")
                strif.Add("            .LineStyle = Options.DefaultBorderLineStyle")
                strif.Add("            .LineWidth = Options.DefaultBorderLineWidth")
                strif.Add("            .Color = Options.DefaultBorderColor")
                strif.Add("        Else")
                strif.Add("            .LineStyle = wdLineStyleNone")
                strif.Add("        End If")
                strif.Add("    End With")

                ' strwith2 sets the border through 13 lines of With blocks, including the Options
                ' border defaults.
                Dim strwith2 As New List(Of String)
                strwith2.Add("    With Selection.Font")
                strwith2.Add("        With .Borders(1)")
                strwith2.Add("            .LineStyle = wdLineStyleSingle")
                strwith2.Add("            .LineWidth = wdLineWidth050pt")
                strwith2.Add("            .Color = wdColorAutomatic")
                strwith2.Add("        End With")
                strwith2.Add("        .Borders.Shadow = False")
                strwith2.Add("    End With")
                strwith2.Add("    With Options")
                strwith2.Add("        .DefaultBorderLineStyle = wdLineStyleSingle")
                strwith2.Add("        .DefaultBorderLineWidth = wdLineWidth050pt")
                strwith2.Add("        .DefaultBorderColor = wdColorAutomatic")
                strwith2.Add("    End With")

                ' exti adds one to both the accepted lengths and the indices read below when
                ' Option Explicit leads.
                Dim exti = 0
                If (explicit) Then
                    exti += 1
                End If

                ' Each accepted length is one pair of blocks plus the header and End Sub.
                ' 5+35+13+1 = 54 for strwith1 with strwith2; 50 for strwith1 with strif; 20 for
                ' strbold with strwith2; 16 for strbold with strif.
                If (codeLength = 54 + exti) Then
                    ' Both blocks of this pair begin with With Selection.Font, so the next line
                    ' decides the order. .NameFarEast means strwith1 came first; With .Borders(1)
                    ' means strwith2 did.
                    If (codeString.Item(6 + exti) = "        .NameFarEast = ""+本文のフォント - 日本語""") Then
                        For i = 0 To strwith1.Count - 1
                            lineString.Add(strwith1.Item(i))
                        Next
                        For i = 0 To strwith2.Count - 1
                            lineString.Add(strwith2.Item(i))
                        Next
                        lineString.Add("End Sub")
                    ElseIf (codeString.Item(6 + exti) = "        With .Borders(1)") Then
                        For i = 0 To strwith2.Count - 1
                            lineString.Add(strwith2.Item(i))
                        Next
                        For i = 0 To strwith1.Count - 1
                            lineString.Add(strwith1.Item(i))
                        Next
                        lineString.Add("End Sub")
                    End If
                ElseIf (codeLength = 50 + exti) Then
                    ' Index 5 is the first line after the header. With Selection.Font means
                    ' strwith1 first; With Selection.Font.Borders(1) means strif first.
                    If (codeString.Item(5 + exti) = "    With Selection.Font") Then
                        For i = 0 To strwith1.Count - 1
                            lineString.Add(strwith1.Item(i))
                        Next
                        For i = 0 To strif.Count - 1
                            lineString.Add(strif.Item(i))
                        Next
                        lineString.Add("End Sub")
                    ElseIf (codeString.Item(5 + exti) = "    With Selection.Font.Borders(1)") Then
                        For i = 0 To strif.Count - 1
                            lineString.Add(strif.Item(i))
                        Next
                        For i = 0 To strwith1.Count - 1
                            lineString.Add(strwith1.Item(i))
                        Next
                        lineString.Add("End Sub")
                    End If
                ElseIf (codeLength = 20 + exti) Then
                    ' The toggle line first means strbold came first; With Selection.Font first
                    ' means strwith2 came first.
                    If (codeString.Item(5 + exti) = "    Selection.Font.Bold = wdToggle") Then
                        For i = 0 To strbold.Count - 1
                            lineString.Add(strbold.Item(i))
                        Next
                        For i = 0 To strwith2.Count - 1
                            lineString.Add(strwith2.Item(i))
                        Next
                        lineString.Add("End Sub")
                    ElseIf (codeString.Item(5 + exti) = "    With Selection.Font") Then
                        For i = 0 To strwith2.Count - 1
                            lineString.Add(strwith2.Item(i))
                        Next
                        For i = 0 To strbold.Count - 1
                            lineString.Add(strbold.Item(i))
                        Next
                        lineString.Add("End Sub")
                    End If
                ElseIf (codeLength = 16 + exti) Then
                    ' The toggle line first selects strbold then strif; With
                    ' Selection.Font.Borders(1) first selects the reverse order.
                    If (codeString.Item(5 + exti) = "    Selection.Font.Bold = wdToggle") Then
                        For i = 0 To strbold.Count - 1
                            lineString.Add(strbold.Item(i))
                        Next
                        For i = 0 To strif.Count - 1
                            lineString.Add(strif.Item(i))
                        Next
                        lineString.Add("End Sub")
                    ElseIf (codeString.Item(5 + exti) = "    With Selection.Font.Borders(1)") Then
                        For i = 0 To strif.Count - 1
                            lineString.Add(strif.Item(i))
                        Next
                        For i = 0 To strbold.Count - 1
                            lineString.Add(strbold.Item(i))
                        Next
                        lineString.Add("End Sub")
                    End If
                Else
                    ' Any other length fails without comparing code.
                    Return False
                End If
                Return _IsRightWith(codeString, lineString)
            End With


        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when every expected line is found in codeLines in the same order, with
    ''' CompCode deciding each comparison.
    ''' </summary>
    Private Function _IsRightWith(codeLines As List(Of String), rightLines As List(Of String)) As Boolean
        Try
            'Find the Sub.
            If codeLines.Count < rightLines.Count Then Return False
            Dim compCount As Integer = 0
            ' pos is the index of the last matched code line, and each expected line is searched
            ' from the next index on. Example: expected A, B against code A, X, B. A matches at 0;
            ' B is searched from 1, skips X and matches at 2, giving compCount 2 and True.
            Dim pos As Integer = -1
            For i = 0 To rightLines.Count - 1
                ' An expected line that is not found still moves the search start forward by one
                ' for the next expected line.
                pos += 1
                For j As Integer = pos To codeLines.Count - 1
                    If CompCode(rightLines(i), codeLines(j)) Then
                        compCount += 1
                        pos = j
                        Exit For
                    End If
                Next
                ' Once the search start passes the end of the code, no remaining expected line can
                ' match, so compCount stays short and the result is False.
                If pos >= codeLines.Count Then Exit For

            Next
            Return rightLines.Count = compCount

        Catch ex As Exception
            ' Any exception, such as one from CompCode, reports no match.
            Return False
        End Try

    End Function

End Class

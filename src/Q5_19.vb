' Checks a VBA exercise in which the macro フォント must set Selection's font name and size. Mark
' first loads word\vbaData.xml from the folder named "__" plus the document name, adding False if
' that fails. It then takes macro lines from the document's VB project, or from the Normal
' template when the document yields seven lines or fewer. Those lines must match the eight
' expected lines in order and in count, and macro recording must be off.
Imports log4net
Imports Microsoft.Office.Interop
Imports Microsoft.Vbe.Interop

''' <summary>
''' プロジェクト「regi_q5-19.docm」のマクロとして登録してください。
''' フォントというマクロを作成。フォントサイズは24ポイント、フォントは「メイリオ」に設定するマクロを作成してください。
''' ::フォントはマクロのオブジェクト　Selection のプロパティ「Font」にアクセスし、そのメンバーの Name が _
'''   それに該当している。
''' ::フォントサイズは Selection のプロパティ「Font」の「Size」メンバーを設定すれば良い。
''' </summary>
''' <remarks></remarks>
'''<fileComp file="regi_q5-19.docm" type="macro" module="Module1.bas" proc="フォント" code="Sub フォント()
'''  Selection.Font.Name = &quot;メイリオ&quot;
'''  Selection.Font.Size = 24
'''End Sub"/>
Public Class Q5_19
    Inherits Q5_Pj6Base
    Dim logger As ILog = LogManager.GetLogger("LQ519")
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        Dim outDir As String = ""
        logger.Info("QE01")

        Try
            Dim xdoc As New Xml.XmlDocument()
            Dim frm As fomExam = My.Forms.fomExam

            outDir = IO.Path.Combine(StudyCurrentFolderPath, "__" & _Word.App.ActiveDocument.Name)
            If outDir.Length <= 0 Then Return False
            xdoc.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(outDir, "word\vbaData.xml")))

        Catch ex As Exception
            ret.AddResult(False)
        End Try


        Try
            Dim d As Word.Document = _Word.App.ActiveDocument

            If d.VBProject.VBComponents.Count > 0 Then
                Dim macroCodeLines As List(Of String) = GetMacroCodeList(d.VBProject.VBComponents)
                ' With seven lines or fewer in the document, the Normal template's macros are
                ' checked instead, which covers a macro stored there.
                If macroCodeLines.Count <= 7 Then
                    macroCodeLines = GetMacroCodeList(_Word.App.NormalTemplate.VBProject.VBComponents)
                End If
                ret.AddResult(macroCodeLines.Count > 7)

                Dim rightLines As String()
                rightLines = {"Sub フォント()", "'", "' フォント Macro", "'", "'", "    Selection.Font.Name = ""メイリオ""", "    Selection.Font.Size = 24", "End Sub"}
                Dim ret1 As New clsResult()
                ret1.AddResult(_IsRightWith(macroCodeLines.ToArray, rightLines))
                ret.AddResult(ret1.IsRight)

                ' _IsRightWith skips extra lines between matches, so this count check is what
                ' rejects them; nine returned lines fail even if all eight expected lines appear
                ' in order.
                ret.AddResult(macroCodeLines.Count = rightLines.Length)

                ret.AddResult(_Word.IsMacroRecording() = False)

                d.UndoClear()

            End If
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try
        logger.Info("QE02")
        Return ret.IsRight
    End Function
    ''' <summary>
    ''' Walks codeLines once with a pointer ct into rightLines and advances only when a line matches
    ''' the next expected line under CompCode. It succeeds once every expected line has been met in
    ''' order; if codeLines runs out first, ct stays short and the result is False.
    ''' </summary>
    Private Function _IsRightWith(codeLines As String(), rightLines As String()) As Boolean
        Dim ret As New clsResult()
        Try
            Dim ct As Integer = 0
            For Each s In codeLines
                If clsOfficeQuest.CompCode(s, rightLines(ct)) Then
                    ct += 1
                    If ct >= rightLines.Length Then Exit For
                End If
            Next
            ret.AddResult(ct >= rightLines.Length)

        Catch ex As Exception
            ret.AddResult(False)
        End Try
        Return ret.IsRight
    End Function
End Class

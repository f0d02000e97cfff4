Imports Microsoft.Office.Interop
Imports System.Windows
Imports System.Threading
Imports System.IO
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports Microsoft.Office.Core

Public Class Q3_01
    Inherits Q3_Pj1Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ301") 'ロガーの取得
    ''' <summary>
    ''' Study folder on the desktop from which 会社情報.docx, the 3-02 template copy and the saved
    ''' option value are read or deleted.
    ''' </summary>
    Private path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' History backup folder where copies made while the exam is still running are kept for later
    ''' passes.
    ''' </summary>
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' Result folder that receives the saved answer and whose 3-02 folders are removed once the
    ''' exam has ended.
    ''' </summary>
    Private resultPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' Does nothing unless isTask is True. The body sits in a Try with an empty Catch, so any
    ''' exception skips the remaining steps, including the template and registry restore, without
    ''' being reported.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Try

            If isTask = True Then
                Dim examFomExam = fomExam

                'Word文章が修正されている場合は設問１で修正前のファイルをバックアップ、設問５で結果ファイルにもどす
                Dim strWord As String = System.IO.Path.Combine(path, "会社情報.docx")
                Dim strWordHistory As String = System.IO.Path.Combine(strHistoryFolderPath, "会社情報.docx")
                Dim strWordResult As String = System.IO.Path.Combine(resultPath, "会社情報.docx")
                ' While the exam is still running, the linked document in the study folder is
                ' moved into the history backup; after the exam, the link in the active document
                ' is repointed to the Result copy instead.
                If examFomExam.ExamEnd = False Then
                    '設問1
                    If System.IO.File.Exists(strWord) = True Then
                        ' Office is closed without saving so the document file is released, and
                        ' the two-second pause gives it time before the copy and delete.
                        _App.CloseOffice(False)
                        '待ち時間
                        System.Threading.Thread.Sleep(2000)
                        CopyFile(strWord, strWordHistory)
                        DeleteFile(strWord, 0)
                    End If
                Else
                    '設問5       
                    '文書入れ替え
                    Dim doc As Word.Document = _Word.App.ActiveDocument()
                    Dim shapeCount As Integer = doc.InlineShapes.Count
                    ' Inline shapes form a 1-based collection whose count is read once. The first
                    ' shape linked to 会社情報.docx is repointed and saved, then Exit For stops the
                    ' loop, so at most one shape is changed and the answer is saved at most once.
                    ' If no shape matches, nothing is saved.
                    For ix = 1 To shapeCount
                        ' Both Nothing checks guard the string comparison for shapes that have no
                        ' link format or no source name.
                        If IsNothing(doc.InlineShapes(ix).LinkFormat) = False Then
                            If IsNothing(doc.InlineShapes(ix).LinkFormat.SourceName) = False Then
                                ' SourceName holds only the file name, so this matches the link
                                ' wherever it pointed before. Assigning SourceFullName sets the
                                ' full path into the Result folder, and Update refreshes the
                                ' linked content.
                                If doc.InlineShapes(ix).LinkFormat.SourceName = "会社情報.docx" Then
                                    doc.InlineShapes(ix).LinkFormat.SourceFullName = System.IO.Path.Combine(resultPath, "会社情報.docx")
                                    doc.InlineShapes(ix).LinkFormat.Update()

                                    Dim saveFileName As String = "mogi3-project1.docx"
                                    ' In random order, the answer is saved under a name prefixed
                                    ' with ProjectIndex; for example, index 3 gives
                                    ' 3_mogi3-project1.docx. Any unprefixed file of the same name
                                    ' in Result is then deleted, so only the prefixed answer
                                    ' remains.
                                    If _ExamQuest.IsRandom = False Then
                                        _App.SaveFile(saveFileName, System.IO.Path.Combine(resultPath, saveFileName))
                                    Else
                                        Dim saveFile As String = System.IO.Path.Combine(resultPath, _ExamQuest.ProjectIndex & "_" & saveFileName)
                                        _App.SaveFile(saveFileName, saveFile)
                                        If System.IO.File.Exists(System.IO.Path.Combine(resultPath, saveFileName)) = True Then
                                            DeleteFile(System.IO.Path.Combine(resultPath, saveFileName), 0)
                                        End If
                                    End If

                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    _App.CloseOffice(False)
                End If

                ' Reached in both branches, so Office is always closed before Normal.dotm is
                ' copied or overwritten.
                _App.CloseOffice(False)
                'ここで問題3-02と3-02_Answer問題を削除、3-02をコピー
                Dim strBotDotm As String = clsMos.GetTemplatesNormalFilePath(IsStoreOffice)
                Dim resultDir3_02 As String = System.IO.Path.Combine(resultPath, "3-02")
                Dim resultDirAns3_02 As String = System.IO.Path.Combine(resultPath, "3-02_Answer")
                Dim strHistoryDir3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02")
                Dim strHistoryDirAns3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02_Answer")
                Dim strDotmSrc As String = ""
                ' While the exam runs, the user's current Normal.dotm is copied into the history
                ' 3-02_Answer folder; AfterClose deletes this copy again.
                If examFomExam.ExamEnd = False Then
                    If System.IO.File.Exists(strBotDotm) = True Then
                        CopyFile(strBotDotm, System.IO.Path.Combine(strHistoryDirAns3_02, "Normal.dotm"))
                    End If
                End If
                ' The replacement template comes from the history 3-02 folder while the exam runs
                ' and from the study folder's 3-02 copy after it ends. If that file does not
                ' exist, the user template is left unchanged.
                If examFomExam.ExamEnd = False Then
                    strDotmSrc = System.IO.Path.Combine(strHistoryDir3_02, "Normal.dotm") 'ファイルが存在しないケースも把握
                Else
                    strDotmSrc = System.IO.Path.Combine(path, "3-02\Normal.dotm")
                End If
                If System.IO.File.Exists(strDotmSrc) = True Then
                    CopyFile(strDotmSrc, strBotDotm)
                End If
                ' After the exam ends, the 3-02 and 3-02_Answer folders are removed recursively
                ' from both the history and Result folders.
                If examFomExam.ExamEnd = True Then
                    If System.IO.Directory.Exists(strHistoryDir3_02) = True Then
                        Directory.Delete(strHistoryDir3_02, True)
                    End If
                    If System.IO.Directory.Exists(strHistoryDirAns3_02) = True Then
                        Directory.Delete(strHistoryDirAns3_02, True)
                    End If
                    If System.IO.Directory.Exists(resultDir3_02) = True Then
                        Directory.Delete(resultDir3_02, True)
                    End If
                    If System.IO.Directory.Exists(resultDirAns3_02) = True Then
                        Directory.Delete(resultDirAns3_02, True)
                    End If
                End If

                'ファイルでバックアップしたレジストリをもとに戻す
                Dim strRegistryFile As String = "user_regiq3-1moto_DontUpdateLinks.txt"
                ' The saved DontUpdateLinks value is read from the history folder during the exam
                ' and from the study folder afterwards. If the file is absent, the option is not
                ' touched.
                Dim strRegistryFilePath As String = ""
                If examFomExam.ExamEnd = False Then
                    strRegistryFilePath = System.IO.Path.Combine(strHistoryFolderPath, strRegistryFile)
                Else
                    strRegistryFilePath = System.IO.Path.Combine(path, strRegistryFile)
                End If
                If System.IO.File.Exists(strRegistryFilePath) = True Then
                    ' The whole file is read as Shift-JIS text and passed as the value to write as
                    ' a DWord under the Office options key, so the file is expected to hold only
                    ' that value.
                    Dim sr As New System.IO.StreamReader(strRegistryFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                    Dim strRegistryValue As String = sr.ReadToEnd()
                    sr.Close()
                    clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", strRegistryValue, RegistryValueKind.DWord)

                End If
                ' After the exam, the copy of the value file in Result is deleted as well.
                If examFomExam.ExamEnd = True Then
                    If System.IO.File.Exists(System.IO.Path.Combine(resultPath, strRegistryFile)) = True Then
                        DeleteFile(System.IO.Path.Combine(resultPath, strRegistryFile), 0)
                    End If
                End If


            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Base close handling runs first. The empty Catch swallows errors, so a failed step silently
    ''' skips the rest.
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
            ' Runs outside review, in project review mode, or when question 2 is reviewed. The
            ' 3-02_Answer backup is deleted when present. A history 3-02 template then replaces
            ' the user's Normal.dotm; without one, the user's template is simply deleted.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                Dim strBotDotm As String = clsMos.GetTemplatesNormalFilePath(IsStoreOffice)
                Dim Path3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02")
                Dim PathAns3_02 As String = System.IO.Path.Combine(strHistoryFolderPath, "3-02_Answer")
                'dotmのバックアップは3-02_Answerにある
                If System.IO.File.Exists(System.IO.Path.Combine(PathAns3_02, "Normal.dotm")) = True Then
                    DeleteFile(System.IO.Path.Combine(PathAns3_02, "Normal.dotm"), 0)
                End If
                If System.IO.File.Exists(System.IO.Path.Combine(Path3_02, "Normal.dotm")) = True Then
                    System.IO.File.Delete(strBotDotm)
                    CopyFile(System.IO.Path.Combine(Path3_02, "Normal.dotm"), strBotDotm)
                Else
                    '3-02からは消した、3-02_Answerのコピーファイルは残している
                    System.IO.File.Delete(strBotDotm)
                End If
            End If
            ' Runs outside review, in project review mode, or when question 5 is reviewed. It
            ' deletes both the study-folder 会社情報.docx and its history backup, pausing two seconds
            ' before each delete.
            If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 5 Then
                '3-01でコピーした文書のケースを吸収(テストモードでないので力づく)
                Dim strWord As String = System.IO.Path.Combine(path, "会社情報.docx")
                Dim strWordHistory As String = System.IO.Path.Combine(strHistoryFolderPath, "会社情報.docx")
                Dim strWordResult As String = System.IO.Path.Combine(resultPath, "会社情報.docx")
                If System.IO.File.Exists(strWord) = True Then
                    '待ち時間
                    System.Threading.Thread.Sleep(2000)
                    DeleteFile(strWord, 0)
                End If

                'バックアップしたものは当然消す
                If System.IO.File.Exists(strWordHistory) = True Then
                    '待ち時間
                    System.Threading.Thread.Sleep(2000)
                    DeleteFile(strWordHistory, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records one result: the active document passes only if captions A to E are found in that
    ''' order.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult
        logger.Info("QE01") '採点開始
        Try

            Dim xmlDoc As New System.Xml.XmlDocument()
            Dim xmlNamespaceManager As System.Xml.XmlNamespaceManager
            Dim xmlNameTable As System.Xml.XmlNameTable
            xmlNameTable = xmlDoc.NameTable
            xmlNamespaceManager = New System.Xml.XmlNamespaceManager(xmlNameTable)

            '必要な名前空間を追加
            clsXml.AddNamespace(xmlNamespaceManager)

            Dim doc As Word.Document = _Word.App.ActiveDocument
            ' The document's whole WordOpenXML is parsed, and the loop below visits every w:t text
            ' node in document order.
            xmlDoc.LoadXml(doc.WordOpenXML)

            Dim oWNodes As System.Xml.XmlNodeList

            'キャプションを読み込む
            oWNodes = xmlDoc.SelectNodes("//w:t", xmlNamespaceManager)

            Dim capflg1 As Integer = 0
            Dim capflg2 As Integer = 0
            Dim capflg3 As Integer = 0
            Dim capflg4 As Integer = 0
            Dim capflg5 As Integer = 0
            For Each wNode As System.Xml.XmlNode In oWNodes
                ' The text two levels above a text node, normally the whole paragraph holding its
                ' run, is compared, so each caption is matched as one string. A caption built with
                ' a SEQ field includes the field code, giving 図  SEQ 図 \* ALPHABETIC A followed by
                ' the name. The shorter forms accept the same caption without the field code, and
                ' each name is accepted in full-width or half-width katakana.
                Dim s As String = wNode.ParentNode.ParentNode.InnerText

                If s = "図  SEQ 図 \* ALPHABETIC Aスカーレットタワー青島" OrElse
                    s = "図  SEQ 図 \* ALPHABETIC Aｽｶｰﾚｯﾄﾀﾜｰ青島" OrElse
                    s = "図 Aスカーレットタワー青島" OrElse
                    s = "図 Aｽｶｰﾚｯﾄﾀﾜｰ青島" Then
                    capflg1 = 1
                End If

                ' A flag can only be set once all earlier flags are set, so order matters. If
                ' caption B appears only before caption A, capflg2 stays 0 and the task fails.
                ' Several text nodes in one paragraph yield the same string, which is harmless
                ' because a flag is only ever set to 1.
                If capflg1 = 1 Then
                    If s = "図  SEQ 図 \* ALPHABETIC Bサイレンス中原" OrElse
                        s = "図  SEQ 図 \* ALPHABETIC Bｻｲﾚﾝｽ中原" OrElse
                        s = "図 Bサイレンス中原" OrElse
                        s = "図 Bｻｲﾚﾝｽ中原" Then
                        capflg2 = 1
                    End If
                End If

                If capflg1 = 1 AndAlso capflg2 = 1 Then
                    If s = "図  SEQ 図 \* ALPHABETIC Cタキオン南幸町" OrElse
                        s = "図  SEQ 図 \* ALPHABETIC Cﾀｷｵﾝ南幸町" OrElse
                        s = "図 Cタキオン南幸町" OrElse
                        s = "図 Cﾀｷｵﾝ南幸町" Then
                        capflg3 = 1
                    End If
                End If

                If capflg1 = 1 AndAlso capflg2 = 1 AndAlso capflg3 = 1 Then
                    If s = "図  SEQ 図 \* ALPHABETIC DクエストKOSUGI" OrElse
                        s = "図  SEQ 図 \* ALPHABETIC DｸｴｽﾄKOSUGI" OrElse
                        s = "図 DクエストKOSUGI" OrElse
                        s = "図 DｸｴｽﾄKOSUGI" Then
                        capflg4 = 1
                    End If
                End If

                If capflg1 = 1 AndAlso capflg2 = 1 AndAlso capflg3 = 1 AndAlso capflg4 = 1 Then
                    If s = "図  SEQ 図 \* ALPHABETIC Eドゥラメンテ元住吉" OrElse
                        s = "図  SEQ 図 \* ALPHABETIC Eﾄﾞｩﾗﾒﾝﾃ元住吉" OrElse
                        s = "図 Eドゥラメンテ元住吉" OrElse
                        s = "図 Eﾄﾞｩﾗﾒﾝﾃ元住吉" Then
                        capflg5 = 1
                    End If
                End If
                ' Stops scanning once all five captions have been found.
                If capflg1 = 1 AndAlso capflg2 = 1 AndAlso capflg3 = 1 AndAlso capflg4 = 1 AndAlso capflg5 = 1 Then
                    Exit For
                End If

            Next


            clsResult.AddResult(capflg1 = 1 AndAlso capflg2 = 1 AndAlso capflg3 = 1 AndAlso capflg4 = 1 AndAlso capflg5 = 1)

            ' Clears the active document's undo history after reading it.
            doc.UndoClear()

        Catch ex As Exception
            ' Any exception records a failed result instead of propagating.
            logger.Warn("QE03") '想定外のエラー
            clsResult.AddResult(False)
        End Try
        logger.Info("QE02") '採点終了

        Return clsResult.IsRight

    End Function

End Class

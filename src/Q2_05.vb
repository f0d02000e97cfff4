' Saves, restores, cleans up and grades the mail-merge state for question 2-06 over a Word
' project's lifecycle. AfterProject writes two shift_jis text files, one line per value: the data
' source path then its SQL query, and the active record then the field-code view flag.
' BeforeProject reads the same pair back to reopen the merge and restore the view, so the two
' methods must agree on that line order. AfterProject also backs up, or removes, the recipient
' list and copies the answered document to Result, and AfterClose deletes what remains. Mark
' grades the saved document XML for a Spanish-tagged title.
Imports System.IO
Imports Ionic.Zip
Imports System.IO.Path
Imports log4net

Public Class Q2_05
    Inherits Q2_Pj2Base

    Private logger As ILog = LogManager.GetLogger("LQ205")

    ''' <summary>
    ''' This is the study folder where the recipient list lives. AfterClose deletes the list from
    ''' here.
    ''' </summary>
    Private path As String = Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Private strHistoryFolderPath As String = Combine(clsMosBase.GetHistoyFolderPath, "backup")
    ''' <summary>
    ''' This is the Result folder. BeforeProject redirects a saved study-folder list path here, and
    ''' AfterProject copies the answered document here.
    ''' </summary>
    Private resultFolderPath As String = Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' This file holds the data source path on its first line and the SQL query on its second.
    ''' </summary>
    Private dataSourceName As String = "regiq2-2-6.txt"
    ''' <summary>
    ''' This file holds the active record on its first line and the field-code view value on its
    ''' second.
    ''' </summary>
    Private dataSettingSourceName As String = "user-regiq2-2-6.txt"

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        Try
            Dim fom As fomExam = fomExam

            ' AfterProject writes the two files into this backup folder while the exam is still
            ' running.
            Dim question As String = Combine(clsMosBase.GetHistoyFolderPath, "backup", "2-06")

            Dim dataSourceFilePath As String = ""
            Dim dataSettingFilePath As String = ""

            With _Word.App.ActiveDocument
                'dataSourceの情報が記録されている場合、先に読み込んでおく
                '次の日以降、印刷プレビューを正常に動作させるため
                With .MailMerge

                    ' For a task the base setup still runs, but no merge state is restored.
                    If isTask Then
                        Exit Sub
                    End If

                    ' During the exam the files are read from the history backup. After the exam
                    ' they are read from the study folder's "2-06" subfolder.
                    If Not fom.ExamEnd Then
                        dataSourceFilePath = Combine(question, dataSourceName)
                        dataSettingFilePath = Combine(question, dataSettingSourceName)
                    Else
                        dataSourceFilePath = Combine(path, "2-06", dataSourceName)
                        dataSettingFilePath = Combine(path, "2-06", dataSettingSourceName)
                    End If

                    If File.Exists(dataSourceFilePath) Then
                        Dim dataSource As String = ""
                        Dim sql As String = ""
                        Using reader As StreamReader = New StreamReader(dataSourceFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                            dataSource = reader.ReadLine
                            sql = reader.ReadLine
                            reader.Close()
                        End Using
                        ' Only an exact match is rewritten. For example, "<study>\送付先リスト.xlsx"
                        ' becomes "<Result>\送付先リスト.xlsx", so the merge points at the list under
                        ' Result.
                        If dataSource = Combine(path, "送付先リスト.xlsx") Then
                            dataSource = dataSource.Replace(path, resultFolderPath)
                        End If
                        ' A saved source is reopened only after the exam ends and outside review.
                        ' During the exam an existing file leads to no OpenDataSource call, and
                        ' only the settings below are restored.
                        If Not String.IsNullOrEmpty(dataSource) AndAlso File.Exists(dataSource) AndAlso
                                    Not String.IsNullOrEmpty(sql) AndAlso fom.ExamEnd AndAlso
                            Not _IsReview Then

                            ' The query goes in the SQLStatement position. Saving keeps the
                            ' reopened link in the document.
                            .OpenDataSource(dataSource, , , , , , , , , , , , sql)
                            _Word.App.ActiveDocument.Save()
                        End If

                    Else

                        ' With no saved file, the merge is attached to the default list in the
                        ' current folder, reading the whole "リスト" sheet.
                        .OpenDataSource(Combine(StudyCurrentFolderPath, "送付先リスト.xlsx"), SQLStatement:="SELECT * FROM [リスト$]")

                    End If

                    If File.Exists(dataSettingFilePath) Then
                        Dim dataSourceActiveRecord As String = ""
                        Dim mergeFieldCodes As String = ""
                        Using reader As StreamReader = New StreamReader(dataSettingFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                            dataSourceActiveRecord = reader.ReadLine
                            mergeFieldCodes = reader.ReadLine
                            reader.Close()
                        End Using
                        If Not String.IsNullOrEmpty(dataSourceActiveRecord) Then
                            ' The line is converted implicitly. A non-numeric value throws, and
                            ' the outer Catch then logs it and skips the rest of the restore.
                            .DataSource.ActiveRecord = dataSourceActiveRecord
                        End If

                        If Not String.IsNullOrEmpty(mergeFieldCodes) Then
                            ' This string is also converted implicitly, with the same failure path
                            ' as the active record.
                            .ViewMailMergeFieldCodes = mergeFieldCodes
                        End If

                    End If

                End With
            End With

        Catch ex As Exception
            ' Failures are only logged, so the project still opens with whatever merge state was
            ' set before the error.
            logger.Error(ex.ToString)
        End Try

    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)

        Dim studyfolderpath As String = Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

        Dim resourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(2)
        Dim historyFolderPath As String = Combine(clsMosBase.GetHistoyFolderPath, "backup")
        Dim resultFolder As String = Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

        Dim question As String = Combine(historyFolderPath, "2-06")
        Dim question_filse As String = Combine(historyFolderPath, "2-06_files")
        Dim normalFilePath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)

        Dim fom As fomExam = fomExam
        Dim strDataSettingSourceName As String

        strDataSettingSourceName = Combine(question, dataSettingSourceName)

        Dim strDataSourceName As String
        strDataSourceName = Combine(question, dataSourceName)

        ' The es-ES edit-language value is removed here and again in AfterClose.
        clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "es-ES")

        With _Word.App.ActiveDocument.MailMerge
            ' Name is empty when no source is attached. In that case sql stays "" and an empty
            ' path is saved.
            Dim dataSource As String = .DataSource.Name
            Dim sql As String = ""
            If Not isTask AndAlso
                Not String.IsNullOrEmpty(dataSource) Then
                sql = .DataSource.QueryString
            End If


            If Not isTask AndAlso Not fom.ExamEnd Then
                If Not Directory.Exists(question) Then
                    Directory.CreateDirectory(question)
                End If

                ' Both values are written as integers, which BeforeProject converts back
                ' implicitly.
                Dim fActiveRecord As Integer = .DataSource.ActiveRecord
                Dim fViewMailMergeFieldCodes As Integer = .ViewMailMergeFieldCodes
                ' The writer overwrites, so each run keeps only the latest settings.
                Using writer As StreamWriter = New StreamWriter(strDataSettingSourceName, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    writer.WriteLine(fActiveRecord)
                    writer.WriteLine(fViewMailMergeFieldCodes)
                    writer.Close()
                End Using

                Using writer As StreamWriter = New StreamWriter(strDataSourceName, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    writer.WriteLine(dataSource)
                    writer.WriteLine(sql)
                    writer.Close()
                End Using

            End If

            If isTask Then
                Exit Sub
            End If

            ' Office is closed before the list file below is copied and deleted.
            _App.CloseOffice(False)

            '学習用ファイルフォルダからstudyHistoryへファイルコピー
            If Not isTask AndAlso Not fom.ExamEnd Then

                ' クイズのファイルだけ履歴フォルダにバックアップ
                If Directory.Exists(question_filse) Then
                    Directory.Delete(question_filse, True)
                End If

                ' The folder is recreated empty, so it holds only the current list.
                Directory.CreateDirectory(question_filse)
                For Each ph As String In Directory.GetFiles(studyfolderpath)
                    ' The copy happens only when the merge uses the study folder's own list. A
                    ' source anywhere else leaves the backup folder empty.
                    If ph = dataSource AndAlso dataSource = Combine(studyfolderpath, "送付先リスト.xlsx") Then
                        File.Copy(ph, Combine(question_filse, GetFileName(ph)), True)
                    End If
                Next


                ' クイズのファイルだけ学習用フォルダから消す
                For Each ph As String In Directory.GetFiles(studyfolderpath)
                    ' This delete uses the same test as the copy, so only a list that was just
                    ' backed up is removed.
                    If ph = dataSource AndAlso dataSource = Combine(studyfolderpath, "送付先リスト.xlsx") Then
                        File.Delete(ph)
                    End If
                Next

                ' Leaving here means the history deletion and Result copying below run only after
                ' the exam ends.
                Exit Sub
            End If

            '開始時起動時にplanに作成した履歴フォルダを削除する(クイズのファイルだけ)
            If Directory.Exists(question) Then
                ' After the exam the saved text files are no longer needed, so their folder is
                ' removed.
                Directory.Delete(question, True)
            End If

            '解答時コピーを実行
            If Not _IsReview Then
                '解答済結果ファイルをResultフォルダにコピー
                Dim resource As String = Combine(resultFolderPath, "2-06")
                Dim resource_files As String = Combine(resultFolderPath, "2-06_files")

                '復習モードでもプロジェクトから起動された場合のみコピーする
                Dim copytoFilename As String = ""
                If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    copytoFilename = "mogi2-project2.docx"
                Else
                    copytoFilename = "mogi2-06.docx"
                End If
                ' The document is copied only when the merge source is the Result list, which is
                ' the path BeforeProject redirects to.
                If dataSource = Combine(resultFolderPath, "送付先リスト.xlsx") Then
                    If Not _ExamQuest.IsRandom Then
                        clsCommon.CopyFile(Combine(studyfolderpath, copytoFilename), Combine(resultFolderPath, copytoFilename))
                    Else
                        ' In random order the name is prefixed with the project index. For
                        ' example, index 3 gives "3_mogi2-project2.docx".
                        Dim destpath As String = Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & copytoFilename)
                        clsCommon.CopyFile(Combine(studyfolderpath, copytoFilename), destpath)
                    End If
                End If

                'フォルダは削除
                If Directory.Exists(resource) Then
                    ' Subfolders are deleted one at a time with their errors ignored. The
                    ' recursive delete after the loop can still throw.
                    For Each ph As String In Directory.GetDirectories(resource)
                        Try
                            Directory.Delete(ph, True)
                        Catch ex As Exception

                        End Try
                    Next
                    Directory.Delete(resource, True)
                End If

                If Directory.Exists(resource_files) Then
                    For Each ph As String In Directory.GetDirectories(resource_files)
                        Try
                            Directory.Delete(ph, True)
                        Catch ex As Exception

                        End Try
                    Next
                    Directory.Delete(resource_files, True)
                End If
            End If
        End With

    End Sub

    Public Overrides Sub AfterClose()
        'デフォルトにに戻す
        clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "es-ES")

        Dim fom As fomExam = fomExam

        Dim strDataSourceName As String
        ' These are the same history paths AfterProject writes during the exam.
        strDataSourceName = Combine(strHistoryFolderPath, "2-06", dataSourceName)

        Dim studyHistoryQuestion_files As String = Combine(strHistoryFolderPath, "2-06_files")
        Dim strDataSettingSourceName As String
        strDataSettingSourceName = Combine(strHistoryFolderPath, "2-06", dataSettingSourceName)

        Dim resultListPath As String = Combine(path, "送付先リスト.xlsx")

        ' This removes the study-folder list that BeforeProject may have opened, so the next start
        ' sees no list there.
        If File.Exists(resultListPath) Then
            clsCommon.DeleteFile(resultListPath, 0)
        End If

        If File.Exists(strDataSourceName) Then
            clsCommon.DeleteFile(strDataSourceName, 0)
        End If
        If File.Exists(strDataSettingSourceName) Then
            clsCommon.DeleteFile(strDataSettingSourceName, 0)
        End If

        '履歴フォルダフォルダを削除
        If Directory.Exists(studyHistoryQuestion_files) Then
            ' A failed history delete is ignored, so closing still completes.
            Try
                System.IO.Directory.Delete(studyHistoryQuestion_files, True)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' QE01
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function Mark() As Boolean
        ' The first result is the title text and the second is the language tag. Any exception
        ' records a single False instead.
        Dim rInfo As New clsResult
        logger.Info("QE01")

        Dim path As String = ""
        Try
            Dim xDoc As New Xml.XmlDocument
            Dim nt As Xml.XmlNameTable = xDoc.NameTable
            Dim xnm As New Xml.XmlNamespaceManager(nt)

            clsXml.AddNamespace(xnm)
            Dim bCheck As Boolean = False
            With _Word.App.ActiveDocument
                ' The document is read from an unpacked package folder named "__" plus the
                ' document name. Its word\document.xml is loaded.
                path = Combine(StudyCurrentFolderPath, "__" & .Name)

                If path.Length <= 0 Then
                    Return False
                End If

                xDoc.LoadXml(My.Computer.FileSystem.ReadAllText(Combine(path, "word\document.xml")))

                ' All runs are visited in document order, so a title split across runs is rebuilt
                ' from its pieces.
                Dim nodes As Xml.XmlNodeList = xDoc.SelectNodes("//w:document//w:r", xnm)

                Dim body As String = ""

                For Each nd As Xml.XmlNode In nodes
                    ' Runs with no w:t text element are skipped.
                    If Not IsNothing(nd("w:t")) Then
                        If nd("w:t").InnerText = "Boda de otoño" Then
                            ' A matching run with no w:rPr or w:lang throws a
                            ' NullReferenceException, and the Catch records False.
                            If nd("w:rPr")("w:lang").Attributes("w:val").Value = "es-ES" Then
                                body += nd("w:t").InnerText
                                bCheck = True
                            End If
                        ElseIf nd("w:t").InnerText = "Boda de" Then
                            If nd("w:rPr")("w:lang").Attributes("w:val").Value = "es-ES" Then
                                body += nd("w:t").InnerText
                                bCheck = True
                            End If
                        ElseIf nd("w:t").InnerText = "Boda" Then
                            If nd("w:rPr")("w:lang").Attributes("w:val").Value = "es-ES" Then
                                body += nd("w:t").InnerText
                                bCheck = True
                            End If
                        ElseIf nd("w:t").InnerText = "de otoño" Then
                            If nd("w:rPr")("w:lang").Attributes("w:val").Value = "es-ES" Then
                                body += nd("w:t").InnerText
                                bCheck = True
                            End If
                        ElseIf nd("w:t").InnerText = "de" Then
                            If nd("w:rPr")("w:lang").Attributes("w:val").Value = "es-ES" Then
                                body += nd("w:t").InnerText
                                bCheck = True
                            End If
                        ElseIf nd("w:t").InnerText = "otoño" Then
                            If nd("w:rPr")("w:lang").Attributes("w:val").Value = "es-ES" Then
                                body += nd("w:t").InnerText
                                bCheck = True
                            End If
                        End If
                    End If
                Next

                ' Runs "Boda de" and "otoño" give "Boda deotoño", which becomes "Bodadeotoño" once
                ' spaces are removed, and that passes. A title tagged twice appends twice and
                ' fails.
                If body.Replace(" ", "") = "Bodadeotoño" Then
                    rInfo.AddResult(True)
                Else
                    rInfo.AddResult(False)
                End If

                ' bCheck is true if any matching fragment carries es-ES, even when the joined text
                ' fails.
                rInfo.AddResult(bCheck)

                ' The undo history is cleared after grading.
                .UndoClear()
            End With
        Catch ex As Exception
            logger.Warn("QE03")
            ' This False stands in for both checks whenever parsing or a lookup fails.
            rInfo.AddResult(False)
        End Try

        logger.Info("QE02")
        Return rInfo.IsRight
    End Function

End Class

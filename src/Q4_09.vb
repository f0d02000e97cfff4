' Preserves and restores a Word mail-merge setup across task sessions, using two shift_jis text
' files and a copy of the Excel data source. While the exam runs, AfterProject writes the merge
' source name and query, plus the active record and field-code view, into the history 4-09 folder.
' It also moves the study-folder divinglist.xlsx into 4-09_files. BeforeProject reads these files
' back: it reattaches the saved source only at exam end outside review, attaches divinglist.xlsx
' with a default query when no source file exists, and then reapplies the view settings. At exam
' end AfterProject copies the result document to the Result folder, and AfterClose deletes the
' spreadsheet, the state files and 4-09_files.
Imports log4net

Public Class Q4_09
    Inherits Q4_Pj2Base

    Dim logger As ILog = LogManager.GetLogger("LQ409")

    ''' <summary>
    ''' Instance fields are computed when the object is created, so these paths reflect the desktop
    ''' and history folders at that moment.
    ''' </summary>
    Dim path As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

    Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Dim resultFolderPath As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    Dim dataSourceName As String = "regiq4-2-5.txt"
    Dim dataSettingSourceName As String = "user-regiq4-2-5.txt"

    Public Sub New()

    End Sub

    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Call MyBase.BeforeProject(isTask)

        If isTask Then
            Try

                Dim exam As fomExam = My.Forms.fomExam

                Dim tempFolderPath1 As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "4-09")

                Dim dataSourcePath As String = ""
                Dim dataSettingPath = ""

                Dim doc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
                With doc.MailMerge
                    ' During the exam the state files come from the history backup; after it ends
                    ' they are expected in the study folder's 4-09 subfolder.
                    If exam.ExamEnd = False Then
                        dataSourcePath = IO.Path.Combine(tempFolderPath1, dataSourceName)
                        dataSettingPath = IO.Path.Combine(tempFolderPath1, dataSettingSourceName)
                    Else
                        dataSourcePath = IO.Path.Combine(path, "4-09", dataSourceName)
                        dataSettingPath = IO.Path.Combine(path, "4-09", dataSettingSourceName)
                    End If

                    If IO.File.Exists(dataSourcePath) Then
                        Dim filePath As String = ""
                        Dim strSql As String = ""

                        ' A file with fewer than two lines leaves the missing values as Nothing,
                        ' which the IsNullOrEmpty checks below treat as absent.
                        Using reader As IO.StreamReader = New IO.StreamReader(dataSourcePath, System.Text.Encoding.GetEncoding("shift_jis"))
                            filePath = reader.ReadLine()
                            strSql = reader.ReadLine()
                            reader.Close()
                        End Using

                        If String.IsNullOrEmpty(filePath) = False Then
                            ' AfterProject removes the study copy of divinglist.xlsx, so at exam
                            ' end outside review a source recorded there is redirected to the same
                            ' name in the Result folder before its existence is checked.
                            If exam.ExamEnd AndAlso _IsReview = False AndAlso filePath = IO.Path.Combine(path, "divinglist.xlsx") Then
                                filePath = filePath.Replace(path, resultFolderPath)
                            End If
                            If IO.File.Exists(filePath) Then
                                If String.IsNullOrEmpty(strSql) = False Then
                                    ' The saved source is reattached, and the document saved, only
                                    ' at exam end outside review. During the exam, an existing
                                    ' source file means nothing is opened here.
                                    If exam.ExamEnd Then
                                        If _IsReview = False Then
                                            ' The 13th argument of OpenDataSource is the SQL
                                            ' statement; the arguments in between are left at
                                            ' their defaults.
                                            .OpenDataSource(filePath, , , , , , , , , , , , strSql)
                                            doc.Save()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Without a saved source file, the spreadsheet in the current study folder
                        ' is attached and every row of the named worksheet is selected; the $
                        ' suffix addresses a worksheet as a table.
                        Call .OpenDataSource(IO.Path.Combine(StudyCurrentFolderPath, "divinglist.xlsx"), , , , , , , , , , , , "SELECT * FROM [会員リスト$]")
                    End If

                    ' This runs after the data source step, so ActiveRecord applies to whatever
                    ' source is now attached. A non-numeric line makes CInt throw, and the catch
                    ' below only logs it.
                    If IO.File.Exists(dataSettingPath) Then
                        Dim activeRecord As String = ""
                        Dim showCode As String = ""

                        Using reader As IO.StreamReader = New IO.StreamReader(dataSettingPath, System.Text.Encoding.GetEncoding("shift_jis"))
                            activeRecord = reader.ReadLine()
                            showCode = reader.ReadLine()
                            reader.Close()
                        End Using

                        If String.IsNullOrEmpty(activeRecord) = False Then
                            .DataSource.ActiveRecord = CType(CInt(activeRecord), Microsoft.Office.Interop.Word.WdMailMergeActiveRecord)
                        End If

                        If String.IsNullOrEmpty(showCode) = False Then
                            .ViewMailMergeFieldCodes = CInt(showCode)
                        End If
                    End If
                End With

            Catch ex As Exception
                logger.Error(ex.ToString)
            End Try
        End If

    End Sub

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        Dim exam As fomExam = My.Forms.fomExam

        Dim tempFolderPath1 As String = IO.Path.Combine(strHistoryFolderPath, "4-09")
        Dim tempFolderPath2 As String = IO.Path.Combine(strHistoryFolderPath, "4-09_files")

        Dim dataSourcePath = IO.Path.Combine(tempFolderPath1, dataSourceName)
        Dim dataSettingPath = IO.Path.Combine(tempFolderPath1, dataSettingSourceName)

        Dim mergeSourceName As String

        With _Word.App.ActiveDocument
            Dim path1 As String = .FullName

            With .MailMerge
                mergeSourceName = .DataSource.Name
                Dim strSql As String = ""

                ' QueryString is read only when a source is attached; otherwise an empty line is
                ' written for the query.
                If String.IsNullOrEmpty(mergeSourceName) = False Then
                    strSql = .DataSource.QueryString
                End If

                'データソースパスをテキストファイルに入れる
                If exam.ExamEnd = False Then
                    If IO.Directory.Exists(tempFolderPath1) = False Then IO.Directory.CreateDirectory(tempFolderPath1)

                    Dim activeRecord As Integer = .DataSource.ActiveRecord
                    Dim showCode As Integer = .ViewMailMergeFieldCodes

                    ' Passing False for append overwrites any earlier state, so only the latest
                    ' settings are kept.
                    Using writer As IO.StreamWriter = New IO.StreamWriter(dataSettingPath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                        writer.WriteLine(activeRecord)
                        writer.WriteLine(showCode)
                        writer.Close()
                    End Using

                    Using writer As IO.StreamWriter = New IO.StreamWriter(dataSourcePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                        writer.WriteLine(mergeSourceName)
                        writer.WriteLine(strSql)
                        writer.Close()
                    End Using
                End If

            End With

        End With

        ' Office is closed before the study files below are copied and deleted.
        Call _App.CloseOffice(False)

        If isTask Then
            If exam.ExamEnd = False Then
                If IO.Directory.Exists(tempFolderPath2) Then
                    IO.Directory.Delete(tempFolderPath2, True)
                End If

                ' The folder is recreated empty each time, so it holds only the current copy.
                Call IO.Directory.CreateDirectory(tempFolderPath2)

                Dim oldFiles As String() = IO.Directory.GetFiles(path)

                ' The source name must exactly equal the full path returned by GetFiles, and only
                ' divinglist.xlsx in the study folder is handled. Copying finishes over a first
                ' listing before a second listing deletes the file, so it ends up in 4-09_files
                ' and gone from the study folder.
                For Each file As String In oldFiles
                    If file = mergeSourceName Then
                        If mergeSourceName = IO.Path.Combine(path, "divinglist.xlsx") Then
                            Call IO.File.Copy(file, IO.Path.Combine(tempFolderPath2, IO.Path.GetFileName(file)), True)
                        End If
                    End If
                Next

                Dim files As String() = IO.Directory.GetFiles(path)

                For Each file As String In files
                    If file = mergeSourceName Then
                        If mergeSourceName = IO.Path.Combine(path, "divinglist.xlsx") Then
                            Call IO.File.Delete(file)
                        End If
                    End If
                Next
            Else

                If _IsReview = False Then
                    Dim resultTempFolderPath1 As String = IO.Path.Combine(resultFolderPath, "4-09")
                    Dim resultTempFolderPath2 As String = IO.Path.Combine(resultFolderPath, "4-09_files")
                    Dim result4_09FilePath As String = ""

                    If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                        result4_09FilePath = "mogi4-project2.docm"
                    Else
                        result4_09FilePath = "mogi4-09.docm"
                    End If

                    ' The result document is copied only when the merge source is the
                    ' Result-folder spreadsheet, as redirected by BeforeProject. In random mode
                    ' the project index is prefixed to the name; for example, index 3 gives
                    ' 3_mogi4-project2.docm.
                    If mergeSourceName = IO.Path.Combine(resultFolderPath, "divinglist.xlsx") Then
                        If _ExamQuest.IsRandom = False Then
                            clsCommon.CopyFile(IO.Path.Combine(path, result4_09FilePath), IO.Path.Combine(resultFolderPath, result4_09FilePath))
                        Else
                            Dim result4_09RandomFilePath = IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & result4_09FilePath)
                            clsCommon.CopyFile(IO.Path.Combine(path, result4_09FilePath), result4_09RandomFilePath)
                        End If
                    End If

                    ' Subfolders are removed one by one with errors ignored, but the final Delete
                    ' is not wrapped in a Try, so any failure there propagates out of
                    ' AfterProject.
                    If IO.Directory.Exists(resultTempFolderPath1) Then
                        Dim folders = IO.Directory.GetDirectories(resultTempFolderPath1)
                        For Each folderPath As String In folders
                            Try
                                IO.Directory.Delete(folderPath, True)
                            Catch ex As Exception

                            End Try
                        Next
                        IO.Directory.Delete(resultTempFolderPath1, True)
                    End If

                    If IO.Directory.Exists(resultTempFolderPath2) Then
                        Dim folders = IO.Directory.GetDirectories(resultTempFolderPath2)
                        For Each folderPath As String In folders
                            Try
                                IO.Directory.Delete(folderPath, True)
                            Catch ex As Exception

                            End Try
                        Next
                        IO.Directory.Delete(resultTempFolderPath2, True)
                    End If
                End If
            End If

        End If
    End Sub

    Public Overrides Sub AfterClose()

        Dim exam As fomExam = My.Forms.fomExam

        Dim dataSourcePath As String = IO.Path.Combine(strHistoryFolderPath, "4-09", dataSourceName)
        Dim tempFolderPath2 As String = IO.Path.Combine(strHistoryFolderPath, "4-09_files")
        Dim dataSettingPath As String = IO.Path.Combine(strHistoryFolderPath, "4-09", dataSettingSourceName)
        Dim divinglistPath As String = IO.Path.Combine(path, "divinglist.xlsx")

        If _IsReview Then
            If fomExam.ReviewMode = fomExam.ReviewModes.Target Then
                '採点対象の場合
            Else
                'プロジェクトスキル採点の場合
            End If
        End If


        ' Cleanup runs regardless of review mode or exam state, removing the study spreadsheet and
        ' both state files; a failure while deleting 4-09_files is ignored.
        If IO.File.Exists(divinglistPath) Then
            Call clsCommon.DeleteFile(divinglistPath, 0)
        End If

        If IO.File.Exists(dataSourcePath) Then
            Call clsCommon.DeleteFile(dataSourcePath, 0)
        End If

        If IO.File.Exists(dataSettingPath) Then
            Call clsCommon.DeleteFile(dataSettingPath, 0)
        End If

        If IO.Directory.Exists(tempFolderPath2) Then
            Try
                IO.Directory.Delete(tempFolderPath2, True)
            Catch ex As Exception

            End Try

        End If

    End Sub


End Class

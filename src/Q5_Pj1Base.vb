' Prepares the shared files this project's questions need before its document opens, restoring
' each from the previous session's backup when one exists. During the exam the backup folder under
' the history folder is the source; after it, the study folder is. The building-blocks template
' goes to Office's building blocks folder and the theme file to the document themes folder. The
' customer-list workbook and the contents of 5-04_files go into the study folder. Each of these
' steps runs outside review, in project review, or when reviewing the one question that uses it,
' and Office is closed before the theme and workbook steps.
Imports Microsoft.Office.Interop.Word

Public Class Q5_Pj1Base
    Inherits clsWordQuest
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ5P1")
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' Backup folder under the history folder; BeforeOpen creates it during the exam so later steps
    ''' can save into it.
    ''' </summary>
    Private strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' Resource folder holding the original files used when no backup exists.
    ''' </summary>
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(5)
    Private resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    ''' <summary>
    ''' Destination folder for the theme file.
    ''' </summary>
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)

    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

            Dim objEx As fomExam = fomExam
            'デスクトップ＞前回までの履歴用フォルダ が存在しない場合

            If Not objEx.ExamEnd Then
                ' Created only during the exam; after the exam the backup is only read from.
                If Not IO.Directory.Exists(strHistoryFolderPath) Then
                    IO.Directory.CreateDirectory(strHistoryFolderPath)
                End If
            End If

            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                'Building Blocks　Fudousan.dotx　ファイルのコピー
                Dim strTemplateFileName As String = "Building Blocks Fudousan.dotx"
                Dim strBuildingDest As String = IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), strTemplateFileName)
                Dim strFromFilePath As String = ""
                Dim strBuildingOrg As String = IO.Path.Combine(resoucesPath, strTemplateFileName)

                ' During the exam the examinee's saved template comes from the backup; after it,
                ' from the study folder.
                If Not objEx.ExamEnd Then
                    strFromFilePath = IO.Path.Combine(strHistoryFolderPath, strTemplateFileName) 'デスクトップ＞前回までの履歴保存用資料 
                Else
                    strFromFilePath = IO.Path.Combine(path, strTemplateFileName)
                End If

                ' A saved template always replaces the installed one; the original from the
                ' resources is used only when neither a saved copy nor an installed copy exists,
                ' so an installed template is never reset to the original.
                If IO.File.Exists(strFromFilePath) Then
                    'ビルディングブロックへコピーする
                    clsCommon.CopyFile(strFromFilePath, strBuildingDest)

                    System.Threading.Thread.Sleep(2000)

                ElseIf Not IO.File.Exists(strBuildingDest) Then
                    clsCommon.CopyFile(strBuildingOrg, strBuildingDest)
                    '新規のとき

                    System.Threading.Thread.Sleep(2000)

                End If
            End If
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 3 Then
                'テーマファイル
                'アプリケーションを閉じる
                Dim strTema As String = "案内状.thmx"
                Dim strTemaBase As String = IO.Path.Combine(docThemePath, strTema)
                Dim strTemaPath As String = ""

                _App.CloseOffice(False)

                If Not objEx.ExamEnd Then
                    strTemaPath = IO.Path.Combine(strHistoryFolderPath, strTema)  '履歴フォルダ
                Else
                    strTemaPath = IO.Path.Combine(path, strTema)  '試験データフォルダ
                End If

                ' The theme is replaced only when a saved copy exists; otherwise the installed
                ' theme is left as is.
                If IO.File.Exists(strTemaPath) Then
                    clsCommon.CopyFile(strTemaPath, strTemaBase)
                End If
            End If
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 4 Then
                Dim strName As String = "顧客名簿.xlsx"
                Dim strFromData = IO.Path.Combine(path, strName)
                Dim strOriData = IO.Path.Combine(resoucesPath, strName) '原本フォルダ
                Dim strHistoryData = IO.Path.Combine(strHistoryFolderPath, strName) '履歴フォルダ

                Dim strDataChartFolder = ""
                Dim strResultChartFolder = ""

                _App.CloseOffice(False)

                ' The study folder copy is always overwritten, from the backup when present and
                ' otherwise from the original, so each open starts from the last saved workbook or
                ' a fresh one.
                If IO.File.Exists(strHistoryData) Then  'デスクトップ＞前回までの履歴保存用資料にファイルが存在する場合
                    clsCommon.CopyFile(strHistoryData, strFromData)
                Else  '前回までの履歴フォルダーにファイルが存在しない場合
                    clsCommon.CopyFile(strOriData, strFromData)
                End If

                If IO.File.Exists(strHistoryData) Then '前回までの履歴フォルダにある

                    If IO.File.Exists(strFromData) Then  '試験デスクトップの DesktopDir　にある
                        If Not IO.File.Exists(strFromData) Then
                            clsCommon.CopyFile(strOriData, strFromData)
                        End If
                    Else
                        If Not IO.File.Exists(strFromData) Then
                            clsCommon.CopyFile(strHistoryData, strFromData)
                        End If
                    End If

                Else
                    '前回までの履歴フォルダに存在しない
                    If IO.File.Exists(strFromData) Then   'DesktopDir にある
                        If Not IO.File.Exists(strFromData) Then
                            clsCommon.CopyFile(strHistoryData, strFromData)

                        End If

                    Else
                        If Not IO.File.Exists(strFromData) Then
                            clsCommon.CopyFile(strOriData, strFromData)
                        End If
                    End If

                End If

                'リソースファイルをデスクトップ＞MOS＞2020年度用＞下にコピー

                If Not objEx.ExamEnd Then
                    ' During the exam the chart files come from the backup's 5-04_files; after it,
                    ' from the study folder's own 5-04_files, and outside review also from
                    ' Result's 5-04_files into Result.
                    strDataChartFolder = IO.Path.Combine(strHistoryFolderPath, "5-04_files")
                Else
                    If Not _IsReview Then
                        strDataChartFolder = IO.Path.Combine(path, "5-04_files")
                        strResultChartFolder = IO.Path.Combine(resultFolderPath, "5-04_files")
                    Else
                        strDataChartFolder = IO.Path.Combine(path, "5-04_files")

                    End If

                End If

                ' Files land directly in the study folder, not in a 5-04_files subfolder,
                ' overwriting same-named files; an absent source, including the empty path left
                ' when no Result folder applies, is skipped.
                If IO.Directory.Exists(strDataChartFolder) Then
                    For Each sfile As String In IO.Directory.GetFiles(strDataChartFolder)
                        System.IO.File.Copy(sfile, IO.Path.Combine(path, IO.Path.GetFileName(sfile)), True)
                    Next

                    ' Each subfolder is copied separately, so a failure on one does not stop the
                    ' rest.
                    For Each sfolder As String In IO.Directory.GetDirectories(strDataChartFolder)
                        Try

                            ' Restores the subfolder as a same-named subfolder of path,
                            ' overwriting existing files.
                            My.Computer.FileSystem.CopyDirectory(sfolder, IO.Path.Combine(path, IO.Path.GetFileName(sfolder)), True)

                        Catch ex As Exception

                        End Try
                    Next

                End If

                ' Set only after the exam outside review; repeats the step above with Result as
                ' the target.
                If IO.Directory.Exists(strResultChartFolder) Then
                    For Each sfile As String In IO.Directory.GetFiles(strResultChartFolder)
                        System.IO.File.Copy(sfile, IO.Path.Combine(resultFolderPath, IO.Path.GetFileName(sfile)), True)
                    Next

                    For Each sfolder As String In IO.Directory.GetDirectories(strResultChartFolder)
                        Try
                            My.Computer.FileSystem.CopyDirectory(sfolder, IO.Path.Combine(resultFolderPath, IO.Path.GetFileName(sfolder)), True)

                        Catch ex As Exception

                        End Try
                    Next

                End If
            End If
        Catch ex As Exception
            ' Any other failure is logged and the remaining steps of BeforeOpen are skipped.
            logger.Error(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Base errors are discarded, so starting the project is never interrupted.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try

            MyBase.BeforeProject(isTask)
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Office is closed before the base step runs; errors from CloseOffice propagate, while errors
    ''' from the base are discarded.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        'アプリケーションを閉じる

        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try

            MyBase.AfterClose()

        Catch ex As Exception

        End Try

    End Sub

End Class

' Before a quest opens, restores a name list workbook into the work folder, copies the saved
' contents of a 3-07_files folder into the work and Result folders, and restores a building blocks
' template into Word's building blocks folder. Each restore prefers the user's saved copy and
' falls back to the resource originals; the saved copy comes from the history backup folder while
' the exam runs, or from the work folder after it ends. The quest number and review mode pick
' which restores run. The remaining hooks forward to the base class, with AfterProject closing
' Office first.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q3_Pj3Base
    Inherits clsWordQuest
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

            '作業フォルダパス
            Dim workFolderPath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            '履歴フォルダパス
            Dim backupfolderpath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim ResultFolderPath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            'レソースフォルダパス
            Dim resoucesPath As String = clsMosBase.GetResourcesFolderPath(3)

            Dim exam = fomExam
            ' 学生が保存した「Building Blocks Midori.dotx」が存在する時それを開く、しなければ配布ファイルを開く
            Dim buildingBlockName As String = "Building Blocks Midori.dotx"
            ' Target is Word's building blocks folder, chosen by IsStoreOffice; the source below
            ' is the resource original.
            Dim buildingBlockFilePath As String = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), buildingBlockName)       'ドキュメント\Building Blocks\1041\
            Dim buildingBlockFilepathSrc As String = Path.Combine(resoucesPath, buildingBlockName)      'リソース

            Dim nameList As String = "森のみどり会名簿.xlsx"
            Dim nameListPath As String = Path.Combine(workFolderPath, nameList)      '作業フォルダ
            Dim nameListPathSrc As String = Path.Combine(resoucesPath, nameList)      'リソース
            ' Built from the same folder and name as nameListPath, so both variables name the same
            ' file.
            Dim nameListPathDist = Path.Combine(workFolderPath, nameList)         '作業フォルダ

            Dim strSubPath As String = ""      '実習中のフォルダパス  
            Dim strSubPathResult As String = ""     '実習結果のフォルダパス
            Dim strBackupSubPath As String = ""    '履歴のフォルダパス

            ' Traced through the branches: if the work-folder copy exists, nothing is copied; if
            ' it is missing, the backup copy is used when one exists and the resource original
            ' otherwise.
            If (_IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 7) Then
                strBackupSubPath = Path.Combine(backupfolderpath, nameList)
                If File.Exists(strBackupSubPath) Then
                    If File.Exists(nameListPathDist) Then      ' 作業フォルダに存在すれば何もしない
                        If Not File.Exists(nameListPath) Then
                            clsCommon.CopyFile(nameListPathSrc, nameListPath)
                        End If
                    Else          '作業フォルダから削除されて 
                        If Not File.Exists(nameListPath) Then
                            clsCommon.CopyFile(strBackupSubPath, nameListPath)
                        End If
                    End If
                Else
                    If File.Exists(nameListPathDist) Then      ' 前作業で作業フォルダに存在した場合は作業フォルダにコピーして（元々存在
                        If Not File.Exists(nameListPath) Then
                            clsCommon.CopyFile(strBackupSubPath, nameListPath)
                        End If
                    Else          '存在しない場合はリソースにある原本をコピー
                        If Not File.Exists(nameListPath) Then
                            clsCommon.CopyFile(nameListPathSrc, nameListPath)
                        End If
                    End If
                End If

                'subフォルダ
                If exam.ExamEnd = False Then       '試験中は履歴
                    ' Exam running: read from the history backup. Normal end outside review: read
                    ' from the work folder, plus a Result folder copy. Otherwise: work folder
                    ' only.
                    strSubPath = Path.Combine(backupfolderpath, "3-07_files")
                ElseIf _IsReview = False Then   '試験通常終了時は作業フォルダと結果フォルダ
                    strSubPath = Path.Combine(workFolderPath, "3-07_files")
                    strSubPathResult = Path.Combine(ResultFolderPath, "3-07_files")
                Else                        '復旧時は作業フォルダ
                    strSubPath = Path.Combine(workFolderPath, "3-07_files")
                End If
                '作業フォルダ、リソース、結果フォルダにfileフォルダ作成

                If Directory.Exists(strSubPath) Then
                    ' Files inside 3-07_files are copied to the top of the work folder, not into a
                    ' 3-07_files folder there; when the source is already in the work folder, this
                    ' lifts its contents one level up.
                    For Each sfilePath As String In Directory.GetFiles(strSubPath)
                        clsCommon.CopyFile(sfilePath, Path.Combine(workFolderPath, Path.GetFileName(sfilePath)))
                    Next sfilePath

                    Dim dir As String       'フォルダパス
                    ' Each folder is copied as a same-named folder in the work folder, overwriting
                    ' files already there. Other failures are ignored per folder.
                    For Each dir In Directory.GetDirectories(strSubPath)
                        Try
                            ' フォルダコピー
                            My.Computer.FileSystem.CopyDirectory(dir, Path.Combine(workFolderPath, Path.GetFileName(dir)), True)
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' Same flattening into the Result folder, for the source picked only on a normal
                ' exam end.
                If Directory.Exists(strSubPathResult) Then
                    For Each sfilePath As String In Directory.GetFiles(strSubPathResult)
                        clsCommon.CopyFile(sfilePath, Path.Combine(ResultFolderPath, Path.GetFileName(sfilePath)))
                    Next sfilePath

                    Dim dir As String       'フォルダパス
                    For Each dir In Directory.GetDirectories(strSubPathResult)
                        Try
                            ' フォルダコピー
                            My.Computer.FileSystem.CopyDirectory(dir, Path.Combine(ResultFolderPath, Path.GetFileName(dir)), True)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If

            ' Runs outside review, in project review, or for quest 9. A saved copy, found in the
            ' backup during the exam or in the work folder after it, replaces the building blocks
            ' folder copy. Without one, the resource original is copied only if that folder has no
            ' copy yet. Each copy is followed by a two-second pause before continuing.
            If (_IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 9) Then
                If exam.ExamEnd = False Then    '履歴から復元
                    ' strBackupSubPath is reused here; its earlier name-list value is overwritten.
                    strBackupSubPath = Path.Combine(backupfolderpath, buildingBlockName)
                Else
                    strBackupSubPath = Path.Combine(workFolderPath, buildingBlockName)
                End If
                If File.Exists(strBackupSubPath) Then
                    clsCommon.CopyFile(strBackupSubPath, buildingBlockFilePath)   '復元されたファイルをコピー 
                    Threading.Thread.Sleep(2000)   '2秒取る
                Else
                    If Not File.Exists(buildingBlockFilePath) Then
                        clsCommon.CopyFile(buildingBlockFilepathSrc, buildingBlockFilePath)   　　　　　　　　　　　　　　
                        Threading.Thread.Sleep(2000)   '2秒取る
                    End If
                End If
            End If

            ' When a single quest other than 7 is reviewed, the name list is restored from
            ' resources only if it is missing from the work folder.
            If (_IsReview AndAlso fomExam.ReviewMode <> fomExam.ReviewModes.Project AndAlso _ExamQuest.QuestNo <> 7) Then    　'７以外を故意で戻す時
                If Not File.Exists(nameListPathDist) Then      '作業フォルダから削除されて 
                    clsCommon.CopyFile(nameListPathSrc, nameListPath)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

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

    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Office is closed outside the Try, so errors from closing propagate to the caller.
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

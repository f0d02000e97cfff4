' Keeps the 2-06 mail-merge state across sessions in two Shift-JIS text files of two lines each.
' AfterProject reads the active document's data source name, query, active record and field-code
' view, and saves them under the history backup while the exam is running. It then closes Office
' and either moves the study-folder 送付先リスト.xlsx into the backup or, once the exam has ended,
' copies the document to Result and clears Result's 2-06 folders. BeforeProject reads the files
' back to reconnect the source and restore the record and view, and AfterClose deletes them.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports MOS365.clsOfficeQuest
Imports MOS365.clsWordQuest
Imports Word = Microsoft.Office.Interop.Word
Imports Microsoft.Office
Public Class Q2_06
    Inherits Q2_Pj2Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ206")
    ''' <summary>
    ''' The study folder on the desktop; workbook paths are compared against it by exact string
    ''' equality.
    ''' </summary>
    Private studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' The backup root used by AfterClose; BeforeProject and AfterProject build the same path
    ''' locally, so all three meet in the same 2-06 folders.
    ''' </summary>
    Private strHistoryFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' The target folder that BeforeProject moves a study-folder workbook path into.
    ''' </summary>
    Private resultFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' Holds the data source full name on line one and its query on line two, in the order
    ''' AfterProject writes them.
    ''' </summary>
    Private dataSourceName As String = "regiq2-2-6.txt"
    ''' <summary>
    ''' Holds the active record number on line one and the ViewMailMergeFieldCodes value on line
    ''' two.
    ''' </summary>
    Private dataSettingSourceName As String = "user-regiq2-2-6.txt"

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)

        ' Restoring happens only on task runs, and any exception in the block is caught and
        ' dropped, so a bad or partial file leaves the merge as Word already has it.
        If isTask Then
            Try
                'アクティブレコード、差し込みデータを設定する

                Dim ExamFormWK As fomExam = fomExam
                Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup", "2-06")

                Dim reqDataSourcePath As String = ""
                Dim reqDataSettingSourcePath As String = ""
                ' While the exam runs, the files come from the backup the previous AfterProject
                ' wrote; after it ends, they come from the 2-06 subfolder of the study folder.
                If ExamFormWK.ExamEnd = False Then

                    reqDataSourcePath = Path.Combine(historyFolderPath, dataSourceName)
                    reqDataSettingSourcePath = Path.Combine(historyFolderPath, dataSettingSourceName)
                Else

                    reqDataSourcePath = Path.Combine(studyPath, "2-06", dataSourceName)
                    reqDataSettingSourcePath = Path.Combine(studyPath, "2-06", dataSettingSourceName)
                End If

                With _Word
                    With .App.ActiveDocument.MailMerge
                        ' Without a saved source file, the Else branch attaches 送付先リスト.xlsx from
                        ' StudyCurrentFolderPath and selects every row of sheet リスト.
                        If File.Exists(reqDataSourcePath) Then
                            Dim strDdataSourcePath As String = ""
                            Dim strDataSourceQuery As String = ""

                            'データの読み込み
                            Using sr As New IO.StreamReader(reqDataSourcePath, Text.Encoding.GetEncoding("shift_jis"))
                                ' ReadLine returns Nothing at end of file, so a one-line file
                                ' leaves the query empty and the reconnect test below fails.
                                strDdataSourcePath = sr.ReadLine
                                strDataSourceQuery = sr.ReadLine

                                sr.Close()
                            End Using

                            ' A workbook in the study folder is redirected to the same file name
                            ' in the Result folder before reconnecting, and the save keeps that
                            ' path in the document.
                            If strDdataSourcePath = Path.Combine(studyPath, "送付先リスト.xlsx") Then
                                ' For example, studyPath\送付先リスト.xlsx becomes
                                ' resultFolderPath\送付先リスト.xlsx, while a source anywhere else keeps
                                ' its path.
                                strDdataSourcePath = strDdataSourcePath.Replace(studyPath, resultFolderPath)
                            End If
                            'データソースを開いていたら
                            If (Not String.IsNullOrEmpty(strDdataSourcePath)) AndAlso File.Exists(strDdataSourcePath) AndAlso
                                (Not String.IsNullOrEmpty(strDataSourceQuery)) AndAlso ExamFormWK.ExamEnd = True AndAlso Not _IsReview Then
                                ' The source is reopened only after the exam ends and outside
                                ' review.
                                'メールマージウィザードによりデータソースを接続する
                                .OpenDataSource(strDdataSourcePath, SQLStatement:=strDataSourceQuery)
                                'DBパスを置き換えてファイルを保存する
                                _Word.App.ActiveDocument.Save()
                            End If
                        Else
                            'データソースを開いていなかったらリストデータを開く
                            .OpenDataSource(Path.Combine(StudyCurrentFolderPath, "送付先リスト.xlsx"), SQLStatement:="SELECT * FROM [リスト$]")
                        End If
                        ' The settings are restored whichever branch attached the source; with no
                        ' settings file, the record and view stay unchanged.
                        If File.Exists(reqDataSettingSourcePath) Then
                            Dim strActiveRecord As String = ""
                            Dim strViewMailMergeFieldCodes As String = ""

                            'データの読み込み
                            Using sr As New IO.StreamReader(reqDataSettingSourcePath, Text.Encoding.GetEncoding("shift_jis"))
                                ' The record is read as text and assigned to ActiveRecord by
                                ' implicit conversion; non-numeric text throws and lands in the
                                ' Catch.
                                strActiveRecord = sr.ReadLine
                                strViewMailMergeFieldCodes = sr.ReadLine

                                sr.Close()
                            End Using

                            'アクティブレコードを反映する
                            If Not String.IsNullOrEmpty(strActiveRecord) Then .DataSource.ActiveRecord = strActiveRecord
                            'フィールドコードの表示設定を反映する
                            If Not String.IsNullOrEmpty(strViewMailMergeFieldCodes) Then .ViewMailMergeFieldCodes = strViewMailMergeFieldCodes

                        End If
                    End With
                End With
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' All merge values are read from the active document before CloseOffice, because the saving
    ''' and file moves below depend on them.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)

        Dim StudyFolderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim BeforeFilePath As String = clsMosBase.GetResourcesFolderPath(2)
        Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim resultFolderPath0 As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
        Dim historyCurrentFolderPath As String = Path.Combine(historyFolderPath, "2-06")
        Dim historyFilesFolderPath As String = Path.Combine(historyFolderPath, "2-06_files")
        Dim normaldotMPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim ExamFormWK As fomExam = fomExam
        Dim historyDataSettingSourcePath As String = Path.Combine(historyCurrentFolderPath, dataSettingSourceName)
        Dim historyDataSourcePath As String = Path.Combine(historyCurrentFolderPath, dataSourceName)

        ' This registry value is removed on every call, before the task and exam checks.
        clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "es-ES")

        Dim mm0 As Word.MailMerge = _Word.App.ActiveDocument.MailMerge
        Dim dataSourceName0 As String = mm0.DataSource.Name
        Dim DataSourceQuery0 As String = ""
        ' QueryString is read only when a source is attached; otherwise an empty name and an empty
        ' query are saved.
        If Not String.IsNullOrEmpty(dataSourceName0) Then
            DataSourceQuery0 = mm0.DataSource.QueryString
        End If
        'アクティブレコード、差し込みデータを設定する
        If ExamFormWK.ExamEnd = False Then
            If Not Directory.Exists(historyCurrentFolderPath) Then

                Directory.CreateDirectory(historyCurrentFolderPath)
            End If
            'データを一時保存する

            Dim lngActiveRecord As Integer = CInt(mm0.DataSource.ActiveRecord)
            Dim lngViewMailMergeFieldCodes As Integer = mm0.ViewMailMergeFieldCodes
            ' Append is False, so each save replaces the last one; the line order must match the
            ' ReadLine order in BeforeProject.
            Using sw As New System.IO.StreamWriter(historyDataSettingSourcePath, False, Text.Encoding.GetEncoding("shift_jis"))

                sw.WriteLine(lngActiveRecord)
                sw.WriteLine(lngViewMailMergeFieldCodes)
                sw.Close()

            End Using

            Using sw As New System.IO.StreamWriter(historyDataSourcePath, False, Text.Encoding.GetEncoding("shift_jis"))

                sw.WriteLine(dataSourceName0)
                sw.WriteLine(DataSourceQuery0)
                sw.Close()

            End Using

        End If

        ' Office is closed before the workbook is copied or deleted, so those file operations run
        ' on a closed document.
        _App.CloseOffice(False)

        If isTask Then
            If ExamFormWK.ExamEnd = False Then
                '現在のXMLを一時バックアップフォルダーに退避する

                If Directory.Exists(historyFilesFolderPath) Then
                    ' The files folder is removed and recreated so it holds only this session's
                    ' copy.
                    Directory.Delete(historyFilesFolderPath, True)
                End If
                Directory.CreateDirectory(historyFilesFolderPath)
                ' A file is copied only when its full path equals the source name and that name is
                ' the study-folder 送付先リスト.xlsx; a source elsewhere copies nothing.
                For Each stritem As String In Directory.GetFiles(StudyFolderPath)
                    If stritem = dataSourceName0 AndAlso dataSourceName0 = Path.Combine(StudyFolderPath, "送付先リスト.xlsx") Then
                        File.Copy(stritem, Path.Combine(historyFilesFolderPath, Path.GetFileName(stritem)), True)
                    End If
                Next

                ' The delete pass runs after the copy loop, so the workbook is already in the
                ' backup before it leaves the study folder.
                For Each stritem As String In Directory.GetFiles(StudyFolderPath)
                    If stritem = dataSourceName0 AndAlso dataSourceName0 = Path.Combine(StudyFolderPath, "送付先リスト.xlsx") Then
                        File.Delete(stritem)
                    End If
                Next
            Else
                ' Cleanup after the exam ends runs only outside review.
                If Not _IsReview Then

                    'Resultフォルダーの使用者のファイルだけを削除する
                    Dim resultQuestionPath As String = Path.Combine(resultFolderPath, "2-06")
                    Dim resultFilesFolderPath As String = Path.Combine(resultFolderPath, "2-06_files")

                    Dim mogiFileName As String = ""


                    If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then

                        mogiFileName = "mogi2-project2.docm"

                    Else

                        mogiFileName = "mogi2-06.docm"
                    End If

                    ' The document is copied only when the source is the Result workbook that
                    ' BeforeProject reconnected. In random order with ProjectIndex 2, the copy is
                    ' named "2_" followed by mogiFileName.
                    If dataSourceName0 = Path.Combine(resultFolderPath, "送付先リスト.xlsx") Then
                        If Not _ExamQuest.IsRandom Then
                            clsCommon.CopyFile(Path.Combine(StudyFolderPath, mogiFileName), Path.Combine(resultFolderPath, mogiFileName))
                        Else
                            Dim otherCopyFileName As String = Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & mogiFileName)

                            clsCommon.CopyFile(Path.Combine(StudyFolderPath, mogiFileName), otherCopyFileName)
                        End If


                    End If
                    ' Subfolders are deleted one at a time with failures ignored, but the final
                    ' Delete is outside any Try, so its exception leaves AfterProject.
                    If Directory.Exists(resultQuestionPath) Then
                        For Each strItem As String In Directory.GetDirectories(resultQuestionPath)
                            Try
                                Directory.Delete(strItem, True)
                            Catch ex As Exception

                            End Try

                        Next
                        Directory.Delete(resultQuestionPath, True)
                    End If
                    ' The same two-step delete applies to 2-06_files.
                    If Directory.Exists(resultFilesFolderPath) Then
                        For Each strItem As String In Directory.GetDirectories(resultFilesFolderPath)
                            Try

                                Directory.Delete(strItem, True)
                            Catch ex As Exception

                            End Try
                        Next

                        Directory.Delete(resultFilesFolderPath, True)
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Deleting the saved state means the next BeforeProject finds no source file and attaches the
    ''' default workbook.
    ''' </summary>
    Public Overrides Sub AfterClose()

        Dim ExamFormWK As fomExam = fomExam
        '一時ファイルを削除する
        Dim tmpFilePath As String = Path.Combine(strHistoryFolderPath, "2-06", dataSourceName)
        Dim tmpFilesFolderPath As String = Path.Combine(strHistoryFolderPath, "2-06_files")
        Dim tmpDataSettingSourcePath As String = Path.Combine(strHistoryFolderPath, "2-06", dataSettingSourceName)
        Dim historyDataPath As String = Path.Combine(studyPath, "送付先リスト.xlsx")

        Dim mogiFileName As String = ""

        If _IsReview Then
            If fomExam.ReviewMode = fomExam.ReviewModes.Project Then

                mogiFileName = "mogi2-project2.docm"

            Else
                mogiFileName = "mogi2-06.docm"

            End If
        End If

        ' Each delete first checks that the file exists, and errors from removing the files folder
        ' are ignored.
        If File.Exists(historyDataPath) Then
            clsCommon.DeleteFile(historyDataPath, 0)
        End If
        If File.Exists(tmpFilePath) Then
            clsCommon.DeleteFile(tmpFilePath, 0)
        End If
        If File.Exists(tmpDataSettingSourcePath) Then
            clsCommon.DeleteFile(tmpDataSettingSourcePath, 0)
        End If
        If Directory.Exists(tmpFilesFolderPath) Then
            Try

                Directory.Delete(tmpFilesFolderPath, True)
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class

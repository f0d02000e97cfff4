' Three question classes for a Word exam project share one folder layout (working, backup, Result,
' themes and building blocks) and override the same base hooks. In AfterProject each class moves
' the file its question creates into the backup folder while the exam runs, or removes leftover
' copies once the exam has ended. For Q5_01 these files are a mail-merge workbook plus a text
' record of the merge settings, for Q5_02 a building-block template, and for Q5_03 a document
' theme. Q5_01's BeforeProject reads that record back to reconnect the data source, so it relies
' on an earlier AfterProject having written it. AfterClose deletes backups and live copies, and
' Mark grades the active document, the loaded templates or the themes folder, which AfterProject
' empties in task mode.
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Text
Imports Word = Microsoft.Office.Interop.Word
Imports MOS365.clsWordQuest


''' <summary>
''' Mail-merge question: saves and restores the data-source path and query between runs, and moves
''' the workbook, the building-block template and the theme out of the working and Office folders.
''' </summary>
Public Class Q5_01
    Inherits Q5_Pj1Base

#Region "変数定義"
    ''' <summary>
    ''' Each class gets its own logger name, so the log codes written by Mark can be traced to the
    ''' question.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ501")
    '   作業用ディレクトリー
    Private path As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                    clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ''' <summary>
    ''' The backup root is shared by all three classes; files are kept here under their own names or
    ''' in per-question subfolders such as 5-04 and 5-04_files.
    ''' </summary>
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    '   リソースディレクトリー
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(5)
    '   フォルダー
    Private resultFolderPath As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                                clsMos._StudyDocumentsFolderName, "Result")
    '   スタイルギャラリー
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    '   文書に適用するデザイン
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)
#End Region

    '   実行前処理
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' The Catch is empty, so any failure while reopening the data source leaves the document
        ' without a merge source and raises nothing.
        Try

            ' The base preparation runs first in both task and non-task mode; only the non-task
            ' path continues past the next check.
            MyBase.BeforeProject(isTask)
            With fomExam
                If isTask Then Return
                ' D1.txtの準備
                Dim histo5_04Path As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup", "5-04")
                Dim path5_04 As String = ""
                Dim txtFileName5_04 As String = "record5-1-4.txt"
                ' During the exam the record comes from the backup copy that AfterProject wrote;
                ' after the exam it is read from the 5-04 subfolder of the working folder.
                If .ExamEnd = False Then
                    '   D1.txtをバックアップよりコピー
                    path5_04 = System.IO.Path.Combine(histo5_04Path, txtFileName5_04)
                Else
                    '   D1.txtを作業用より読込み
                    path5_04 = System.IO.Path.Combine(Me.path, "5-04", txtFileName5_04)
                End If
                If System.IO.File.Exists(path5_04) Then
                    '   D1.txtよりファイルパス読込
                    Dim ds As String = ""
                    Dim ConName As String = ""
                    ' The record holds two lines: the data-source full path, then its query
                    ' string. It is read as Shift_JIS, the same encoding AfterProject uses to
                    ' write it.
                    Using sr As StreamReader = New StreamReader(path5_04, System.Text.Encoding.GetEncoding("shift_jis"))
                        ds = sr.ReadLine
                        ConName = sr.ReadLine
                        sr.Close()
                    End Using
                    ' An empty first line means no data source was attached when the record was
                    ' saved, so nothing is reopened.
                    If Not String.IsNullOrEmpty(ds) Then
                        ' At exam end the working copy of 顧客名簿.xlsx has already been moved to
                        ' the backup folder. A source that points at the working folder is
                        ' therefore redirected to the same name under Result before its existence
                        ' is checked.
                        If .ExamEnd AndAlso Not _IsReview AndAlso ds = System.IO.Path.Combine(Me.path, "顧客名簿.xlsx") Then
                            ds = ds.Replace(Me.path, resultFolderPath)
                        End If
                        '   D1.xlsxが存在する時
                        If System.IO.File.Exists(ds) AndAlso Not String.IsNullOrEmpty(ConName) Then
                            Dim mm As Word.MailMerge = _Word.App.ActiveDocument.MailMerge
                            mm.OpenDataSource(ds, SQLStatement:=ConName)
                            ' Saving right after OpenDataSource keeps the reattached connection in
                            ' the document file.
                            _App.SaveFile()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    '   実行後処理
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Failures here are logged as errors, and the base AfterProject is then skipped.
        Try
#Region "変数定義"
            With fomExam
                ' The whole method runs only outside task mode.
                If isTask Then Return
                Dim histo5_04Path As String = System.IO.Path.Combine(Me.strHistoryFolderPath, "5-04")
                Dim histoFilePath = System.IO.Path.Combine(Me.strHistoryFolderPath, "5-04_files")
                Dim txtFileName5_04 As String = "record5-1-4.txt"
                Dim path5_04 As String = System.IO.Path.Combine(histo5_04Path, txtFileName5_04)
                Dim docobj As Word.Document = _Word.App.ActiveDocument
                Dim path As String = docobj.FullName
                Dim mm As Word.MailMerge = docobj.MailMerge
                ' The data-source name is empty when the document has no merge source, and the
                ' query is then not read, so an empty second line is written.
                Dim ds As String = mm.DataSource.Name
                Dim Cn As String = ""
                ' The record is written only while the exam is running, replacing any earlier file
                ' because append is False; after the exam the existing record is left as it is.
                If .ExamEnd = False Then
                    '   D1.xlsxがある場合
                    If Not String.IsNullOrEmpty(ds) Then
                        '   SubType(ConName)
                        Cn = mm.DataSource.QueryString
                    End If
                    If System.IO.Directory.Exists(histo5_04Path) = False Then
                        System.IO.Directory.CreateDirectory(histo5_04Path)
                    End If
                    Using sw As StreamWriter = New StreamWriter(path5_04, False, System.Text.Encoding.GetEncoding("shift_jis"))
                        sw.WriteLine(ds)
                        sw.WriteLine(Cn)
                        sw.Close()
                    End Using
                End If
#End Region

#Region "D1.xlsxをコピー　バックアップファイルのddxフォルダーを削除"
                ' Office is closed before the workbook and templates are copied or deleted below.
                _App.CloseOffice(False)
                '■■セクション処理追加 20210729
                If .ExamEnd = False Then
                    '   exam_files削除
                    If System.IO.Directory.Exists(histoFilePath) Then
                        System.IO.Directory.Delete(histoFilePath, True)
                    End If
                    System.IO.Directory.CreateDirectory(histoFilePath)
                    '   D1.xlsxコピー
                    If System.IO.File.Exists(System.IO.Path.Combine(Me.path, "顧客名簿.xlsx")) Then
                        clsCommon.CopyFile(System.IO.Path.Combine(Me.path, "顧客名簿.xlsx"), System.IO.Path.Combine(histoFilePath, "顧客名簿.xlsx"))
                        clsCommon.DeleteFile(System.IO.Path.Combine(Me.path, "顧客名簿.xlsx"), 0)
                    End If
                Else
                    ' A review run skips all Result handling; only a real exam end copies the
                    ' finished document and clears extracted folders.
                    If Not _IsReview Then
                        Dim resultFilesPath As String = System.IO.Path.Combine(resultFolderPath, "5-04")
                        Dim resultFolderFilesPath As String = System.IO.Path.Combine(resultFolderPath, "5-04_files")
                        Dim SampleFileName As String = ""
                        If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                            SampleFileName = "mogi5-project1.docx"
                        Else
                            SampleFileName = "mogi5-04.docx"
                        End If
                        '   結果の完成品は作業用からコピーする
                        If ds = System.IO.Path.Combine(resultFolderPath, "顧客名簿.xlsx") Then
                            If _ExamQuest.IsRandom = False Then
                                clsCommon.CopyFile(System.IO.Path.Combine(Me.path, SampleFileName), System.IO.Path.Combine(resultFolderPath, SampleFileName))
                            Else
                                ' In random order the project index is prefixed; for example index
                                ' 3 gives "3_mogi5-project1.docx" in the Result folder.
                                Dim wkResult As String = System.IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & SampleFileName)
                                clsCommon.CopyFile(System.IO.Path.Combine(Me.path, SampleFileName), wkResult)

                            End If
                        End If
                        ' Subfolders are deleted one by one, each in its own Try, so one locked
                        ' folder does not stop the rest; the final recursive delete has no guard,
                        ' and a failure there goes to the outer Catch.
                        If System.IO.Directory.Exists(resultFilesPath) Then
                            '   バックアップ解凍ファイル削除 
                            For Each dirPath As String In System.IO.Directory.GetDirectories(resultFilesPath)
                                Try
                                    System.IO.Directory.Delete(dirPath, True)
                                Catch ex As Exception

                                End Try
                            Next
                            System.IO.Directory.Delete(resultFilesPath, True)
                        End If
                        If System.IO.Directory.Exists(resultFolderFilesPath) Then
                            '   バックアップ解凍ファイル削除 
                            For Each dirPath As String In System.IO.Directory.GetDirectories(resultFolderFilesPath)
                                Try
                                    System.IO.Directory.Delete(dirPath, True)
                                Catch ex As Exception

                                End Try
                            Next
                            System.IO.Directory.Delete(resultFolderFilesPath, True)
                        End If
                    End If
                End If
#End Region
                '   クリック版
                Dim bblocksFileName = "Building Blocks Fudousan.dotx"
                ' The path of the building-blocks folder depends on whether Office is the store
                ' edition, as for the themes and quick-styles paths.
                Dim bblocksPath = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), bblocksFileName)
                Dim bblocksHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, bblocksFileName)
                Dim bblocksResultPath = System.IO.Path.Combine(Me.resultFolderPath, bblocksFileName)
                _App.CloseOffice(False)
                ' During the exam the learner's template is backed up; after the exam only the
                ' copy in Result is removed.
                If .ExamEnd = False Then
                    '   フォルダ作成
                    If System.IO.Directory.Exists(Me.strHistoryFolderPath) = False Then
                        System.IO.Directory.CreateDirectory(Me.strHistoryFolderPath)
                    End If
                    '   ファイルをコピー
                    If System.IO.File.Exists(bblocksPath) Then
                        clsCommon.CopyFile(bblocksPath, bblocksHistoryPath)
                    End If
                Else
                    If System.IO.File.Exists(bblocksResultPath) Then
                        '   結果のファイルを削除
                        clsCommon.DeleteFile(bblocksResultPath, 0)
                    End If
                End If
                ' In both branches the template is then removed from the building-blocks folder.
                If System.IO.File.Exists(bblocksPath) Then
                    clsCommon.DeleteFile(bblocksPath, 0)
                End If

                '   文書に適用するデザイン
                Dim designFileName = "案内状.thmx"
                ' The theme follows the same pattern as the template, but during the exam it is
                ' moved (copied, then deleted) rather than only copied.
                Dim designPath = System.IO.Path.Combine(Me.docThemePath, designFileName)
                Dim designHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, designFileName)
                Dim designResultPath = System.IO.Path.Combine(Me.resultFolderPath, designFileName)
                _App.CloseOffice(False)
                ' After the exam the theme is removed from both the Office themes folder and
                ' Result, with no backup taken.
                If .ExamEnd = False Then
                    '   ファイルをコピー
                    If System.IO.File.Exists(designPath) Then
                        clsCommon.CopyFile(designPath, designHistoryPath)
                        clsCommon.DeleteFile(designPath, 0)
                    End If
                Else
                    If System.IO.File.Exists(designPath) Then
                        clsCommon.DeleteFile(designPath, 0)
                    End If
                    If System.IO.File.Exists(designResultPath) Then
                        clsCommon.DeleteFile(designResultPath, 0)
                    End If
                End If
            End With

            ' The base runs only after all cleanup succeeds. Any exception above is logged and
            ' skips it.
            MyBase.AfterProject(isTask)

        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    '   確認テスト後処理
    Public Overrides Sub AfterClose()
        ' Errors are swallowed, so a failed delete leaves the remaining files in place without
        ' notice.
        Try
            MyBase.AfterClose()
            With fomExam
                '   クリック版
                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                    Dim bblocksFileName = "Building Blocks Fudousan.dotx"
                    Dim bblocksPath = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), bblocksFileName)
                    Dim bblocksHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, bblocksFileName)
                    Dim bblocksResultPath = System.IO.Path.Combine(Me.resoucesPath, bblocksFileName)
                    '   バックアップ元のファイルからコピーが必要なため、バックアップ元を削除
                    If .ExamEnd = False Then
                        If System.IO.File.Exists(bblocksHistoryPath) Then
                            clsCommon.DeleteFile(bblocksHistoryPath, 0)
                        End If
                        If System.IO.File.Exists(bblocksPath) Then
                            clsCommon.DeleteFile(bblocksPath, 0)
                        End If
                    End If
                End If
                '   文書に適用するデザイン
                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 3 Then
                    Dim designFileName = "案内状.thmx"
                    Dim designPath = System.IO.Path.Combine(Me.docThemePath, designFileName)
                    Dim designHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, designFileName)
                    Dim designResultPath = System.IO.Path.Combine(Me.resultFolderPath, designFileName)
                    '   バックアップ元のファイルからコピーが必要なため、バックアップ元を削除
                    _App.CloseOffice(False)
                    ' During the exam both the live theme and its backup are removed; after the
                    ' exam only the live theme is, since AfterProject has already cleared Result.
                    If .ExamEnd = False Then
                        If System.IO.File.Exists(designPath) Then
                            clsCommon.DeleteFile(designPath, 0)
                        End If
                        If System.IO.File.Exists(designHistoryPath) Then
                            clsCommon.DeleteFile(designHistoryPath, 0)
                        End If
                    Else
                        If System.IO.File.Exists(designPath) Then
                            clsCommon.DeleteFile(designPath, 0)
                        End If
                    End If
                End If
                ' Removes everything the mail-merge question left: the workbook in the working
                ' folder, its copy in the backup root, the settings record and the extracted files
                ' folder.
                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 4 Then
                    Dim txtFileName5_04 As String = "record5-1-4.txt"
                    Dim path5_04 As String = System.IO.Path.Combine(Me.strHistoryFolderPath, "5-04", txtFileName5_04)
                    Dim histoFilePath = System.IO.Path.Combine(Me.strHistoryFolderPath, "5-04_files")
                    Dim fileName As String = "顧客名簿.xlsx"
                    Dim path As String = System.IO.Path.Combine(Me.path, fileName)
                    Dim histoPath As String = System.IO.Path.Combine(Me.strHistoryFolderPath, fileName)
#Region "D1.xlsxを削除　"
                    If System.IO.File.Exists(path) Then
                        clsCommon.DeleteFile(path, 0)
                    End If
                    '   ▼▼Saveしない
                    If System.IO.File.Exists(histoPath) Then
                        clsCommon.DeleteFile(histoPath, 0)
                    End If
                    If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    End If
#End Region

#Region "D1.txt、D1_filesを削除"
                    ' Deleting the record means the next BeforeProject finds no file and opens the
                    ' document without a data source.
                    If System.IO.File.Exists(path5_04) Then
                        clsCommon.DeleteFile(path5_04, 0)
                    End If
                    '   バックアップ解凍ファイル削除
                    If System.IO.Directory.Exists(histoFilePath) Then
                        Try
                            ' This delete is guarded on its own, so a locked folder does not hide
                            ' errors from the steps before it.
                            System.IO.Directory.Delete(histoFilePath, True)
                        Catch ex As Exception

                        End Try

                    End If
#End Region
                End If
            End With

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Grades one condition: automatic hyphenation must be off in the active document.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim rs As New clsResult()
        logger.Info("QE01")
        Try
            Dim docobj As Word.Document = _Word.App.ActiveDocument
            ' If Word cannot be reached, the Catch records a failed result instead of throwing, so
            ' Mark returns the result object's verdict in every case.
            rs.AddResult(docobj.AutoHyphenation = False)
        Catch ex As Exception
            logger.Warn("QE02")
            rs.AddResult(False)
        End Try
        logger.Info("QE03")
        Return rs.IsRight
    End Function

End Class

''' <summary>
''' Building-block question: backs up and removes the learner's template, and grades whether the
''' expected quick part exists in it.
''' </summary>
Public Class Q5_02
    Inherits Q5_Pj1Base

#Region "変数定義"
    ''' <summary>
    ''' Same folder fields as Q5_01, with this class's own logger name.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ502")
    '   作業用ディレクトリー
    Private path As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                    clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    '   リソースディレクトリー
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(5)
    '   フォルダー
    Private resultFolderPath As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                                clsMos._StudyDocumentsFolderName, "Result")
    '   スタイルギャラリー
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    '   文書に適用するデザイン
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)
#End Region

    '   実行後処理
    Public Overrides Sub AfterProject(isTask As Boolean)
        Try

            With fomExam
                ' Unlike Q5_01, this class acts only in task mode.
                If isTask = False Then Return
                '■■実行前のファイルバックアップ 20210729
                '   クリック版
                Dim bblocksFileName = "Building Blocks Fudousan.dotx"
                Dim bblocksPath = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), bblocksFileName)
                Dim bblocksHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, bblocksFileName)
                _App.CloseOffice(False)
                ' During the exam the template is copied to the backup root before the live file
                ' is deleted; after the exam it is deleted without a copy.
                If .ExamEnd = False Then
                    '   フォルダ作成
                    If System.IO.Directory.Exists(Me.strHistoryFolderPath) = False Then
                        System.IO.Directory.CreateDirectory(Me.strHistoryFolderPath)
                    End If
                    If System.IO.File.Exists(bblocksPath) Then
                        clsCommon.CopyFile(bblocksPath, bblocksHistoryPath)
                    End If
                End If
                If System.IO.File.Exists(bblocksPath) Then
                    '   結果のファイルを削除
                    clsCommon.DeleteFile(bblocksPath, 0)
                End If
                ' The base call sits inside the Try after the cleanup, so an exception above skips
                ' it.
                MyBase.AfterProject(isTask)
            End With
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    '   確認テスト後処理
    Public Overrides Sub AfterClose()
        ' Same template cleanup as the question 2 block in Q5_01.
        Try
            MyBase.AfterClose()
            With fomExam
                '   クリック版
                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                    Dim bblocksFileName = "Building Blocks Fudousan.dotx"
                    Dim bblocksPath = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), bblocksFileName)
                    Dim bblocksHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, bblocksFileName)
                    Dim bblocksResultPath = System.IO.Path.Combine(Me.resoucesPath, bblocksFileName)
                    '   バックアップ元のファイルからコピーが必要なため、バックアップ元を削除
                    If .ExamEnd = False Then
                        If System.IO.File.Exists(bblocksHistoryPath) Then
                            clsCommon.DeleteFile(bblocksHistoryPath, 0)
                        End If
                        If System.IO.File.Exists(bblocksPath) Then
                            clsCommon.DeleteFile(bblocksPath, 0)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks the quick part two ways: through the object model of the loaded templates and through
    ''' the template's glossary XML.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim rs As New clsResult()
        ' These are declared outside the Try so the Finally can pass them to DeleteWordXML even
        ' after an exception.
        Dim path As String = ""
        Dim tempPath As String = ""
        logger.Info("QE01")
        Try
            Dim docobj As Word.Document = _Word.App.ActiveDocument
            Dim buildingblock As Word.BuildingBlock = Nothing
            Dim bblocksResultFolderPath = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                                 clsMos._StudyDocumentsFolderName, "Result")
            ' Only the loaded template with the exact file name is examined; building-block
            ' entries are indexed from 1.
            For Each template As Word.Template In _Word.App.Templates
                If template.Name = "Building Blocks Fudousan.dotx" Then
                    For index As Integer = 1 To template.BuildingBlockEntries.Count
                        '2) クイックパーツギャラリーにある上記設定で作成した再利用可能なコンテンツを挿入する
                        If template.BuildingBlockEntries.Item(index).Name = "案内状タイトル" Then
                            If template.BuildingBlockEntries.Item(index).Type.Name = "クイック パーツ" Then
                                If template.BuildingBlockEntries.Item(index).Category.Name = "全般" Then
                                    ' If several entries match, the last one found is kept.
                                    buildingblock = template.BuildingBlockEntries.Item(index)
                                End If
                            End If
                        End If
                    Next
                    Dim XmlDoc As New XmlDocument()
                    Dim NameTable As XmlNameTable = XmlDoc.NameTable
                    Dim NsMgr As New XmlNamespaceManager(NameTable)
                    clsXml.AddNamespace(NsMgr)
                    If fomExam.ExamEnd = False Then
                        path = System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Fudousan.dotx")
                        tempPath = clsMos.GetTemplatesNormalFileExpandPath(clsCommon.IsStoreOffice)
                    Else
                        path = System.IO.Path.Combine(bblocksResultFolderPath, "Building Blocks Fudousan.dotx")
                        tempPath = bblocksResultFolderPath

                    End If
                    ' The return value is used as a folder holding the expanded package parts.
                    path = clsWordQuest.WriteWordXML(System.IO.Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Fudousan.dotx"))
                    tempPath = System.IO.Path.Combine(New String() {clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice)})

                    ' An empty path exits with False, the function's default value; the Finally
                    ' still runs.
                    If path.Length <= 0 Then Exit Function

                    ' Building blocks in a .dotx are stored in the glossary document part, one
                    ' w:docPart element per entry.
                    XmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(path, "word\glossary\document.xml")))
                    Dim nodes As XmlNodeList = XmlDoc.SelectNodes("//w:docPart", NsMgr)
                    Dim pText As String = ""
                    Dim isRight As Boolean = False
                    ' Digits 0 to 9 are stripped from each entry's text before comparing; for
                    ' example "A1B2" becomes "AB".
                    For Each node As XmlNode In nodes
                        pText = node.InnerText
                        For i As Integer = 0 To 9
                            pText = Replace(pText, CStr(i), "")
                        Next i
                        If pText = "Grand sur SHIRATOYAMA販売開始のご案内Grand sur SHIRATOYAMA販売開始のご案内" Then
                            For Each nd As XmlNode In node.ChildNodes
                                ' The entry's w:name child supplies the name in its first
                                ' attribute; if the child is missing, the lookup throws and the
                                ' Catch records a failure.
                                If nd("w:name").Attributes(0).Value = "案内状タイトル" Then
                                    isRight = True
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' One result is added for each matching template, recording whether a docPart
                    ' with the expected text and name was found.
                    rs.AddResult(isRight)
                    '   2)-1
                End If
            Next
            ' A second result checks the object-model match, so both checks must pass for a
            ' correct answer.
            rs.AddResult(IsNothing(buildingblock) = False)

            docobj.UndoClear()
        Catch ex As Exception
            logger.Info("QE02")
            rs.AddResult(False)
        Finally
            ' The expanded files are removed whether grading succeeded, failed or exited early.
            clsWordQuest.DeleteWordXML(path, tempPath)
        End Try
        logger.Info("QE03")
        Return rs.IsRight
    End Function
End Class

''' <summary>
''' Theme question: moves the learner's theme into backup after the task, and grades whether the
''' theme file exists.
''' </summary>
Public Class Q5_03
    Inherits Q5_Pj1Base

#Region "変数定義"
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ503")
    '   作業用ディレクトリー
    Private path As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                    clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
    '   リソースディレクトリー
    Private resoucesPath As String = clsMosBase.GetResourcesFolderPath(5)
    '   フォルダー
    Private resultFolderPath As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                                clsMos._StudyDocumentsFolderName, "Result")
    '   スタイルギャラリー
    Private quickStylePath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
    '   文書に適用するデザイン
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)
#End Region

    '   実行後処理
    Public Overrides Sub AfterProject(isTask As Boolean)
        Try
            With fomExam
                ' As in Q5_02, cleanup runs only in task mode.
                If isTask = False Then Return
                '   文書に適用するデザイン
                Dim designFileName = "案内状.thmx"
                Dim designPath = System.IO.Path.Combine(Me.docThemePath, designFileName)
                Dim designHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, designFileName)
                Dim designResultPath = System.IO.Path.Combine(Me.resultFolderPath, designFileName)
                _App.CloseOffice(False)
                ' During the exam the theme is moved to the backup root; after the exam it is
                ' removed from both the themes folder and Result.
                If .ExamEnd = False Then
                    '   ファイルをコピー
                    If System.IO.File.Exists(designPath) Then
                        clsCommon.CopyFile(designPath, designHistoryPath)
                        clsCommon.DeleteFile(designPath, 0)
                    End If
                Else
                    If System.IO.File.Exists(designPath) Then
                        clsCommon.DeleteFile(designPath, 0)
                    End If
                    If System.IO.File.Exists(designResultPath) Then
                        clsCommon.DeleteFile(designResultPath, 0)
                    End If
                End If
                MyBase.AfterProject(isTask)
            End With
        Catch ex As Exception

        End Try
    End Sub

    '   確認テスト後処理
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()
            With fomExam
                '   文書に適用するデザイン
                If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 3 Then
                    Dim designFileName = "案内状.thmx"
                    Dim designPath = System.IO.Path.Combine(Me.docThemePath, designFileName)
                    Dim designHistoryPath = System.IO.Path.Combine(Me.strHistoryFolderPath, designFileName)
                    Dim designResultPath = System.IO.Path.Combine(Me.resultFolderPath, designFileName)
                    '   バックアップ元のファイルからコピーが必要なため、バックアップ元を削除
                    _App.CloseOffice(False)
                    If .ExamEnd = False Then
                        If System.IO.File.Exists(designPath) Then
                            clsCommon.DeleteFile(designPath, 0)
                        End If
                        If System.IO.File.Exists(designHistoryPath) Then
                            clsCommon.DeleteFile(designHistoryPath, 0)
                        End If
                    Else
                        If System.IO.File.Exists(designPath) Then
                            clsCommon.DeleteFile(designPath, 0)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Passes only if the saved theme file is present in the Office themes folder. AfterProject
    ''' moves it away in task mode, so the result depends on grading happening before that cleanup.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim rs As New clsResult()
        logger.Info("QE01")
        Try
            Dim docobj As Word.Document = _Word.App.ActiveDocument
            With fomExam
                Dim folderPath As String = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory),
                                                                  clsMos._StudyDocumentsFolderName, "Result")
                Dim validPath = System.IO.Path.Combine(clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice), "案内状.thmx")
                rs.AddResult(System.IO.File.Exists(validPath))
            End With
            docobj.UndoClear()
        Catch ex As Exception
            ' An exception counts as a wrong answer instead of propagating.
            rs.AddResult(False)
        End Try

        logger.Info("QE02")
        Return rs.IsRight
    End Function

End Class

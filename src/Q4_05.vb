' Prepares, saves and restores the state around a mail-merge question and grades a custom theme
' colour scheme. AfterProject records the merge data source path, query, active record and
' field-code view into two text files under history "backup\4-09". It then closes Office, backs up
' or removes the theme colour file, and swaps Normal.dotm with saved copies. It also moves the
' divinglist workbook between the study, backup and Result folders. BeforeProject reads those text
' files back to reconnect the merge. AfterClose removes every backup. Mark checks the hyperlink
' colour and that the scheme's file exists.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Interop

Public Class Q4_05
    Inherits Q4_Pj2Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ405")
    ''' <summary>
    ''' path is the study folder. Both the data source checks and the AfterClose deletion compare
    ''' against divinglist.xlsx in this folder.
    ''' </summary>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
    Private strHistoryFolderPath As String = IO.Path.Combine(GetHistoyFolderPath(), "backup")
    Private resultFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")

    ''' <summary>
    ''' The first file holds two lines, the data source path and then its query. The second holds
    ''' the active record and then the field-code view flag, both as integers.
    ''' </summary>
    Private dataSourceName As String = "regiq4-2-5.txt"
    Private dataSettingSourceName As String = "user-regiq4-2-5.txt"

    ''' <summary>
    ''' This must run after the document opens, because it uses the active document's MailMerge.
    ''' When isTask is true it returns before touching any files.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)

        MyBase.BeforeProject(isTask)

        Try
            Dim frm As fomExam = fomExam
            ' This folder is the same "backup\4-09" folder that AfterProject writes to through
            ' strHistoryFolderPath.
            Dim bkpath = IO.Path.Combine(GetHistoyFolderPath, "backup", "4-09")

            Dim strSrc As String = ""
            Dim strConfig As String = ""

            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim mm As Word.MailMerge = doc.MailMerge

            If isTask Then
                Return
            End If


            ' While the exam runs, state comes from the history backup. After it ends, it comes
            ' from the "4-09" folder in the study folder.
            If Not frm.ExamEnd Then
                strSrc = IO.Path.Combine(bkpath, dataSourceName)
                strConfig = IO.Path.Combine(bkpath, dataSettingSourceName)
            Else
                strSrc = IO.Path.Combine(path, "4-09", dataSourceName)
                strConfig = IO.Path.Combine(path, "4-09", dataSettingSourceName)
            End If


            'src は存在するか
            If IO.File.Exists(strSrc) Then
                'srcファイルからファイル名を読み込み
                Dim sr As String = ""
                Dim config As String = ""
                ' Both files are read as Shift_JIS because AfterProject writes them with that
                ' encoding. A missing line gives Nothing, which the IsNullOrEmpty checks below
                ' reject.
                Using r As IO.StreamReader = New IO.StreamReader(strSrc, System.Text.Encoding.GetEncoding("shift_jis"))
                    sr = r.ReadLine()
                    config = r.ReadLine()
                    r.Close()
                End Using

                ' At exam end outside review, a source in the study folder is redirected to the
                ' file of the same name in Result before its existence is checked.
                If frm.ExamEnd AndAlso Not _IsReview AndAlso sr = IO.Path.Combine(path, "divinglist.xlsx") Then
                    sr = sr.Replace(path, resultFolderPath)
                End If
                '必要なソースファイル名が取得できたときのみ実行
                If Not String.IsNullOrEmpty(sr) AndAlso File.Exists(sr) AndAlso Not String.IsNullOrEmpty(config) Then

                    ' Reconnects only at exam end outside review, and the document is saved so
                    ' the link persists.
                    If frm.ExamEnd AndAlso Not _IsReview Then
                        mm.OpenDataSource(sr, _
                         Format:=Missing.Value, _
                         ConfirmConversions:=Missing.Value, _
                         [ReadOnly]:=Missing.Value, _
                         LinkToSource:=Missing.Value, _
                         AddToRecentFiles:=Missing.Value, _
                         PasswordDocument:=Missing.Value, _
                         PasswordTemplate:=Missing.Value, _
                         Revert:=Missing.Value, _
                         WritePasswordDocument:=Missing.Value, _
                         WritePasswordTemplate:=Missing.Value, _
                         Connection:=Missing.Value, _
                         SQLStatement:=config, _
                         SQLStatement1:=Missing.Value, _
                         OpenExclusive:=Missing.Value, _
                         SubType:=Missing.Value)

                        doc.Save()
                    End If

                End If

            Else
                ' With no saved source file, the merge is linked to divinglist.xlsx in the current
                ' study folder. It uses a query over all rows of the "会員リスト" sheet.
                mm.OpenDataSource(IO.Path.Combine(StudyCurrentFolderPath, "divinglist.xlsx"), _
                 Format:=Missing.Value, _
                 ConfirmConversions:=Missing.Value, _
                 [ReadOnly]:=Missing.Value, _
                 LinkToSource:=Missing.Value, _
                 AddToRecentFiles:=Missing.Value, _
                 PasswordDocument:=Missing.Value, _
                 PasswordTemplate:=Missing.Value, _
                 Revert:=Missing.Value, _
                 WritePasswordDocument:=Missing.Value, _
                 WritePasswordTemplate:=Missing.Value, _
                 Connection:=Missing.Value, _
                 SQLStatement:="SELECT * FROM [会員リスト$]", _
                 SQLStatement1:=Missing.Value, _
                 OpenExclusive:=Missing.Value, _
                 SubType:=Missing.Value)

            End If

            ' Settings are applied even when the source was not reopened. A non-numeric line makes
            ' CInt throw, and the catch logs it, skipping the second setting.
            If IO.File.Exists(strConfig) Then
                Dim a = ""
                Dim b = ""
                Using r As IO.StreamReader = New IO.StreamReader(strConfig, System.Text.Encoding.GetEncoding("shift_jis"))
                    a = r.ReadLine()
                    b = r.ReadLine()
                    r.Close()
                End Using


                If Not String.IsNullOrEmpty(a) Then
                    mm.DataSource.ActiveRecord = CInt(a)
                End If
                If Not String.IsNullOrEmpty(b) Then
                    mm.ViewMailMergeFieldCodes = CInt(b)
                End If

            End If


        Catch ex As Exception
            ' Errors are logged rather than rethrown, so a failed reconnect still lets the project
            ' start.
            logger.Error(ex.ToString)
        End Try
    End Sub

    '解答操作
    Public Overrides Sub AfterProject(isTask As Boolean)

        ' Everything happens only when isTask is false. The merge state is read from the active
        ' document before CloseOffice, because those objects are gone afterwards.
        Dim frm As fomExam = fomExam
        Dim bkpath = IO.Path.Combine(strHistoryFolderPath, "4-09")
        Dim backupFolderDataSource = IO.Path.Combine(strHistoryFolderPath, "4-09_files")


        Dim strSrc As String = IO.Path.Combine(bkpath, dataSourceName)
        Dim strConfig As String = IO.Path.Combine(bkpath, dataSettingSourceName)


        Dim doc As Word.Document = _Word.App.ActiveDocument
        Dim docPath As String = doc.FullName()
        Dim mm As Word.MailMerge = doc.MailMerge
        ' An empty Name means no data source is attached. In that case the query stays empty, but
        ' both lines are still written.
        Dim sourceName As String = mm.DataSource.Name

        Dim sQuery = ""


        Dim themename As String = "会報誌配色.xml"
        Dim w_filePath As String = IO.Path.Combine(GetTemplatesDocumentThemesFolderPath(IsStoreOffice), "Theme Colors", themename)

        Dim resultFilePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result", themename)
        Dim strHistoryFile As String = IO.Path.Combine(strHistoryFolderPath, themename)
        If Not isTask Then

            If Not String.IsNullOrEmpty(sourceName) Then
                sQuery = mm.DataSource.QueryString
            End If
            If Not frm.ExamEnd Then
                'バックアップフォルダが存在するかを調べ、なければ作成する
                If Not Directory.Exists(bkpath) Then
                    Directory.CreateDirectory(bkpath)
                End If
                Dim a As Integer = mm.DataSource.ActiveRecord
                Dim b As Integer = mm.ViewMailMergeFieldCodes
                ' Writing with False overwrites the file, so only the latest state is kept. The
                ' order matters: ActiveRecord first, then ViewMailMergeFieldCodes, matching how
                ' BeforeProject reads them.
                Using w As IO.StreamWriter = New IO.StreamWriter(strConfig, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    w.WriteLine(a)
                    w.WriteLine(b)
                    w.Close()

                End Using

                Using w As IO.StreamWriter = New IO.StreamWriter(strSrc, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    w.WriteLine(sourceName)
                    w.WriteLine(sQuery)
                    w.Close()
                End Using

            End If

            ' Office is closed before the theme and template files are touched, so Word does not
            ' hold them.
            _App.CloseOffice(False)

            ' While the exam runs, the theme colour file is copied to history and then deleted
            ' from the themes folder and Result. After the exam, it is only deleted.
            If Not frm.ExamEnd Then
                If Not Directory.Exists(strHistoryFolderPath) Then
                    Directory.CreateDirectory(strHistoryFolderPath)
                End If
                If IO.File.Exists(w_filePath) Then
                    CopyFile(w_filePath, strHistoryFile)

                End If
                If IO.File.Exists(w_filePath) Then
                    File.Delete(w_filePath)
                End If
                If IO.File.Exists(resultFilePath) Then
                    File.Delete(resultFilePath)
                End If
            Else
                If IO.File.Exists(w_filePath) Then
                    File.Delete(w_filePath)
                End If
                If IO.File.Exists(resultFilePath) Then
                    File.Delete(resultFilePath)
                End If
            End If

            Dim studyPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
            Dim resultPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")


            ' Normal.dotm is swapped in two steps. The user's current template is first saved to
            ' "4-07_Answer", and only then overwritten from "4-07". Reversing the steps would lose
            ' the current template.
            Dim normalTemplateFromPath As String = GetTemplatesNormalFilePath(IsStoreOffice)

            Dim histroyFolder1 As String = IO.Path.Combine(strHistoryFolderPath, "4-07")
            Dim histroyFolderAnswer1 As String = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer")
            Dim resultFolder1 As String = IO.Path.Combine(resultPath, "4-07")
            Dim resultFolderAnswer1 As String = IO.Path.Combine(resultPath, "4-07_Answer")
            Dim normalOpenXmlPath As String = ""
            Dim normalOpenXmlPathAnswer = ""
            ' During the exam the sources are in history. After it ends they are in the study
            ' folder, whose paths are written with a literal backslash.
            If Not frm.ExamEnd Then
                normalOpenXmlPath = IO.Path.Combine(histroyFolder1, "Normal.dotm")
                normalOpenXmlPathAnswer = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer", "Normal.dotm")
            Else
                normalOpenXmlPath = IO.Path.Combine(studyPath, "4-07\Normal.dotm")
                normalOpenXmlPathAnswer = IO.Path.Combine(studyPath, "4-07_Answer\Normal.dotm")
            End If

            If Not frm.ExamEnd Then
                If IO.File.Exists(normalTemplateFromPath) Then
                    ' CreateDirectory does nothing if the folder already exists, so checking the
                    ' file rather than the folder is harmless here.
                    If Not IO.File.Exists(normalOpenXmlPathAnswer) Then
                        Dim folderpath4 As String = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer")
                        IO.Directory.CreateDirectory(folderpath4)
                    End If

                    CopyFile(normalTemplateFromPath, IO.Path.Combine(strHistoryFolderPath, "4-07_Answer", "Normal.dotm"))
                End If
            End If

            If IO.File.Exists(normalOpenXmlPath) Then
                CopyFile(normalOpenXmlPath, normalTemplateFromPath)
            End If

            ' After the exam, all four "4-07" folders in history and Result are removed. No
            ' template copies remain.
            If frm.ExamEnd Then
                If Directory.Exists(histroyFolder1) Then
                    Directory.Delete(histroyFolder1, True)
                End If
                If Directory.Exists(histroyFolderAnswer1) Then
                    Directory.Delete(histroyFolderAnswer1, True)
                End If
                If Directory.Exists(resultFolder1) Then
                    Directory.Delete(resultFolder1, True)
                End If
                If Directory.Exists(resultFolderAnswer1) Then
                    Directory.Delete(resultFolderAnswer1, True)
                End If
            End If


            ' The workbook backup folder is recreated empty each time. The source is copied only
            ' if it is divinglist.xlsx in the study folder. Matching is by exact path string, so a
            ' path that differs only in case is not matched.
            If Not frm.ExamEnd Then
                If Directory.Exists(backupFolderDataSource) Then
                    Directory.Delete(backupFolderDataSource, True)
                End If
                Directory.CreateDirectory(backupFolderDataSource)

                Dim unCheck = Directory.GetFiles(studyPath)
                For Each srv As String In unCheck
                    If srv = sourceName Then
                        If sourceName = IO.Path.Combine(studyPath, "divinglist.xlsx") Then
                            IO.File.Copy(srv, IO.Path.Combine(backupFolderDataSource, IO.Path.GetFileName(srv)), True)
                        End If
                    End If
                Next

                ' This is a separate pass after the copy, so the workbook is deleted only once its
                ' backup exists.
                Dim check = Directory.GetFiles(studyPath)
                For Each srv As String In check
                    If srv = sourceName Then
                        If sourceName = IO.Path.Combine(studyPath, "divinglist.xlsx") Then
                            IO.File.Delete(srv)
                        End If
                    End If
                Next

            End If


            ' Outside review at exam end, a merge linked to the Result copy of divinglist.xlsx
            ' causes the study macro document to be copied to Result.
            If frm.ExamEnd Then

                If Not _IsReview Then
                    Dim dirExistFolder As String = IO.Path.Combine(resultFolderPath, "4-09")
                    Dim dirExistFolder1 As String = IO.Path.Combine(resultFolderPath, "4-09_files")
                    Dim resultDataDivinglist As String = ""
                    If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                        resultDataDivinglist = "mogi4-project2.docm"
                    Else
                        resultDataDivinglist = "mogi4-09.docm"
                    End If


                    'DivinglistはResultフォルダに保存したい。
                    If sourceName = IO.Path.Combine(resultFolderPath, "divinglist.xlsx") Then

                        ' In random order, the Result copy gets ProjectIndex and an underscore as
                        ' a prefix. For example, index 2 gives "2_mogi4-project2.docm".
                        If Not _ExamQuest.IsRandom Then
                            CopyFile(IO.Path.Combine(studyPath, resultDataDivinglist), IO.Path.Combine(resultFolderPath, resultDataDivinglist))
                        Else
                            Dim w_filePath1 As String = IO.Path.Combine(resultFolderPath, _ExamQuest.ProjectIndex & "_" & resultDataDivinglist)
                            CopyFile(IO.Path.Combine(studyPath, resultDataDivinglist), w_filePath1)
                        End If

                    End If

                    ' Subfolders are deleted one by one and their errors ignored. The final
                    ' recursive delete of the folder itself is outside that Try.
                    If Directory.Exists(dirExistFolder) Then
                        For Each deletedirExistFolder As String In Directory.GetDirectories(dirExistFolder)
                            Try
                                Directory.Delete(deletedirExistFolder, True)
                            Catch ex As Exception

                            End Try

                        Next
                        Directory.Delete(dirExistFolder, True)
                    End If


                    If Directory.Exists(dirExistFolder1) Then
                        For Each deletedirExistFolder1 As String In Directory.GetDirectories(dirExistFolder1)
                            Try
                                Directory.Delete(deletedirExistFolder1, True)

                            Catch ex As Exception

                            End Try
                        Next

                        Directory.Delete(dirExistFolder1, True)

                    End If

                End If
            End If

        End If
    End Sub
    '前処理の戻し操作
    Public Overrides Sub AfterClose()


        ' Undoes everything AfterProject set up. The theme colour file and its backup are removed
        ' unconditionally.
        Dim frm As fomExam = fomExam
        Dim themename As String = "会報誌配色.xml"
        Dim w_filePath As String = IO.Path.Combine(GetTemplatesDocumentThemesFolderPath(IsStoreOffice), "Theme Colors", themename)
        Dim strHistoryFile As String = IO.Path.Combine(strHistoryFolderPath, themename)

        If IO.File.Exists(w_filePath) Then
            File.Delete(w_filePath)
        End If
        If IO.File.Exists(strHistoryFile) Then
            File.Delete(strHistoryFile)
        End If


        ' Normal.dotm is restored from history "4-07" only outside review, in project review mode,
        ' or for question 7. The "4-07_Answer" backup is removed first.
        If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 7 Then
            Dim normalTemplateFromPath As String = GetTemplatesNormalFilePath(IsStoreOffice)
            Dim histroyFolderAnswer1 As String = IO.Path.Combine(strHistoryFolderPath, "4-07_Answer")
            If Directory.Exists(histroyFolderAnswer1) Then
                Directory.Delete(histroyFolderAnswer1, True)
            End If

            If IO.File.Exists(IO.Path.Combine(strHistoryFolderPath, "4-07\Normal.dotm")) Then
                CopyFile(IO.Path.Combine(strHistoryFolderPath, "4-07\Normal.dotm"), normalTemplateFromPath)
            End If
        End If

        Dim sourceNamePath As String = IO.Path.Combine(path, "divinglist.xlsx")
        Dim strSrc As String = IO.Path.Combine(strHistoryFolderPath, "4-09", dataSourceName)
        Dim dataSourceFolder As String = IO.Path.Combine(strHistoryFolderPath, "4-09_files")
        Dim strConfig As String = IO.Path.Combine(strHistoryFolderPath, "4-09", dataSettingSourceName)

        ' The study copy of divinglist.xlsx and both state files are deleted. The next
        ' BeforeProject then falls back to linking the study folder's workbook.
        If IO.File.Exists(sourceNamePath) Then
            DeleteFile(sourceNamePath, 0)
        End If

        If IO.File.Exists(strSrc) Then
            DeleteFile(strSrc, 0)
        End If
        If IO.File.Exists(strConfig) Then
            DeleteFile(strConfig, 0)
        End If

        ' An error deleting the workbook backup folder is ignored so that cleanup can finish.
        If IO.Directory.Exists(dataSourceFolder) Then
            Try
                Directory.Delete(dataSourceFolder, True)
            Catch ex As Exception

            End Try

        End If


    End Sub

    ''' <summary>
    ''' Adds two results, one for the hyperlink colour and one for the theme file. A thrown
    ''' exception adds a false result instead.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim rslt As New clsResult

        logger.Info("QE01")

        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument

            Dim xD As New Xml.XmlDocument
            Dim nametable As Xml.XmlNameTable = xD.NameTable
            Dim xns As New Xml.XmlNamespaceManager(nametable)
            AddNamespace(xns)

            '■テーマの色
            xD.LoadXml(_Word.App.ActiveDocument.WordOpenXML)
            ' The second query starts with "//", so it returns the first clrScheme anywhere in the
            ' package XML, not only under the theme node. If either query returns nothing, the
            ' exception is caught and recorded as false.
            Dim themeClrScheme As Xml.XmlNode = xD.SelectSingleNode("//a:theme", xns).SelectSingleNode("//a:clrScheme", xns)
            Dim xn As Xml.XmlNode = themeClrScheme.SelectSingleNode("a:hlink/a:srgbClr", xns)
            If Not IsNothing(xn) Then
                ' The hyperlink colour must be an srgbClr whose val is checked with BeginWith
                ' against "D27D00". A scheme colour or a missing node fails.
                rslt.AddResult(BeginWith(xn.Attributes("val").Value, "D27D00"))
            Else
                rslt.AddResult(False)
            End If

            Dim themeName As String = themeClrScheme.Attributes("name").Value
            Dim themeFile As String = IO.Path.Combine(GetDocumentThemesThemeColorsPath(IsStoreOffice), themeName & ".xml")

            ' Only the expected scheme name or a name matching "ユーザー定義 N" is accepted. For
            ' example, a scheme named "ユーザー定義 3" checks for "ユーザー定義 3.xml" in the Theme Colors
            ' folder. Any other name fails.
            If themeName = "会報誌配色" Then
                rslt.AddResult(IO.File.Exists(themeFile))
            ElseIf System.Text.RegularExpressions.Regex.IsMatch(themeName & ".xml", "ユーザー定義 [0-9]+.xml") Then
                rslt.AddResult(IO.File.Exists(themeFile))
            Else
                rslt.AddResult(False)
            End If

            doc.UndoClear()
        Catch ex As Exception
            ' The failure is logged only as a warning code, and the exception details are not
            ' recorded.
            logger.Warn("QE03")
            rslt.AddResult(False)
        End Try

        logger.Info("QE02")

        Return rslt.IsRight
    End Function
End Class

' Handles a question that saves a style set into the Office QuickStyles folder and sets Italian as
' an editing language. AfterProject closes Office, keeps a history\backup copy of the style-set
' template while the exam is running, and deletes the live template. Once the exam has ended it
' also deletes the Result copy, and it removes the it-IT preference value when isTask is False.
' AfterClose repeats these deletions under review-mode conditions keyed to questions 11 and 14.
' Mark passes when the template exists in the QuickStyles folder.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_11
    Inherits Q5_Pj5Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ511")

    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim sStudyDocumentsFilderPath As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                clsMos._StudyDocumentsFolderName,
                clsMos._StudyFolderName)

        Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

        'スタイルフォルダーに存在するdotxファイルを対象とした場合
        Dim backupFilePath As String = Path.Combine(clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice), "旅行しおり.dotx")

        Dim quickStyleFolderPath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
        Dim exam = fomExam
        Dim resultFilePath As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result"), "旅行しおり.dotx")

        ' Office is closed on every call, task or not, before any file is touched.
        _App.CloseOffice(False)
        Dim baseFolderPath As String

        If exam.ExamEnd Then
            baseFolderPath = Path.Combine(sStudyDocumentsFilderPath, "QuickStyles")
        Else
            baseFolderPath = Path.Combine(historyFolderPath, "QuickStyles")
        End If

        ' The backup copy is taken only while the exam is running; the live template is deleted in
        ' both cases.
        If exam.ExamEnd = False Then
            If Directory.Exists(historyFolderPath) = False Then
                Directory.CreateDirectory(historyFolderPath)
            End If

            'スタイルフォルダーに存在するdotxファイルを対象とした場合
            Dim copiedFileName As String = "旅行しおり.dotx"
            Dim copiedFilePath As String = Path.Combine(historyFolderPath, copiedFileName)
            If File.Exists(backupFilePath) Then
                clsCommon.CopyFile(backupFilePath, copiedFilePath)
            End If
        End If
        If File.Exists(backupFilePath) Then
            clsCommon.DeleteFile(backupFilePath, 0)
        End If

        ' After the exam, the copy of the template under the Result folder on the desktop is also
        ' removed.
        If exam.ExamEnd Then
            If File.Exists(resultFilePath) Then
                clsCommon.DeleteFile(resultFilePath, 0)
            End If
        End If

        ' The it-IT value is removed here only for non-task calls; Q5_14 clears the same value for
        ' task calls.
        If isTask = False Then
            clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "it-IT")
        End If
    End Sub

    Public Overrides Sub AfterClose()
        ' Base cleanup runs first, then Office is closed before any file is deleted; any error
        ' below is swallowed.
        MyBase.AfterClose()
        Dim sStudyDocumentsFilderPath As String = Path.Combine(
           Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
           clsMos._StudyDocumentsFolderName,
           clsMos._StudyFolderName)
        Dim historyFolderPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")

        Dim resourceFolderPath As String = clsMosBase.GetResourcesFolderPath(5)
        _App.CloseOffice(False)
        Try
            ' The template and its backup are deleted outside review, in project review, or when
            ' question 11 is reviewed.
            If Me._IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse (_ExamQuest.QuestNo = 11) Then
                'スタイルフォルダーに存在するdotxファイルを対象とした場合
                Dim backupFileName As String = "旅行しおり.dotx"
                Dim backupFilePath As String = Path.Combine(clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice), backupFileName)

                If File.Exists(backupFilePath) Then
                    clsCommon.DeleteFile(backupFilePath, 0)
                End If

                If File.Exists(Path.Combine(historyFolderPath, backupFileName)) Then
                    clsCommon.DeleteFile(Path.Combine(historyFolderPath, backupFileName), 0)
                End If
            End If
            ' The it-IT value is cleared under the same rule but keyed to question 14, so
            ' reviewing question 11 alone leaves it in place.
            If Me._IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse (_ExamQuest.QuestNo = 14) Then
                clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "it-IT")
            End If

        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()

        logger.Info("QE01")

        'main
        Try
            Dim filePath As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName), _Word.App.ActiveDocument.Name)
            Dim activeDoc As Document = _Word.App.ActiveDocument

            Dim quickStyleFolderPath As String = clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice)
            ' Only existence is tested: any file of that name in the QuickStyles folder passes,
            ' whatever its content.
            If File.Exists(Path.Combine(quickStyleFolderPath, "旅行しおり.dotx")) Then
                ret.AddResult(True)
            Else
                ret.AddResult(False)
            End If
            ' The undo history is cleared after the check.
            activeDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try


        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function

End Class

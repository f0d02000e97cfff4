Imports System.IO
Imports System.Xml
Imports log4net
Imports Word = Microsoft.Office.Interop.Word
Public Class Q2_01 : Inherits Q2_Pj1Base
    ''' <summary>
    ''' Logger named LQ201. Mark writes the QE codes here, and BeforeProject and AfterProject write
    ''' full exception text on failure.
    ''' </summary>
    Dim logger As ILog = LogManager.GetLogger("LQ201")

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Called before opening a project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Any exception is logged and ends the setup, so the study folder may be left without the
        ' practice document.
        Try
            'Base Call
            MyBase.BeforeProject(isTask)

            ' For a task only the base setup runs. The selection move and the document copy happen
            ' only for a project.
            If isTask = True Then
                Return
            End If

            'Base Call
            MyBase.BeforeProject(isTask)

            ' Move the selection in the Word document.
            Dim objWordSelection As Word.Selection = _Word.App.Selection
            ' Unit 1 is wdCharacter, so this collapses the current selection and moves the
            ' insertion point one character.
            objWordSelection.Move(1)

            ' The desktop study folder that receives the practice file. AfterProject and
            ' AfterClose delete the file from this same path, so the copy lasts only for one
            ' project run.
            Dim examFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            ' Resource set 2 holds the original .docm copied below.
            Dim folderPath As String = clsMosBase.GetResourcesFolderPath(2)

            Dim form As fomExam = My.Forms.fomExam
            Dim fileName As String
            Dim sourcePath As String
            Dim destPath As String

            fileName = "移住案内原本.docm"
            backupFolder = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            sourcePath = Path.Combine(folderPath, fileName)
            destPath = Path.Combine(examFilePath, fileName)
            clsCommon.CopyFile(sourcePath, destPath)

        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Called after saving a Project
    ''' </summary>
    ''' <param name="isTask">Task or Project</param>
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Office is closed before anything else so Word no longer has Normal.dotm or the building
        ' block template loaded when they are copied or deleted below.
        _App.CloseOffice(False)

        'Base Call
        Try
            MyBase.AfterProject(isTask)

            Dim form As fomExam = My.Forms.fomExam
            Dim studyFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            ' The Result folder under the study documents folder holds the per-question output
            ' folders 2-01 and 2-01_Answer, which are removed at exam end.
            Dim studyOutputFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

            Dim sourceFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
            Dim question_Folder As String = Path.Combine(studyOutputFolder, "2-01")
            Dim question_Answer_Folder As String = Path.Combine(studyOutputFolder, "2-01_Answer")
            Dim backup_Folder As String = Path.Combine(backupFolder, "2-01")
            Dim backup_Answer_Folder As String = Path.Combine(backupFolder, "2-01_Answer")

            Dim destFile As String = ""

            ' While the exam is still running, the current Normal.dotm is saved into
            ' backup\2-01_Answer before it is replaced. AfterClose deletes that saved copy again.
            If form.ExamEnd = False Then
                If File.Exists(sourceFile) Then
                    clsCommon.CopyFile(sourceFile, Path.Combine(backup_Answer_Folder, "Normal.dotm"))
                End If
            End If

            ' Picks where the replacement Normal.dotm comes from: backup\2-01 during the exam, or
            ' the 2-01 subfolder of the study folder once the exam has ended. If that file is
            ' missing, the live Normal.dotm is left unchanged.
            If form.ExamEnd = False Then
                destFile = Path.Combine(backup_Folder, "Normal.dotm")
            Else
                destFile = Path.Combine(studyFolder, "2-01\Normal.dotm")
            End If

            If File.Exists(destFile) Then
                clsCommon.CopyFile(destFile, sourceFile)
            End If

            ' At exam end all four per-question folders are deleted recursively, so a later run
            ' finds no backup or result for 2-01.
            If form.ExamEnd = True Then
                If Directory.Exists(backup_Folder) Then
                    Directory.Delete(backup_Folder, True)
                End If

                If Directory.Exists(backup_Answer_Folder) Then
                    Directory.Delete(backup_Answer_Folder, True)
                End If

                If Directory.Exists(question_Folder) Then
                    Directory.Delete(question_Folder, True)
                End If

                If Directory.Exists(question_Answer_Folder) Then
                    Directory.Delete(question_Answer_Folder, True)
                End If
            End If

            ' The Building Blocks move and the .docm removal run only for a project. A task stops
            ' here.
            If isTask = True Then
                Return
            End If

            _App.CloseOffice(False)

            Dim sourceFileName As String
            Dim fileName As String

            sourceFileName = "Building Blocks Taiken.dotx"

            sourceFile = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), sourceFileName)

            If form.ExamEnd = False Then
                destFile = Path.Combine(backupFolder, sourceFileName)
            Else
                destFile = Path.Combine(studyFolder, sourceFileName)
            End If

            ' The template is moved rather than copied. It is saved to the backup folder, or to
            ' the study folder at exam end, and is then deleted from the building blocks folder.
            If File.Exists(sourceFile) Then
                clsCommon.CopyFile(sourceFile, destFile)
                clsCommon.DeleteFile(sourceFile, 0)
            End If

            destFile = Path.Combine(studyOutputFolder, sourceFileName)

            ' At exam end the copy left in the Result folder is also removed.
            If form.ExamEnd = True Then
                If File.Exists(destFile) Then clsCommon.DeleteFile(destFile, 0)
            End If

            fileName = "移住案内原本.docm"
            sourceFile = Path.Combine(studyFolder, fileName)

            ' Removes the practice copy that BeforeProject placed in the study folder.
            If (File.Exists(sourceFile)) Then
                clsCommon.DeleteFile(sourceFile, 0)
            End If
        Catch ex As Exception
            ' A failure stops the remaining steps at that point, and copies or deletions already
            ' done are not undone.
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Called after closing a project
    ''' </summary>
    Public Overrides Sub AfterClose()
        'Base Call
        Try
            ' Exceptions in this method are discarded without logging, so a failed step silently
            ' skips everything after it.
            MyBase.AfterClose()

            Dim examFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim folderPath As String = clsMosBase.GetResourcesFolderPath(2)
            Dim backupFolder As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

            _App.CloseOffice(False)
            ' Normal.dotm is handled when not reviewing, when reviewing the whole project, or when
            ' reviewing question 1. The answer backup is deleted first, then backup\2-01 is copied
            ' over the live template. Nothing is copied back if that backup is absent.
            If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 1 Then

                Dim sourceFile As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
                Dim backupFolder1 As String = Path.Combine(backupFolder, "2-01")
                Dim backupFolder2 As String = Path.Combine(backupFolder, "2-01_Answer")

                If File.Exists(Path.Combine(backupFolder2, "Normal.dotm")) = True Then
                    clsCommon.DeleteFile(Path.Combine(backupFolder2, "Normal.dotm"), 0)
                End If

                If File.Exists(Path.Combine(backupFolder1, "Normal.dotm")) = True Then
                    clsCommon.CopyFile(Path.Combine(backupFolder1, "Normal.dotm"), sourceFile)
                End If
            End If

            ' The same rule applies to the building block template, but for question 2. Both the
            ' live Building Blocks Taiken.dotx and its backup copy are deleted.
            If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 2 Then
                Dim sourceFile As String
                Dim destFile As String

                sourceFile = Path.Combine(clsMos.GetDocumentBuildingBlocksFolderPath(clsCommon.IsStoreOffice), "Building Blocks Taiken.dotx")
                destFile = Path.Combine(backupFolder, "Building Blocks Taiken.dotx")

                If File.Exists(sourceFile) = True Then
                    clsCommon.DeleteFile(sourceFile, 0)
                End If

                If File.Exists(destFile) = True Then
                    clsCommon.DeleteFile(destFile, 0)
                End If
            End If

            ' The practice .docm is removed from the study folder whatever the review state.
            Dim sourceDataFileName = "移住案内原本.docm"
            Dim sourceFileName = Path.Combine(examFilePath, sourceDataFileName)

            If (File.Exists(sourceFileName)) Then
                clsCommon.DeleteFile(sourceFileName, 0)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks two things: shadow formatting on five label paragraphs in the active document, and a
    ''' style named 項目名 in the unpacked Normal.dotm. Returns objResult.IsRight over the results
    ''' added.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim objResult As New clsResult
        Dim xmlFolderPath As String = ""
        Dim templatexFilePath As String = ""

        logger.Info("QE01")

        Try
            Dim app As Word.Application = _Word.App
            Dim doc As Word.Document = Nothing

            doc = app.ActiveDocument
            Dim paras As Word.Paragraphs = doc.Paragraphs
            Dim countPara As Integer = paras.Count
            Dim count As Integer = 0

            ' Paragraphs are 1-based. For each paragraph that starts with one of five labels, the
            ' label's last character is tested, for example Characters(5) for the five-character
            ' 募集世帯数 and Characters(2) for 費用. That character needs Font.Shadow 0, TextShadow type
            ' msoShadow21 and the font ＭＳ Ｐゴシック.
            For n As Integer = 1 To countPara
                Dim text As String
                text = paras(n).Range.Text

                If (text.StartsWith("募集世帯数")) AndAlso paras(n).Range.Characters(5).Font.Shadow = 0 AndAlso paras(n).Range.Characters(5).Font.TextShadow.Type = Microsoft.Office.Core.MsoShadowType.msoShadow21 AndAlso paras(n).Range.Characters(5).Font.Name = "ＭＳ Ｐゴシック" Then
                    count += 1
                ElseIf (text.StartsWith("滞在期間")) AndAlso paras(n).Range.Characters(4).Font.Shadow = 0 AndAlso paras(n).Range.Characters(4).Font.TextShadow.Type = Microsoft.Office.Core.MsoShadowType.msoShadow21 AndAlso paras(n).Range.Characters(4).Font.Name = "ＭＳ Ｐゴシック" Then
                    count += 1
                ElseIf (text.StartsWith("費用")) AndAlso paras(n).Range.Characters(2).Font.Shadow = 0 AndAlso paras(n).Range.Characters(2).Font.TextShadow.Type = Microsoft.Office.Core.MsoShadowType.msoShadow21 AndAlso paras(n).Range.Characters(2).Font.Name = "ＭＳ Ｐゴシック" Then
                    count += 1
                ElseIf (text.StartsWith("応募期限")) AndAlso paras(n).Range.Characters(4).Font.Shadow = 0 AndAlso paras(n).Range.Characters(4).Font.TextShadow.Type = Microsoft.Office.Core.MsoShadowType.msoShadow21 AndAlso paras(n).Range.Characters(4).Font.Name = "ＭＳ Ｐゴシック" Then
                    count += 1
                ElseIf (text.StartsWith("詳細・申込")) AndAlso paras(n).Range.Characters(5).Font.Shadow = 0 AndAlso paras(n).Range.Characters(5).Font.TextShadow.Type = Microsoft.Office.Core.MsoShadowType.msoShadow21 AndAlso paras(n).Range.Characters(5).Font.Name = "ＭＳ Ｐゴシック" Then
                    count += 1
                End If
                ' The count is not kept per label, so two qualifying paragraphs with the same
                ' label both add 1. The loop stops once five are found, and the check passes only
                ' when count is exactly 5. For example, four qualifying labels add False.
                If count = 5 Then
                    Exit For
                End If
            Next
            objResult.AddResult(count = 5)

            ' The active document's flat OpenXML is parsed here only to supply the name table for
            ' the namespace manager used on the template's styles.xml.
            Dim xmlDocument As New XmlDocument()
            xmlDocument.LoadXml(doc.WordOpenXML)
            Dim xmlDocumentAnswer As New XmlDocument()
            xmlDocument.LoadXml(doc.WordOpenXML)
            Dim xmlNodetable As XmlNameTable = xmlDocument.NameTable

            Dim xmlnsManagerAnswer As New XmlNamespaceManager(xmlNodetable)
            clsXml.AddNamespace(xmlnsManagerAnswer)
            ' xmlFolderPath is the folder that holds the unpacked parts of Normal.dotm. If it is
            ' empty, the style check is skipped and only the shadow result counts.
            xmlFolderPath = clsWordQuest.WriteWordXML(clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice))
            templatexFilePath = clsMos.GetTemplatesNormalFileExpandPath(clsCommon.IsStoreOffice)
            If xmlFolderPath.Length > 0 Then
                xmlDocumentAnswer.LoadXml(My.Computer.FileSystem.ReadAllText(Path.Combine(xmlFolderPath, "word\styles.xml")))
                ' The first w:style whose w:name value is 項目名 adds a False result, and Exit For
                ' keeps it to one. A style element without a w:name child throws, and the catch
                ' below also adds False.
                Dim nodeList As XmlNodeList = xmlDocumentAnswer.SelectNodes("//w:style", xmlnsManagerAnswer)

                For Each selectedNode As XmlNode In nodeList
                    If selectedNode.Item("w:name").Attributes("w:val").Value = "項目名" Then
                        objResult.AddResult(False)
                        Exit For
                    End If

                Next
            End If

            doc.UndoClear()
        Catch ex As Exception
            ' Any exception, including a missing or unreadable styles.xml, counts as one False
            ' result.
            logger.Warn("QE03")
            objResult.AddResult(False)
        Finally
            ' Finally runs even when marking throws, so the unpacked template files are removed on
            ' every path.
            clsWordQuest.DeleteWordXML(xmlFolderPath, templatexFilePath)
        End Try
        logger.Info("QE02")
        Return objResult.IsRight
    End Function

End Class

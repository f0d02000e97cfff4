' Prepares, saves and grades a Word task whose documents live in a study folder on the desktop,
' with copies kept in a backup folder under the history folder. BeforeProject first calls
' readFromXML to recover the name of the document last worked on, restores missing files from
' backup and opens one document in Word with a fixed opening password. AfterProject and Mark
' record the active document name through writeToXML and move working files into backup. The state
' they share is userfileName plus settingBackup.xml, whose root/Exam2_Project3/Task1/fileName
' element keeps that name between sessions. AfterClose deletes the working and backup files and
' empties Task1, and Mark adds the reopened document's HasPassword to its result.
Imports System.IO
Imports System.Security.Permissions
Imports System.Xml
Imports log4net
Imports Microsoft.Office.Interop


Public Class Q2_09
        Inherits Q2_Pj3Base

        ''' <summary>
        ''' Mark writes its start, warning and end markers through this logger.
        ''' </summary>
        Private logger As ILog = LogManager.GetLogger("LQ209")
        ''' <summary>
        ''' Name of the document recorded in or read from settingBackup.xml; readFromXML leaves it
        ''' unchanged when no fileName element is found, so it can still hold a value from an
        ''' earlier call.
        ''' </summary>
        Private userfileName As String = ""

    ''' <summary>
    ''' Files are restored into the desktop study folder (_folderpath), while the project file paths
    ''' used for opening come from StudyCurrentFolderPath.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Dim _folderpath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim backupFolderPath = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        Dim frm As fomExam = fomExam
        Dim wordfile As String = "移住体験.docx"

        Dim wordFilePath As String = ""
        Dim wordBackupPath As String = ""
        Dim hasxml As Boolean = False

        Dim CurrentpjtFileName As String = ""

        ' Or evaluates both sides; a normal run or a whole-project review uses the project3 file,
        ' and any other review mode uses the single-question 09 file.
        If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            CurrentpjtFileName = "mogi2-project3.docx"
        Else
            CurrentpjtFileName = "mogi2-09.docx"
        End If


        ' Besides returning whether a file name was recorded, this sets userfileName and, while
        ' the exam runs, moves any settingBackup.xml found in the study folder into the backup
        ' folder.
        hasxml = readFromXML()
        Dim wordCurrent As String = System.IO.Path.Combine(_folderpath, wordfile)
        Dim wordBackup As String = System.IO.Path.Combine(backupFolderPath, wordfile)

        If hasxml Then
            wordFilePath = IO.Path.Combine(_folderpath, userfileName)
            wordBackupPath = IO.Path.Combine(backupFolderPath, userfileName)
            ' The recorded file is copied back only when it is missing from the study folder, so
            ' an existing working copy is not overwritten; when no backup copy exists, hasxml is
            ' cleared and the recorded name is not used for opening.
            If (IO.File.Exists(wordBackupPath) = True) Then
                If (IO.File.Exists(wordFilePath) = False) Then
                    clsCommon.CopyFile(wordBackupPath, wordFilePath)
                End If
            Else
                hasxml = False

            End If
        End If

        '試験途中と解答ファイルがある場合はコピーを実施する。
        If (IO.File.Exists(wordBackup) = True AndAlso IO.File.Exists(wordCurrent) = False) Then
            clsCommon.CopyFile(wordBackup, wordCurrent)
        End If
        Dim pjtCurrent As String = System.IO.Path.Combine(_folderpath, CurrentpjtFileName)
        Dim pjtBackup As String = System.IO.Path.Combine(backupFolderPath, CurrentpjtFileName)
        ' When the recorded name equals the project file, the same backup-to-study copy was
        ' already done above, so it is skipped here.
        If (userfileName <> CurrentpjtFileName AndAlso IO.File.Exists(pjtBackup) = True AndAlso IO.File.Exists(pjtCurrent) = False) Then
            clsCommon.CopyFile(pjtBackup, pjtCurrent)
        End If
        ' Any document already open is closed before one of the files below is opened.
        _App.CloseFile()
        Dim CurrentFilePath As String = ""
        Dim dataFilePath As String = ""
        Dim examFilePath As String = ""

        ' Three paths per mode: the working copy, the pristine original under the application
        ' folder's data directory, and the backup copy.
        If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            CurrentFilePath = IO.Path.Combine(StudyCurrentFolderPath, "mogi2-project3.docx")
            dataFilePath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data\2\mogi2-project3.docx")
            examFilePath = IO.Path.Combine(backupFolderPath, "mogi2-project3.docx")
        Else
            CurrentFilePath = IO.Path.Combine(StudyCurrentFolderPath, "mogi2-09.docx")
            dataFilePath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data\2\examfile\2-09.docx")
            examFilePath = IO.Path.Combine(backupFolderPath, "mogi2-09.docx")
        End If

        '試験終了時以外は、試験結果を表示しないように設定
        If frm.ExamEnd = False Then

            ' Opening prefers the word file in the study folder, then the recorded file, then the
            ' project file; each open passes the fixed password as the PasswordDocument argument.
            Try
                If IO.File.Exists(wordCurrent) Then
                    _Word.App.Documents.Open(wordCurrent, , , , "2024")

                ElseIf hasxml Then
                    _Word.App.Documents.Open(wordFilePath, , , , "2024")

                Else
                    _Word.App.Documents.Open(CurrentFilePath, , , , "2024")

                End If
            Catch ex As Exception
                ' If the failed open targeted a restored file, the exam list form is disposed when
                ' visible and the file is handed to _App.OpenFile, preferring the recorded file;
                ' otherwise the project file is overwritten from the data copy and opened again,
                ' and a failure there leaves the method with the exception.
                If IO.File.Exists(wordCurrent) OrElse hasxml Then
                    If frm.ExamListForm.Visible Then
                        frm.ExamListForm.Dispose()
                    End If
                    _App.OpenFile(If(hasxml, wordFilePath, wordCurrent))

                Else

                    clsCommon.CopyFile(dataFilePath, CurrentFilePath)

                    _Word.App.Documents.Open(CurrentFilePath, , , , "2024")

                End If
            End Try

            ' Makes sure the project file exists in the working folder afterwards, preferring the
            ' backup copy over the pristine data file.
            If IO.File.Exists(CurrentFilePath) = False Then
                If System.IO.File.Exists(examFilePath) = True Then
                    clsCommon.CopyFile(examFilePath, CurrentFilePath)
                Else
                    clsCommon.CopyFile(dataFilePath, CurrentFilePath)

                End If

            End If

            '開いているファイルが1つ以上あったら閉じられないようにする
            If _Word.App.Documents.Count <> 0 Then
                _App.CanNotClose()

            End If
        Else
            ' After the exam has ended only the word file is tried, falling back to a fresh copy
            ' of the project file from the data folder.
            Try
                _Word.App.Documents.Open(wordCurrent, , , , "2024")

            Catch ex As Exception
                clsCommon.CopyFile(dataFilePath, CurrentFilePath)

                _Word.App.Documents.Open(CurrentFilePath, , , , "2024")

            End Try

        End If

        '既に開いているファイルが無ければ処理を終了する
        If _Word.App.Documents.Count <> 0 Then
            ' AfterLoad runs before the base BeforeProject, and both run only when at least one
            ' document ended up open.
            MyBase.AfterLoad(True)
            MyBase.BeforeProject(isTask)

        End If

    End Sub
    ''' <summary>
    ''' While the exam runs and a document is open, records the active document name, closes it and
    ''' moves the working files into backup; otherwise, once the exam has ended, removes the XML and
    ''' the recorded result file from the Result folder.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim _folderpath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim backupFolderPath = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim resultFolderPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")
        Dim wordfile As String = "移住体験.docx"

        Dim wordCurrent As String = System.IO.Path.Combine(_folderpath, wordfile)
        Dim wordBackup As String = System.IO.Path.Combine(backupFolderPath, wordfile)


        Dim frm As fomExam = fomExam


        If frm.ExamEnd = False AndAlso _Word.App.Documents.Count <> 0 Then
            '試験中なら、バックアップを作成する。
            userfileName = _Word.App.ActiveDocument.Name
            ' writeToXML reads userfileName, so it is set just before this call and before
            ' CloseFile closes the active document.
            writeToXML()
            _App.CloseFile()

            Dim CurrentFilePath As String = IO.Path.Combine(StudyCurrentFolderPath, userfileName)
            Dim backupFilePath As String = IO.Path.Combine(backupFolderPath, userfileName)

            ' The word file is moved: any old backup is deleted, the working file is copied over,
            ' then removed from the study folder, so the next BeforeProject restores it from
            ' backup.
            If IO.File.Exists(wordCurrent) Then
                If IO.File.Exists(wordBackup) Then
                    clsCommon.DeleteFile(wordBackup, 0)
                End If

                'バックアップにコピーする
                clsCommon.CopyFile(wordCurrent, wordBackup)

                '作業中ファイルを削除する
                clsCommon.DeleteFile(wordCurrent, 0)

            ElseIf IO.File.Exists(CurrentFilePath) Then
                ' The net effect of these steps is that the backup is replaced by a fresh copy of
                ' the recorded file; unlike the word file, the working copy stays in place.
                If File.Exists(backupFilePath) Then
                    clsCommon.CopyFile(CurrentFilePath, backupFilePath)
                    clsCommon.DeleteFile(backupFilePath, 0)
                End If
                clsCommon.CopyFile(CurrentFilePath, backupFilePath)
            End If
        Else

            ' Reached when the exam has ended or when no document is open; with no document open
            ' and the exam still running, nothing is done.
            Dim xmlfile As String = "settingBackup.xml"
            Dim xmlFilePath As String = IO.Path.Combine(resultFolderPath, xmlfile)
            If frm.ExamEnd Then
                If IO.File.Exists(xmlFilePath) Then
                    clsCommon.DeleteFile(xmlFilePath, 0)
                End If

                ' The word file and the project3 file are excluded, so only another recorded
                ' document is removed from the Result folder.
                If userfileName <> wordfile AndAlso userfileName <> "mogi2-project3.docx" Then

                    Dim resultFile As String = IO.Path.Combine(resultFolderPath, userfileName)

                    If IO.File.Exists(resultFile) Then
                        clsCommon.DeleteFile(resultFile, 0)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes the word file and the current mode's project file from both working and backup
    ''' folders, then the recorded file, and finally empties Task1 so the next readFromXML finds no
    ''' fileName.
    ''' </summary>
    Public Overrides Sub AfterClose()
        MyBase.AfterClose()
        _App.CloseOffice(False)
        Dim _folderpath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim backupFolderPath = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        Dim wordCurrent As String = IO.Path.Combine(_folderpath, "移住体験.docx")
        Dim wordBackup As String = IO.Path.Combine(backupFolderPath, "移住体験.docx")

        Dim pjtfile As String = ""
        Dim pjtCurrent As String
        Dim pjtBackup As String

        '論点ファイルチェック
        If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            pjtfile = "mogi2-project3.docx"
        Else
            pjtfile = "mogi2-09.docx"
        End If
        pjtCurrent = IO.Path.Combine(StudyCurrentFolderPath, pjtfile)
        pjtBackup = IO.Path.Combine(backupFolderPath, pjtfile)


        If (IO.File.Exists(wordCurrent) = True) Then
            clsCommon.DeleteFile(wordCurrent, 0)
        End If
        If (IO.File.Exists(wordBackup) = True) Then
            clsCommon.DeleteFile(wordBackup, 0)
        End If
        If (IO.File.Exists(pjtCurrent) = True) Then
            clsCommon.DeleteFile(pjtCurrent, 0)
        End If
        If (IO.File.Exists(pjtBackup) = True) Then
            clsCommon.DeleteFile(pjtBackup, 0)
        End If
        ' readFromXML sets userfileName from the backup XML, or from the study-folder XML once the
        ' exam has ended; the recorded working and backup files are deleted only when it finds a
        ' fileName.
        If (readFromXML()) Then
            '作業中ファイルの削除
            Dim wordFileName As String = IO.Path.Combine(StudyCurrentFolderPath, userfileName)
            Dim wordBackupName As String = IO.Path.Combine(backupFolderPath, userfileName)
            If (IO.File.Exists(wordFileName) = True) Then
                clsCommon.DeleteFile(wordFileName, 0)
            End If
            If (IO.File.Exists(wordBackupName) = True) Then
                clsCommon.DeleteFile(wordBackupName, 0)
            End If
        End If
        Dim xmlfile As String = "settingBackup.xml"
        Dim xmlFilePath As String = IO.Path.Combine(backupFolderPath, xmlfile)
        'XMLドキュメントを初期化
        Dim doc As New XmlDocument()
        Dim rootNode As XmlNode = Nothing
        Dim exam2Node As XmlNode = Nothing
        Dim taskNode As XmlNode = Nothing

        ' Only the Task1 element is cleared; root and Exam2_Project3 stay, so writeToXML later
        ' reuses them.
        If IO.File.Exists(xmlFilePath) Then
            'XMLファイルを読み込む
            doc.LoadXml(My.Computer.FileSystem.ReadAllText(xmlFilePath))
            '指定したノードを取得

            rootNode = doc.SelectSingleNode("root")
            exam2Node = rootNode.SelectSingleNode("Exam2_Project3")
            If IsNothing(exam2Node) = False Then
                taskNode = exam2Node.SelectSingleNode("Task1")
            End If
            If IsNothing(taskNode) = False Then
                ' RemoveAll drops the fileName child and any attributes, and the emptied tree is
                ' saved back to the same file.
                taskNode.RemoveAll()

                doc.Save(xmlFilePath)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Grades whether the document is password-protected; each failed step adds a False entry to
    ''' result, and the returned verdict comes from result.IsRight.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim result = New clsResult()
        Dim logTitle As String = "QE"
        Dim wordfile As String = "移住体験.docx"
        logger.Info($"{logTitle}01")
        Try

            Dim _folderpath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)

            Dim wordCurrent As String = IO.Path.Combine(StudyCurrentFolderPath, wordfile)

            Dim frm As fomExam = fomExam

            Dim pjtPath As String = ""
            Dim expjtPath As String = ""

            ' A missing word file in the working folder adds a False entry, but grading continues.
            If IO.File.Exists(wordCurrent) = False Then
                result.AddResult(False)
            End If

            If _Word.App.Documents.Count <> 0 Then

                Dim doc As Word.Document = _Word.App.ActiveDocument
                ' Same mode choice as BeforeProject; these paths are only used to restore and open
                ' the project file if reopening the word file fails after the exam.
                If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    pjtPath = IO.Path.Combine(StudyCurrentFolderPath, "mogi2-project3.docx")
                    expjtPath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data\2\mogi2-project3.docx")
                Else
                    pjtPath = IO.Path.Combine(StudyCurrentFolderPath, "mogi2-09.docx")
                    expjtPath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data\2\examfile\2-09.docx")
                End If

                ' During the exam the active document name is recorded first, then the word file,
                ' when present, is closed and reopened with the password.
                If frm.ExamEnd = False Then
                    userfileName = doc.Name
                    writeToXML()

                    If System.IO.File.Exists(wordCurrent) Then
                        _App.CloseFile()

                        Try
                            _Word.App.Documents.Open(wordCurrent, , , , "2024")
                        Catch ex As Exception
                            ' On a failed reopen the file is handed to _App.OpenFile and a False
                            ' entry is added.
                            _App.OpenFile(wordCurrent)
                            result.AddResult(False)
                        End Try

                        '開いているファイルが1つ以上あったら閉じられないようにする
                        If _Word.App.Documents.Count <> 0 Then
                            _App.CanNotClose()
                        End If
                    End If
                Else
                    ' After the exam the word file is reopened and its HasPassword is added; if
                    ' that fails, the project file is reset from the data copy and opened instead.
                    Try
                        _App.CloseFile()

                        Dim doc1 As Word.Document = _Word.App.Documents.Open(wordCurrent, , , , "2024")

                        result.AddResult(doc1.HasPassword)
                    Catch ex As Exception
                        clsCommon.CopyFile(expjtPath, pjtPath)

                        _Word.App.Documents.Open(pjtPath, , , , "2024")

                    End Try

                End If
                ' Adds the active document's HasPassword; after a successful reopen at exam end
                ' this is a second entry for the same word file, and with nothing open a False
                ' entry is added.
                If _Word.App.Documents.Count <> 0 Then
                    doc = _Word.App.ActiveDocument

                    result.AddResult(doc.HasPassword)
                Else
                    result.AddResult(False)
                End If
            Else
                result.AddResult(False)

            End If

        Catch ex As Exception
            logger.Warn($"{logTitle}03")

            result.AddResult(False)
        End Try
        logger.Info($"{logTitle}02")
        Return result.IsRight
    End Function

    ''' <summary>
    ''' Writes userfileName into root/Exam2_Project3/Task1/fileName of the backup settingBackup.xml,
    ''' only while the exam is running; once the exam has ended nothing is written.
    ''' </summary>
    Private Sub writeToXML()
        Dim doc As Word.Document = _Word.App.ActiveDocument

        Dim xmlfile As String = "settingBackup.xml"
        Dim _folderpath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim backupFolderPath = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim xmlFilePath As String = IO.Path.Combine(backupFolderPath, xmlfile)
        Dim doc1 As New XmlDocument()
        Dim rootNode As XmlNode
        Dim hasXml As Boolean = False
        Dim exam2Node As XmlNode = Nothing
        Dim taskNode As XmlNode = Nothing
        Dim frm As fomExam = fomExam

        'XMLファイルを読み込む
        If IO.File.Exists(xmlFilePath) = False AndAlso frm.ExamEnd = False Then

            doc1.AppendChild(doc1.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8"""))
            rootNode = doc1.CreateElement("root")
            doc1.AppendChild(rootNode)
            exam2Node = doc1.CreateElement("Exam2_Project3")
            rootNode.AppendChild(exam2Node)
            taskNode = doc1.CreateElement("Task1")
            exam2Node.AppendChild(taskNode)

            Dim elementFileName As XmlNode = Nothing
            Dim textFileName As XmlText = Nothing
            userfileName = _Word.App.ActiveDocument.Name
            elementFileName = doc1.CreateElement("fileName")
            textFileName = doc1.CreateTextNode(userfileName)

            taskNode.AppendChild(elementFileName)
            elementFileName.AppendChild(textFileName)
            hasXml = True
        ElseIf frm.ExamEnd = False Then
            ' An existing XML is loaded; Task1 is emptied if present, otherwise created under
            ' Exam2_Project3, which is created first when missing.
            doc1.LoadXml(My.Computer.FileSystem.ReadAllText(xmlFilePath))

            '指定したノードを取得
            rootNode = doc1.SelectSingleNode("root")

            exam2Node = rootNode.SelectSingleNode("Exam2_Project3")

            If IsNothing(exam2Node) = False Then
                taskNode = exam2Node.SelectSingleNode("Task1")
            End If

            Dim elmlist As XmlNodeList = rootNode.ChildNodes

            Dim elementFileName As XmlNode = Nothing
            Dim textFileName As XmlText = Nothing

            If IsNothing(taskNode) = False Then
                taskNode.RemoveAll()
                ' The file is saved here with an empty Task1 and again at the end with the new
                ' fileName, so for a moment the file on disk holds no fileName.
                doc1.Save(xmlFilePath)

            Else
                If IsNothing(exam2Node) Then
                    If IsNothing(rootNode) Then
                        doc1.AppendChild(rootNode)
                    End If
                    exam2Node = doc1.CreateElement("Exam2_Project3")
                    rootNode.AppendChild(exam2Node)
                End If
                taskNode = doc1.CreateElement("Task1")
                exam2Node.AppendChild(taskNode)

            End If
            doc1.Save(xmlFilePath)

            elementFileName = doc1.CreateElement("fileName")
            ' In this branch userfileName is taken as the caller set it, not re-read from the
            ' active document; because Task1 is emptied first, two AfterProject calls in a row
            ' still leave a single fileName element.
            textFileName = doc1.CreateTextNode(userfileName)
            taskNode.AppendChild(elementFileName)
            elementFileName.AppendChild(textFileName)

            hasXml = True
        End If
        If hasXml Then
            ' The backup folder may not exist yet, so it is created before the final save.
            If IO.Directory.Exists(backupFolderPath) = False Then
                IO.Directory.CreateDirectory(backupFolderPath)
            End If
            doc1.Save(xmlFilePath)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the XML has a fileName under Task1 and copies its text into userfileName;
    ''' with several fileName elements the last one wins.
    ''' </summary>
    Private Function readFromXML() As Boolean
        Dim _folderpath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
        Dim backupFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

        Dim xmlfile As String = "settingBackup.xml"

        Dim xmlFilePath As String = ""
        Dim frm As fomExam = fomExam

        Dim hasXml As Boolean = False

        '試験終了時以外は、退避ファイル側をチェックする。
        If frm.ExamEnd = False Then

            ' While the exam runs the backup folder is created, then any XML left in the study
            ' folder replaces the backup XML and is deleted from the study folder.
            If IO.Directory.Exists(backupFolderPath) = False Then
                IO.Directory.CreateDirectory(backupFolderPath)
            End If
        End If

        Dim currentXmlFilePath As String = IO.Path.Combine(_folderpath, xmlfile)
        Dim backupXmlFilePath As String = IO.Path.Combine(backupFolderPath, xmlfile)
        If frm.ExamEnd = False Then
            If IO.File.Exists(currentXmlFilePath) Then
                If IO.File.Exists(backupXmlFilePath) Then
                    clsCommon.DeleteFile(backupXmlFilePath, 0)
                End If
                clsCommon.CopyFile(currentXmlFilePath, backupXmlFilePath)
                clsCommon.DeleteFile(currentXmlFilePath, 0)
            End If
        End If

        ' After the exam the study-folder XML is read, since it is not moved in that case;
        ' otherwise the backup XML is read.
        If (frm.ExamEnd = True) Then
            xmlFilePath = currentXmlFilePath
        Else
            xmlFilePath = backupXmlFilePath
        End If

        'XMLドキュメントを初期化
        Dim doc As New XmlDocument()
        Dim rootNode As XmlNode = Nothing
        Dim exam2Node As XmlNode = Nothing
        Dim taskNode As XmlNode = Nothing

        ' With no file or no Task1 element the method returns False and userfileName keeps its
        ' previous value.
        If IO.File.Exists(xmlFilePath) Then
            'XMLファイルを読み込む
            doc.LoadXml(My.Computer.FileSystem.ReadAllText(xmlFilePath))
            '指定したノードを取得
            rootNode = doc.SelectSingleNode("root")
            exam2Node = rootNode.SelectSingleNode("Exam2_Project3")
            If IsNothing(exam2Node) = False Then
                taskNode = exam2Node.SelectSingleNode("Task1")
            End If
            If IsNothing(taskNode) = False Then
                For Each childNode As XmlNode In taskNode

                    Select Case childNode.LocalName
                        Case "fileName"
                            userfileName = childNode.InnerText

                            hasXml = True
                    End Select
                Next
            End If

        End If

        Return hasXml
    End Function

End Class

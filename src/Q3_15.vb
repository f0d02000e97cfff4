''' <summary>
''' Sets up, grades and cleans up a Word exercise, and keeps track of which document the learner
''' last had open by storing its name in settingBackup.xml in the backup folder. BeforeProject
''' restores missing files from the backup folder and opens a document, falling back to shipped
''' templates when needed. AfterProject stores the active document's name and moves the base
''' document into the backup folder. Mark reopens the base document and records whether the open
''' document has a password, and AfterClose deletes the working copies and empties the stored entry.
''' The userfileName field carries the remembered name between readFromXML, writeToXML and these
''' overrides, and the exam form's ExamEnd flag switches each method between in-progress and
''' finished behaviour.
''' </summary>
Public Class Q3_15
    Inherits Q3_Pj5Base

    ''' <summary>
    ''' Logger used only by Mark to record the start, end and failure of grading.
    ''' </summary>
    Dim logger As log4net.ILog = log4net.LogManager.GetLogger("LQ315")
    ''' <summary>
    ''' Name of the document the learner had active. It is filled from the fileName element by
    ''' readFromXML, or from ActiveDocument.Name in AfterProject, Mark and writeToXML, and stays
    ''' empty until one of those runs.
    ''' </summary>
    Dim userfileName As String = ""
    '------------------------------------------------
    'データファイル読み込み処理
    '
    '------------------------------------------------
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' oriPath is the study folder on the desktop that holds the learner's files, and bakPath
        ' is the history backup folder that also holds the settings XML.
        Dim oriPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim bakPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        '回答ファイルの読み込み
        Dim examf As fomExam = My.Forms.fomExam
        Dim oriFileName As String = "新商品案内.docx"
        Dim copyfromfile As String = ""
        Dim copytofile As String = ""
        Dim xmlflg As Boolean = False
        Dim answerfil As String = ""
        ' Normal runs and project review mode use the project-wide answer file, while reviewing
        ' this single task uses its own file. AfterClose and Mark repeat the same choice, so the
        ' three places must stay in step.
        If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            answerfil = "mogi3-project5.docx"
        Else
            answerfil = "mogi3-15.docx"
        End If
        ' readFromXML first moves any settingBackup.xml left in the study folder into the backup
        ' folder, then loads userfileName. It returns True only if a fileName element was found.
        xmlflg = readFromXML()
        'バックアップの状態に戻す
        Dim copyfromfirstfileFullpath As String = IO.Path.Combine(oriPath, oriFileName) 'ファイルのパス
        Dim copytofirstfileFullpath As String = IO.Path.Combine(bakPath, oriFileName) 'バックアップファイルのパス
        ' The remembered file is copied back from the backup folder only when the study folder
        ' lacks it. If there is no backup copy, xmlflg is cleared so that the name is not used
        ' when choosing which document to open.
        If xmlflg = True Then
            copyfromfile = IO.Path.Combine(oriPath, userfileName) 'ファイルのパス
            copytofile = IO.Path.Combine(bakPath, userfileName) 'バックアップファイルのパス
            If IO.File.Exists(copytofile) = True Then
                If IO.File.Exists(copyfromfile) = False Then
                    clsCommon.CopyFile(copytofile, copyfromfile)
                End If
            Else
                xmlflg = False
            End If
        End If
        ' The base document is restored only when missing, so a copy already in the study folder
        ' always takes priority over the backup.
        If IO.File.Exists(copytofirstfileFullpath) = True Then
            If IO.File.Exists(copyfromfirstfileFullpath) = False Then
                clsCommon.CopyFile(copytofirstfileFullpath, copyfromfirstfileFullpath)
            End If
        End If
        Dim copyfromFullpath As String = IO.Path.Combine(oriPath, answerfil) 'ファイルのパス
        Dim copytoFullpath As String = IO.Path.Combine(bakPath, answerfil) 'バックアップファイルのパス
        ' This is skipped when the remembered file is the answer file itself, because the block
        ' above has already handled that file.
        If userfileName <> answerfil Then
            If IO.File.Exists(copytoFullpath) = True Then
                If IO.File.Exists(copyfromFullpath) = False Then
                    clsCommon.CopyFile(copytoFullpath, copyfromFullpath)
                End If
            End If
        End If
        ' Any open document is closed first, so that ActiveDocument later refers to the file
        ' opened below.
        _App.CloseFile()
        Dim backupFullpath As String = ""
        Dim templateFullpath As String = ""
        Dim backfilpath As String = ""
        ' backupFullpath is the working copy in the current study folder, templateFullpath is the
        ' untouched copy shipped with the application, and backfilpath is the copy in the backup
        ' folder.
        If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            backupFullpath = IO.Path.Combine(StudyCurrentFolderPath, "mogi3-project5.docx")
            templateFullpath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data\3\mogi3-project5.docx")
            backfilpath = IO.Path.Combine(bakPath, "mogi3-project5.docx")
        Else
            backupFullpath = IO.Path.Combine(StudyCurrentFolderPath, "mogi3-15.docx")
            templateFullpath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data\3\examfile\3-15.docx")
            backfilpath = IO.Path.Combine(bakPath, "mogi3-15.docx")
        End If
        ' During the exam the opening order is the base document first, then the remembered file,
        ' then the working copy. Each is opened with the fixed document password.
        If examf.ExamEnd = False Then
            Try
                If IO.File.Exists(copyfromfirstfileFullpath) = True Then
                    _Word.App.Documents.Open(FileName:=copyfromfirstfileFullpath, PasswordDocument:="abc")
                Else
                    If xmlflg = True Then
                        _Word.App.Documents.Open(FileName:=copyfromfile, PasswordDocument:="abc")
                    Else
                        _Word.App.Documents.Open(FileName:=backupFullpath, PasswordDocument:="abc")
                    End If
                End If
            Catch ex As Exception
                ' If the protected open throws, the base document or remembered file is opened
                ' through _App.OpenFile after the exam list form is disposed. Without either of
                ' those files, the template overwrites the working copy and that copy is opened.
                If IO.File.Exists(copyfromfirstfileFullpath) = True Or xmlflg = True Then
                    If examf.ExamListForm.Visible = True Then
                        examf.ExamListForm.Dispose()
                    End If
                    _App.OpenFile(If(xmlflg, copyfromfile, copyfromfirstfileFullpath))
                Else
                    clsCommon.CopyFile(templateFullpath, backupFullpath)
                    _Word.App.Documents.Open(FileName:=backupFullpath, PasswordDocument:="abc")
                End If
            End Try
            ' Whatever was opened, the working copy must exist afterwards. It is taken from the
            ' backup folder when possible, otherwise from the template.
            If IO.File.Exists(backupFullpath) = False Then
                If IO.File.Exists(backfilpath) Then
                    clsCommon.CopyFile(backfilpath, backupFullpath)
                Else
                    clsCommon.CopyFile(templateFullpath, backupFullpath)
                End If
            End If
            ' CanNotClose is called only when some document is actually open.
            If _Word.App.Documents.Count <> 0 Then
                _App.CanNotClose()
            End If
        Else
            ' After the exam has ended, only the base document is tried. If it fails to open, the
            ' template replaces the working copy and that copy is opened.
            Try
                _Word.App.Documents.Open(FileName:=copyfromfirstfileFullpath, PasswordDocument:="abc")
            Catch ex As Exception
                clsCommon.CopyFile(templateFullpath, backupFullpath)
                _Word.App.Documents.Open(FileName:=backupFullpath, PasswordDocument:="abc")
            End Try
        End If
        ' The base class hooks run only when at least one document is open.
        If _Word.App.Documents.Count <> 0 Then
            MyBase.AfterLoad(True)
            MyBase.BeforeProject(isTask)
        End If
    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        Dim oripath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim bakfolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        ' Result folder next to the study folder, used only once the exam has ended.
        Dim resultFilePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

        Dim baseFileName As String = "新商品案内.docx"
        Dim copyfromFirstFullpath As String = IO.Path.Combine(oripath, baseFileName)
        Dim copytofieFirstFullpath As String = IO.Path.Combine(bakfolder, baseFileName)
        Dim examf As fomExam = My.Forms.fomExam

        ' During the exam, the active document's name is read before CloseFile closes it. The name
        ' is then stored in the XML so that BeforeProject can reopen the same file.
        If examf.ExamEnd = False Then
            If _Word.App.Documents.Count <> 0 Then
                userfileName = _Word.App.ActiveDocument.Name
                writeToXML()
                _App.CloseFile()
                Dim copyfromFullpath As String = IO.Path.Combine(StudyCurrentFolderPath, userfileName)
                Dim copytoFullpath As String = IO.Path.Combine(bakfolder, userfileName)
                ' If the base document is in the study folder, it is moved into the backup folder,
                ' replacing any older backup, so the next BeforeProject restores it. Otherwise the
                ' learner's file is backed up again, but only if a backup of it already exists.
                If IO.File.Exists(copyfromFirstFullpath) = True Then
                    If IO.File.Exists(copytofieFirstFullpath) = True Then
                        clsCommon.DeleteFile(copytofieFirstFullpath)
                    End If
                    clsCommon.CopyFile(copyfromFirstFullpath, copytofieFirstFullpath)
                    clsCommon.DeleteFile(copyfromFirstFullpath)
                Else
                    If IO.File.Exists(copyfromFullpath) = True AndAlso IO.File.Exists(copytoFullpath) = True Then
                        clsCommon.CopyFile(copyfromFullpath, copytoFullpath)
                    End If
                End If
            End If
        Else
            ' After the exam has ended, the settings XML in the Result folder is deleted.
            Dim oriFileName As String = "settingBackup.xml"
            Dim backupFullpath As String = IO.Path.Combine(resultFilePath, oriFileName)
            If examf.ExamEnd = True Then
                If IO.File.Exists(backupFullpath) = True Then
                    clsCommon.DeleteFile(backupFullpath)
                End If
                ' The learner's result copy is also deleted, unless the remembered name is the
                ' base document or the project answer file. For example, a remembered name of
                ' mogi3-project5.docx leaves that result copy in place.
                If userfileName <> baseFileName AndAlso userfileName <> "mogi3-project5.docx" Then
                    Dim resultFullpath As String = IO.Path.Combine(resultFilePath, userfileName)
                    If IO.File.Exists(resultFullpath) = True Then
                        clsCommon.DeleteFile(resultFullpath)
                    End If
                End If
            End If
        End If
    End Sub
    Public Overrides Sub AfterClose()
        ' Base class cleanup and closing Office come before any deletion, so the files are no
        ' longer held open when they are removed.
        MyBase.AfterClose()
        _App.CloseOffice(False)
        Dim oripath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim bakfolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        Dim baseFileName As String = "新商品案内.docx"
        Dim copyfromFirstFullpath As String = IO.Path.Combine(oripath, baseFileName)
        Dim copytofieFirstFullpath As String = IO.Path.Combine(bakfolder, baseFileName)
        ' The base document is removed from both the study folder and the backup folder, so the
        ' next run starts again from restored or template copies.
        If IO.File.Exists(copyfromFirstFullpath) = True Then
            clsCommon.DeleteFile(copyfromFirstFullpath)
        End If
        If IO.File.Exists(copytofieFirstFullpath) = True Then
            clsCommon.DeleteFile(copytofieFirstFullpath)
        End If
        ' The same answer-file choice as in BeforeProject picks which working copy and which
        ' backup copy to delete.
        Dim answerfil As String = ""
        If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
            answerfil = "mogi3-project5.docx"
        Else
            answerfil = "mogi3-15.docx"
        End If
        Dim copyfromfileFullpath As String = IO.Path.Combine(StudyCurrentFolderPath, answerfil)
        Dim copytofileFullpath As String = IO.Path.Combine(bakfolder, answerfil)
        If IO.File.Exists(copyfromfileFullpath) Then
            clsCommon.DeleteFile(copyfromfileFullpath)
        End If
        If IO.File.Exists(copytofileFullpath) Then
            clsCommon.DeleteFile(copytofileFullpath)
        End If
        ' readFromXML reloads userfileName, and the remembered file is then deleted from both
        ' folders.
        If readFromXML() = True Then
            Dim copyfromFullpath1 As String = IO.Path.Combine(StudyCurrentFolderPath, userfileName)
            Dim copytoFullpath1 As String = IO.Path.Combine(bakfolder, userfileName)
            If IO.File.Exists(copyfromFullpath1) Then
                clsCommon.DeleteFile(copyfromFullpath1)
            End If
            If IO.File.Exists(copytoFullpath1) Then
                clsCommon.DeleteFile(copytoFullpath1)
            End If
        End If

        ' The settings XML is kept, but its Task1 element is emptied, so the next readFromXML
        ' finds no fileName and returns False.
        Dim oriFileName As String = "settingBackup.xml"
        Dim backupFullpath As String = IO.Path.Combine(bakfolder, oriFileName)

        Dim xmlDoc As New System.Xml.XmlDocument()

        Dim rootNode As System.Xml.XmlNode = Nothing
        Dim projectNode As System.Xml.XmlNode = Nothing
        Dim taskNode As System.Xml.XmlNode = Nothing

        If IO.File.Exists(backupFullpath) = True Then
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(backupFullpath))

            rootNode = xmlDoc.SelectSingleNode("root")
            ' The file is expected to have a root element; nothing checks rootNode before this
            ' call.
            projectNode = rootNode.SelectSingleNode("Exam3_Project5")
            If IsNothing(projectNode) = False Then
                taskNode = projectNode.SelectSingleNode("Task1")
            End If

            If IsNothing(taskNode) = False Then
                taskNode.RemoveAll()
                xmlDoc.Save(backupFullpath)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every check is recorded through clsResult.AddResult, and the return value is its IsRight.
    ''' Any exception is logged and recorded as False.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult()
        Dim baseFilename As String = "新商品案内.docx"
        logger.Info("QE01")
        Try
            Dim oripath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            ' The base document is looked up in StudyCurrentFolderPath, and if it is missing a
            ' False is recorded at once.
            Dim copyfromFullpathBase As String = IO.Path.Combine(StudyCurrentFolderPath, baseFilename)
            Dim examf As fomExam = My.Forms.fomExam
            Dim copyfromFullpath As String = ""
            Dim copytoFullpath As String = ""
            If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                copyfromFullpath = IO.Path.Combine(StudyCurrentFolderPath, "mogi3-project5.docx")
                copytoFullpath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data\3\mogi3-project5.docx")
            Else
                copyfromFullpath = IO.Path.Combine(StudyCurrentFolderPath, "mogi3-15.docx")
                copytoFullpath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data\3\examfile\3-15.docx")
            End If
            If IO.File.Exists(copyfromFullpathBase) = False Then
                result.AddResult(False)
            End If
            If _Word.App.Documents.Count <> 0 Then
                With _Word.App.ActiveDocument()
                    ' During the exam, the active document's name is stored before anything is
                    ' closed. If the base document exists, it replaces the active document so that
                    ' its protection is the one checked.
                    If examf.ExamEnd = False Then
                        userfileName = .Name
                        writeToXML()
                        If IO.File.Exists(copyfromFullpathBase) Then
                            _App.CloseFile()
                            Try
                                ' If the protected open fails, the base document is opened through
                                ' _App.OpenFile and a False is recorded.
                                _Word.App.Documents.Open(FileName:=copyfromFullpathBase, PasswordDocument:="abc")
                            Catch ex As Exception
                                _App.OpenFile(copyfromFullpathBase)
                                result.AddResult(False)
                            End Try

                            If _Word.App.Documents.Count <> 0 Then
                                _App.CanNotClose()
                            End If
                        End If
                    Else
                        ' After the exam has ended, the base document is opened and its
                        ' HasPassword value is recorded. If it cannot be opened, the template
                        ' replaces the working copy, which is then opened instead.
                        Try
                            _App.CloseFile()
                            Dim doc As Microsoft.Office.Interop.Word.Document = _Word.App.Documents.Open(FileName:=copyfromFullpathBase, PasswordDocument:="abc")
                            result.AddResult(doc.HasPassword)
                        Catch ex As Exception
                            clsCommon.CopyFile(copytoFullpath, copyfromFullpath)
                            _Word.App.Documents.Open(FileName:=copyfromFullpath, PasswordDocument:="abc")
                        End Try
                    End If
                End With
                ' The final check is on whichever document is active now. During the exam, if the
                ' base document was absent, that is still the learner's own document. With no
                ' document open, a False is recorded.
                If _Word.App.Documents().Count() <> 0 Then
                    Dim activete As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
                    result.AddResult(activete.HasPassword)
                Else
                    result.AddResult(False)
                End If
            Else
                result.AddResult(False)
            End If
        Catch ex As Exception
            logger.Warn("QE03")
            result.AddResult(False)
        End Try

        logger.Info("QE02")
        Return result.IsRight
    End Function
    '------------------------------------------------------------
    'XMLに使用しているファイル名を上書きする
    '
    '------------------------------------------------------------
    Private Sub writeToXML()
        'xmlファイル作成
        '
        Dim doc = _Word.App.ActiveDocument
        ' The settings file always lives in the backup folder. The study-folder copy is handled
        ' only by readFromXML.
        Dim filename = "settingBackup.xml"
        Dim orignPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim bakfileDirectory As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        Dim bakfileFullPath As String = IO.Path.Combine(bakfileDirectory, filename)
        Dim xmlDoc As New System.Xml.XmlDocument()

        Dim rootNode As System.Xml.XmlNode
        Dim istest As Boolean = False
        Dim projectNode As System.Xml.XmlNode = Nothing
        Dim taskNode As System.Xml.XmlNode = Nothing
        Dim childNode As System.Xml.XmlNode = Nothing
        Dim childText As System.Xml.XmlText = Nothing
        Dim examf As fomExam = My.Forms.fomExam

        ' A new file is built only during the exam, with the structure root, then Exam3_Project5,
        ' then Task1, then fileName, where fileName holds the active document's name.
        If IO.File.Exists(bakfileFullPath) = False AndAlso examf.ExamEnd = False Then
            'xmlファイル作成
            '
            xmlDoc.AppendChild(xmlDoc.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8"""))

            ' ルートノードを作成
            '
            rootNode = xmlDoc.CreateElement("root")
            xmlDoc.AppendChild(rootNode)
            projectNode = xmlDoc.CreateElement("Exam3_Project5")
            rootNode.AppendChild(projectNode)
            taskNode = xmlDoc.CreateElement("Task1")
            projectNode.AppendChild(taskNode)
            childNode = xmlDoc.CreateElement("fileName")
            ' In this branch userfileName is overwritten with the active document's name. The
            ' other branch writes whatever the field already holds, so callers set it first.
            userfileName = _Word.App.ActiveDocument.Name

            childText = xmlDoc.CreateTextNode(userfileName)

            taskNode.AppendChild(childNode)
            childNode.AppendChild(childText)
            istest = True
        ElseIf examf.ExamEnd = False Then
            'xmlファイル作成
            '
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(bakfileFullPath))
            ' ルートノード

            rootNode = xmlDoc.SelectSingleNode("root")
            ' When a file already exists, the existing project and task elements are looked up,
            ' and any that are missing are created below.
            projectNode = rootNode.SelectSingleNode("Exam3_Project5")
            If IsNothing(projectNode) = False Then
                taskNode = projectNode.SelectSingleNode("Task1")
            End If
            Dim array = rootNode.ChildNodes
            childNode = Nothing
            childText = Nothing
            ' An existing Task1 is emptied and saved before the new fileName is added, so only one
            ' name is ever stored. For example, a Task1 holding a.docx with userfileName b.docx is
            ' first saved empty, and then saved again holding only b.docx.
            If IsNothing(taskNode) = False Then
                taskNode.RemoveAll()
                xmlDoc.Save(bakfileFullPath)
            Else
                If IsNothing(projectNode) = True Then
                    If IsNothing(rootNode) = True Then
                        xmlDoc.AppendChild(rootNode)
                    End If
                    projectNode = xmlDoc.CreateElement("Exam3_Project5")
                    rootNode.AppendChild(projectNode)
                End If
                taskNode = xmlDoc.CreateElement("Task1")
                projectNode.AppendChild(taskNode)

            End If
            ' This save writes the emptied or newly created structure. The fileName element added
            ' next is written by the final save below.
            xmlDoc.Save(bakfileFullPath)
            childNode = xmlDoc.CreateElement("fileName")

            childText = xmlDoc.CreateTextNode(userfileName)

            taskNode.AppendChild(childNode)
            childNode.AppendChild(childText)
            istest = True
        End If
        ' istest stays False only after the exam has ended, so nothing is written then.
        If istest = True Then
            ' The backup directory is created if needed before the save, since the first-file
            ' branch does not check for it.
            If System.IO.Directory.Exists(bakfileDirectory) = False Then
                System.IO.Directory.CreateDirectory(bakfileDirectory)
            End If
            xmlDoc.Save(bakfileFullPath)

        End If
    End Sub
    '-------------------------------------------------------
    'xmlファイルから使用しているファイル名を読み込む
    '
    '-------------------------------------------------------
    Private Function readFromXML() As Boolean
        Dim orignPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim bakfileDirectory As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        Dim filename As String = "settingBackup.xml"
        Dim readFilePath As String = ""
        Dim examf As fomExam = My.Forms.fomExam
        Dim istest As Boolean = False
        ' During the exam, the backup directory is created so that the move below has somewhere to
        ' go.
        If examf.ExamEnd = False Then
            If System.IO.Directory.Exists(bakfileDirectory) = False Then
                System.IO.Directory.CreateDirectory(bakfileDirectory)
            End If
        End If
        Dim oriFileFullPath As String = IO.Path.Combine(orignPath, filename)
        Dim bakfileFullPath As String = IO.Path.Combine(bakfileDirectory, filename)
        ' During the exam, a settings file found in the study folder is moved into the backup
        ' folder and replaces any backup copy. As a result, the study-folder version takes
        ' priority.
        If examf.ExamEnd = False Then
            If IO.File.Exists(oriFileFullPath) = True Then
                If IO.File.Exists(bakfileFullPath) = True Then
                    IO.File.Delete(bakfileFullPath)
                End If
                clsCommon.CopyFile(oriFileFullPath, bakfileFullPath)
                IO.File.Delete(oriFileFullPath)
            End If
        End If

        ' After the exam has ended, the file is read from the study folder, where no move
        ' happened, rather than from the backup folder.
        If examf.ExamEnd = True Then
            readFilePath = oriFileFullPath
        Else
            readFilePath = bakfileFullPath
        End If
        Dim xmlDoc As New System.Xml.XmlDocument()

        Dim rootNode As System.Xml.XmlNode = Nothing
        Dim projectNode As System.Xml.XmlNode = Nothing
        Dim taskNode As System.Xml.XmlNode = Nothing
        Dim childNode As System.Xml.XmlNode
        Dim childText As System.Xml.XmlText
        If IO.File.Exists(readFilePath) = True Then
            xmlDoc.LoadXml(My.Computer.FileSystem.ReadAllText(readFilePath))
            rootNode = xmlDoc.SelectSingleNode("root")
            ' As in AfterClose, a root element is assumed to exist.
            projectNode = rootNode.SelectSingleNode("Exam3_Project5")
            If IsNothing(projectNode) = False Then
                taskNode = projectNode.SelectSingleNode("Task1")
            End If

            If IsNothing(taskNode) = False Then
                ' ノードを列挙する

                For Each child As System.Xml.XmlNode In taskNode
                    Dim NodeName As String = child.LocalName

                    ' Each fileName child sets userfileName, so if there are several the last one
                    ' wins. If none is found, the field keeps its previous value and the function
                    ' returns False.
                    If NodeName = "fileName" Then
                        userfileName = child.InnerText

                        istest = True
                    End If
                Next
            End If
        End If
        Return istest
    End Function

End Class

Imports MOS365.MOS

Public MustInherit Class clsMosBase

    Public Shared ReadOnly ExamQty As Short = 5
    Public Shared ReadOnly HistoryMaxQuestQty As Integer = 10
    Public Shared ReadOnly ExamRandomNo As Short = 99

    Public Shared ReadOnly MinScreenWidth As Integer = 1280
    Public Shared ReadOnly MinScreenHeight As Integer = 768
    Public Shared ReadOnly RequirementDpi As Short = 96

    Public Shared ReadOnly InternetExplorerKey As String = "Software\Microsoft\Internet Explorer"

    Public Shared Function GetMainIcon() As Icon
        Dim l_Assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' If the resource name is not found the stream is Nothing and the Icon constructor throws.
        Return New Icon(l_Assembly.GetManifestResourceStream(clsMos._IconName))
    End Function

    Public Shared Function GetHistoyFolderPath() As String
        Dim strFolderPath As String
        ' The folder is created on demand, so callers always receive an existing path.
        strFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), clsMos.HistoryFolderName)
        If IO.Directory.Exists(strFolderPath) = False Then
            IO.Directory.CreateDirectory(strFolderPath)
        End If
        Return strFolderPath
    End Function

    Public Shared Function GetAuthFolderPath() As String

        Dim strActivePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), clsMos.AuthFolderName)

        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        Try
            ' BaseDirectory is joined by plain concatenation, so it relies on BaseDirectory ending
            ' with a path separator.
            Dim strCodeFileName = System.AppDomain.CurrentDomain.BaseDirectory + "code.xml"
            If IO.File.Exists(strCodeFileName) Then
                Dim rootNode As Xml.XmlNode = clsXml.GetRootNode(clsXml.LoadXml(strCodeFileName, False))
                Dim nodes = rootNode.SelectNodes("filePath")
                If nodes.Count > 0 Then
                    ' The |APPDATA| token is replaced by the roaming AppData path. Any read or
                    ' parse error keeps the CommonApplicationData default.
                    strActivePath = IO.Path.Combine(rootNode.Item("filePath").InnerText.Replace("|APPDATA|", appData), clsMos.AuthFolderName)
                End If
            End If
        Catch ex As Exception
        End Try

        If IO.Directory.Exists(strActivePath) = False Then
            IO.Directory.CreateDirectory(strActivePath)
        End If
        Return strActivePath
    End Function

    Public Shared Function GetProfilesFolderPath() As String
        Dim strFolderPath As String
        strFolderPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), clsMos.ProfilesFolderName)
        If IO.Directory.Exists(strFolderPath) = False Then
            IO.Directory.CreateDirectory(strFolderPath)
        End If
        Return strFolderPath
    End Function

    Public Shared Function ExamFileName(sourceFileName As String, examNo As Short) As String
        Dim extension As String = IO.Path.GetExtension(sourceFileName)
        Return String.Format("mogi{0}{1}", examNo, extension)
    End Function

    Public Shared Function ExamFileName(sourceFileName As String, examNo As Short, categoryNo As Short) As String
        Dim mosExam As clsExam = My.Forms.fomStartMenu.Exam
        Dim extension As String = IO.Path.GetExtension(sourceFileName)
        ' For examNo 3, categoryNo 7 and "a.xlsx" this gives "mogi3-07.xlsx"; the category is
        ' padded to two digits.
        Return String.Format("mogi{0}-{1:D2}{2}", examNo, categoryNo, extension)
    End Function
    Public Shared Function ExamFileNameNew(sourceFileName As String, examNo As Short, categoryNo As Short) As String
        Dim mosExam As clsExam = My.Forms.fomStartMenu.Exam
        Dim extension As String = IO.Path.GetExtension(sourceFileName)

        ' Same inputs give "mogi3-project7.xlsx", with no padding on the category.
        Return String.Format("mogi{0}-project{1}{2}", examNo, categoryNo, extension)
    End Function

    Public Shared Function ExamReviewFileName(examNo As Short, categoryNo As Short, startDateStr As String) As String
        ' For examNo 3 and categoryNo 7 this gives "<startDateStr>-3-7.bk".
        Return String.Format("{0}-{1}-{2}.bk", startDateStr, examNo, categoryNo)
    End Function


    Public Shared Function ExamTempFolderPath(examNo As Short, questNo As Short) As String
        ' For examNo 3 and questNo 7 this gives "<history>\temp\3-07". The history folder is
        ' created if missing, but the temp folder is not.
        Return IO.Path.Combine(IO.Path.Combine(GetHistoyFolderPath(), "temp"), String.Format("{0}-{1:D2}", examNo, questNo))
    End Function

    Public Shared Function GetExamCategoryFilePath(ExamNo As Short) As String
        Return IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data"), CStr(ExamNo)), "category.xml")
    End Function

    Public Shared Function GetExamTextFilePath(ExamNo As Short) As String
        Return IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data"), CStr(ExamNo)), "text.xml")
    End Function

    Public Shared Function GetExamImageFilePath(ExamNo As Short, fileName As String) As String
        Return IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data"), CStr(ExamNo)), fileName)
    End Function

    Public Shared Function GetExamFilePath(ExamNo As Short, fileName As String) As String
        Dim partialFolderPath As String

        partialFolderPath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data")
        partialFolderPath = IO.Path.Combine(partialFolderPath, CStr(ExamNo))
        partialFolderPath = IO.Path.Combine(partialFolderPath, "examfile")

        ' Passing Nothing returns the examfile folder itself.
        If IsNothing(fileName) = False Then
            Return IO.Path.Combine(partialFolderPath, fileName)
        Else
            Return partialFolderPath
        End If
    End Function

    Public Shared Function GetResourcesFolderPath(ExamNo As Short) As String
        Return IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data"), CStr(ExamNo)), "examfile"), "resources")
    End Function

    ''' <summary>
    ''' Empties the folder but keeps the folder itself. Returns False if any file or subfolder could
    ''' not be removed or anything is left afterwards, and never throws. The queue only ever holds
    ''' the starting path, because subfolders are removed whole.
    ''' </summary>
    Public Shared Function DeleteInnerFiles(path As String) As Boolean
        Dim result As Boolean = True
        System.Threading.Thread.Sleep(500)
        Try
            Dim deleteFolder As New Queue
            deleteFolder.Enqueue(path)

            While deleteFolder.Count > 0
                Dim deleteTargetPath As String = deleteFolder.Dequeue()
                Dim files As String() = IO.Directory.GetFiles(deleteTargetPath)
                For i As Integer = 0 To files.Length - 1
                    Try
                        IO.File.Delete(files(i))
                    Catch ex As Exception
                        result = False
                    End Try
                Next i

                Dim folders As String() = IO.Directory.GetDirectories(deleteTargetPath)
                For i As Integer = 0 To folders.Length - 1
                    Try
                        ' Read-only flags are cleared first, because DirectoryInfo.Delete(True)
                        ' fails on read-only files.
                        _DeleteDirectory(folders(i))
                    Catch ex As Exception
                        result = False
                    End Try
                Next i

                System.Threading.Thread.Sleep(100)
                If IO.Directory.GetFiles(deleteTargetPath).Length + IO.Directory.GetDirectories(deleteTargetPath).Length > 0 Then
                    result = False
                End If
            End While
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    Private Shared Sub _DeleteDirectory(dir As String)
        Dim dirInfo As New System.IO.DirectoryInfo(dir)
        _RemoveReadonlyAttribute(dirInfo)
        dirInfo.Delete(True)
    End Sub

    Private Shared Sub _RemoveReadonlyAttribute(dirInfo As System.IO.DirectoryInfo)
        '基のフォルダの属性をチェック
        If (dirInfo.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
            ' Setting Normal replaces every attribute, not only ReadOnly, so Hidden or System is
            ' cleared too.
            dirInfo.Attributes = IO.FileAttributes.Normal
        End If

        Dim f As System.IO.FileInfo
        For Each f In dirInfo.GetFiles()
            '属性を調べて、読み取り専用なら解除
            If (f.Attributes And IO.FileAttributes.ReadOnly) > 0 Then
                '読み取り専用を解除
                f.Attributes = IO.FileAttributes.Normal
            End If
        Next

        'サブフォルダの属性も調べる
        Dim d As System.IO.DirectoryInfo
        For Each d In dirInfo.GetDirectories()
            _RemoveReadonlyAttribute(d)
        Next
    End Sub

    ''' <summary>
    ''' Returns False on any error instead of throwing. The destination is created before the copy,
    ''' and existing files there are overwritten.
    ''' </summary>
    Public Shared Function CopyDirectory(sourceDirectory As String, destDirectory As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim fso As New Scripting.FileSystemObjectClass
            If IO.Directory.Exists(destDirectory) = False Then
                IO.Directory.CreateDirectory(destDirectory)
            End If
            fso.CopyFolder(sourceDirectory.TrimEnd("\"c), destDirectory, True)
            result = True
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Shared Function MoveDirectory(sourceDirectory As String, destDirectory As String) As Boolean
        Dim result As Boolean = False
        Try
            If CopyDirectory(sourceDirectory, destDirectory) = True Then
                ' The source is deleted only after the copy reports success, so a failed copy
                ' leaves the source in place.
                IO.Directory.Delete(sourceDirectory, True)
                result = True
            End If
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    Public Class clsStudyFolder

        Private _DocumentPath As String = ""

        Private _Path As String = ""

        Private _BackupPath As String = ""

        Public Sub New()
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return _Path
            End Get
        End Property

        Public Function Open() As Boolean

            Dim DocumentPath As String = ""
            Dim backupPath As String = ""

            DocumentPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            If DocumentPath = "" Then
                MessageBox.Show("「デスクトップ」の取得に失敗しました。", clsMos.AppConstName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                Try
                    DocumentPath = IO.Path.Combine(DocumentPath, clsMos._StudyDocumentsFolderName)
                    Dim studyPath As String = IO.Path.Combine(DocumentPath, clsMos._StudyFolderName)
                    backupPath = DocumentPath & "_BACKUP"

                    ' When clsBackup.IsExist is True, nothing is moved or created, but the three
                    ' paths are still recorded below.
                    If clsBackup.IsExist = False Then
                        '旧フォルダを退避
                        If IO.Directory.Exists(DocumentPath) Then
                            ' The old folder is moved only when no backup folder exists yet, so an
                            ' earlier backup is never overwritten. In that case DocumentPath is
                            ' left as it is and studyPath is not created here.
                            If IO.Directory.Exists(backupPath) = False Then
                                IO.Directory.CreateDirectory(backupPath)
                                If IO.Directory.Exists(IO.Path.Combine(DocumentPath, "Result")) Then
                                    IO.Directory.Move(IO.Path.Combine(DocumentPath, "Result"), IO.Path.Combine(backupPath, "Result"))
                                End If
                                ' The study folder must exist inside DocumentPath at this point.
                                ' If it doesn't, Move throws and Open returns False, with the
                                ' backup folder already created and Result possibly already moved.
                                IO.Directory.Move(IO.Path.Combine(DocumentPath, clsMos._StudyFolderName), IO.Path.Combine(backupPath, clsMos._StudyFolderName))
                                IO.Directory.CreateDirectory(studyPath)
                            End If
                        Else
                            IO.Directory.CreateDirectory(studyPath)
                        End If
                    End If

                    ' The fields are set only after every move succeeds. After an exception they
                    ' keep whatever values they held before.
                    _DocumentPath = DocumentPath
                    _Path = studyPath
                    _BackupPath = backupPath

                Catch ex As Exception
                    MessageBox.Show(ex.Message, clsMos.AppConstName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End If

            Return True

        End Function


        Public Function Clear() As Boolean
            ' Returns True when Open never set a path or the folder is already gone.
            If _Path <> "" And IO.Directory.Exists(_Path) Then
                Return DeleteInnerFiles(_Path)
            End If
            Return True
        End Function

        Public Function Close() As Boolean
            Try
                'デスクトップ内の学習フォルダを削除
                NativeMethods.VALVITIXUtilKillProcess("glcnd.exe")
                ' The one-second pause runs before any folder is touched.
                System.Threading.Thread.Sleep(1000)

                If IO.Directory.Exists(_DocumentPath) Then
                    Clear()
                    Try
                        ' If the first recursive delete throws, the catch tries once more. A
                        ' second failure falls to the outer catch.
                        IO.Directory.Delete(_DocumentPath, True)
                        System.Threading.Thread.Sleep(1000)
                    Catch ex As Exception
                        IO.Directory.Delete(_DocumentPath, True)
                        System.Threading.Thread.Sleep(1000)
                    End Try
                End If

                'バックアップから復元
                If _BackupPath <> "" AndAlso IO.Directory.Exists(_BackupPath) Then
                    Try
                        ' DocumentPath is recreated and Result and the study folder are moved
                        ' back, then the backup folder is removed. Directory.Delete without
                        ' recursion throws if anything else is still inside it.
                        IO.Directory.CreateDirectory(_DocumentPath)
                        If IO.Directory.Exists(IO.Path.Combine(_BackupPath, "Result")) Then
                            IO.Directory.Move(IO.Path.Combine(_BackupPath, "Result"), IO.Path.Combine(_DocumentPath, "Result"))
                        End If
                        IO.Directory.Move(IO.Path.Combine(_BackupPath, clsMos._StudyFolderName), IO.Path.Combine(_DocumentPath, clsMos._StudyFolderName))
                        IO.Directory.Delete(_BackupPath)
                    Catch ex As Exception
                        ' The Exists check skips Result if it was already moved in the try. A
                        ' study folder already moved makes Move throw into the outer catch.
                        IO.Directory.CreateDirectory(_DocumentPath)
                        If IO.Directory.Exists(IO.Path.Combine(_BackupPath, "Result")) Then
                            IO.Directory.Move(IO.Path.Combine(_BackupPath, "Result"), IO.Path.Combine(_DocumentPath, "Result"))
                        End If
                        IO.Directory.Move(IO.Path.Combine(_BackupPath, clsMos._StudyFolderName), IO.Path.Combine(_DocumentPath, clsMos._StudyFolderName))
                        IO.Directory.Delete(_BackupPath)
                    End Try
                End If
            Catch ex As Exception
                ' A failure reports False only when DocumentPath exists at this point. Otherwise
                ' Close returns True even if the restore did not finish.
                If IO.Directory.Exists(_DocumentPath) Then
                    Return False
                End If
            End Try
            Return True
        End Function

    End Class

End Class

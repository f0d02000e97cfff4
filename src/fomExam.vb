Imports System.IO

''' <summary>
''' 試験の実行：プロジェクトごとに文書をWordで開き、終了時に採点して結果を表示する
''' </summary>
Public Class fomExam
    Inherits Form

    Public Enum ReviewModes
        ' 通常の試験 (復習でない)。コードではNone・No・ALLと綴られる
        None = 0
        No = None
        ALL = None
        ' 1問の復習
        Target = 1
        ' 1プロジェクトの復習
        Project = 2
    End Enum

    Public Property ReviewMode As ReviewModes
    ''' <summary>試験を通常に終了した</summary>
    Public Property ExamEnd As Boolean
    ''' <summary>プロジェクトを初期状態から始める</summary>
    Public Property IsReset As Boolean
    ''' <summary>採点せずに試験を閉じた (中断)</summary>
    Public Property NoScoringEnd As Boolean
    Public Property ExamType As Integer

    ''' <summary>採点結果の一覧</summary>
    Public Property ExamListForm As New Form

    Public Property Exam As clsExam
    Public Property Containers As List(Of clsExamQuestContainer)
    ''' <summary>実施中のプロジェクトの位置</summary>
    Public Property ContainerIndex As Integer
    ''' <summary>受験者が操作するWord</summary>
    Public ReadOnly Property Window As New clsWordWindow

    Private _StudyFolderPath As String = ""
    ' 実施中のプロジェクト (1問の復習ではその問題だけ)
    Private _Current As clsExamQuestContainer
    Private _IsTask As Boolean
    Private _IsRunning As Boolean
    Private _Title As New Label With {.Dock = DockStyle.Top, .Height = 30}
    Private _Tasks As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private _Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40}
    Private _NextButton As New Button With {.Text = "次のプロジェクトへ", .AutoSize = True}
    Private _EndButton As New Button With {.Text = "試験終了", .AutoSize = True}

    Public Sub New()
        Text = clsMos.AppConstName
        Icon = clsMosBase.GetMainIcon()
        Size = New Size(800, 300)
        _Buttons.Controls.AddRange(New Control() {_NextButton, _EndButton})
        Controls.AddRange(New Control() {_Tasks, _Title, _Buttons})
        AddHandler _NextButton.Click, Sub() NextProject()
        AddHandler _EndButton.Click, AddressOf _EndButton_Click
        AddHandler FormClosing, AddressOf _FormClosing
    End Sub

    ''' <summary>
    ''' 試験を始める。isRestoreなら中断した試験をcontainerIndexのプロジェクトから再開する
    ''' </summary>
    Public Sub StartExam(exam As clsExam, containers As List(Of clsExamQuestContainer), containerIndex As Integer, isRestore As Boolean, studyFolderPath As String)
        Me.Exam = exam
        Me.Containers = containers
        Me.ContainerIndex = containerIndex
        _StudyFolderPath = studyFolderPath
        ExamEnd = False
        NoScoringEnd = False
        _IsTask = False
        _IsRunning = True
        _NextButton.Visible = True
        _EndButton.Text = "試験終了"
        OpenProject(Containers(containerIndex), isRestore, False)
        If Not isRestore Then SaveUserSettings()
    End Sub

    ''' <summary>
    ''' 今のプロジェクトを終えて次へ進む。最後のプロジェクトなら試験を終了する
    ''' </summary>
    Public Sub NextProject()
        If ContainerIndex + 1 >= Containers.Count Then
            EndExam()
            Return
        End If
        LeaveProject()
        ContainerIndex += 1
        Dim backup As New clsBackup
        backup.WriteBackupXml(Exam, Containers, ReviewMode, ContainerIndex)
        OpenProject(Containers(ContainerIndex), False, False)
    End Sub

    ''' <summary>
    ''' 試験を終了し、全プロジェクトを採点して結果を表示する
    ''' </summary>
    Public Sub EndExam()
        LeaveProject()
        _IsRunning = False
        ExamEnd = True
        ' 試験中に退避した学習者の状態を、採点と結果のために学習フォルダと結果フォルダへ
        Dim backupPath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
        clsMosBase.CopyDirectory(backupPath, _StudyFolderPath)
        clsMosBase.CopyDirectory(backupPath, Path.Combine(Path.GetDirectoryName(_StudyFolderPath), "Result"))
        For Each container As clsExamQuestContainer In Containers
            _Current = container
            container.OpenQuests(Window, False, _StudyFolderPath)
            Dim first As clsOfficeQuest = container.QuestObjects(0)
            first.BeforeOpen(False)
            Dim docPath As String = CopyDocument(False)
            Window.OpenFile(docPath)
            first.BeforeProject(False)
            MarkProject(docPath)
        Next
        For Each container As clsExamQuestContainer In Containers
            container.QuestObjects(0).BeforeClose()
            container.QuestObjects(0).AfterClose()
        Next
        clsBackup.DeleteBackupXml()
        ShowResults()
    End Sub

    ''' <summary>
    ''' 採点せずに試験を閉じる。学習者の状態を退避し、今のプロジェクトから再開できるようにする
    ''' </summary>
    Public Sub InterruptExam()
        NoScoringEnd = True
        LeaveProject()
        _IsRunning = False
        Dim backup As New clsBackup
        backup.WriteBackupXml(Exam, Containers, ReviewMode, ContainerIndex)
    End Sub

    ''' <summary>
    ''' 試験後に1問(isTask)またはその問題のプロジェクトを元の文書からやり直す
    ''' </summary>
    Public Sub StartReview(quest As clsExamQuest, isTask As Boolean)
        _IsTask = isTask
        ReviewMode = If(isTask, ReviewModes.Target, ReviewModes.Project)
        Dim container As clsExamQuestContainer = Containers.Find(Function(c) c.Quests.Contains(quest))
        If isTask Then
            container = New clsExamQuestContainer With {.ExamNo = quest.ExamNo, .ProjectNo = quest.ProjectNo}
            container.Quests.Add(quest)
        End If
        OpenProject(container, False, True)
        _NextButton.Visible = False
        _EndButton.Text = "復習終了"
        ExamListForm.Hide()
        Show()
    End Sub

    ''' <summary>
    ''' 復習を採点して終え、結果を表示する
    ''' </summary>
    Public Sub EndReview()
        Dim first As clsOfficeQuest = _Current.QuestObjects(0)
        first.Save()
        MarkProject(Path.Combine(_StudyFolderPath, DocumentName()))
        first.BeforeClose()
        first.AfterClose()
        ReviewMode = ReviewModes.None
        _IsTask = False
        ShowResults()
    End Sub

    ' 文書を学習フォルダにコピーして開き、プロジェクト(1問)を始める
    Private Sub OpenProject(container As clsExamQuestContainer, isRestore As Boolean, isOverwrite As Boolean)
        _Current = container
        _Current.OpenQuests(Window, ReviewMode <> ReviewModes.None, _StudyFolderPath)
        Dim first As clsOfficeQuest = _Current.QuestObjects(0)
        first.BeforeOpen(isRestore)
        Window.OpenFile(CopyDocument(isOverwrite))
        first.AfterLoad(False)
        first.BeforeProject(_IsTask)
        ShowProject()
    End Sub

    ' 元の文書と問題ごとの添付ファイルを学習フォルダにコピーする (学習者のファイルがあればそのまま)
    Private Function CopyDocument(isOverwrite As Boolean) As String
        Dim docPath As String = Path.Combine(_StudyFolderPath, DocumentName())
        If isOverwrite OrElse Not File.Exists(docPath) Then clsCommon.CopyFile(DocumentSourcePath(), docPath)
        For Each quest As clsExamQuest In _Current.Quests
            Dim folderPath As String = clsWordQuest.GetExamFileDirectory(quest.ExamNo, quest.QuestNo)
            If Not Directory.Exists(folderPath) Then Continue For
            For Each filePath As String In Directory.GetFiles(folderPath)
                Dim studyFilePath As String = Path.Combine(_StudyFolderPath, Path.GetFileName(filePath))
                If Not File.Exists(studyFilePath) Then clsCommon.CopyFile(filePath, studyFilePath)
            Next
        Next
        Return docPath
    End Function

    Private Sub LeaveProject()
        Dim first As clsOfficeQuest = _Current.QuestObjects(0)
        first.Save()
        first.AfterProject(_IsTask)
    End Sub

    ' 保存した文書を展開して各問題を採点し、プロジェクトを終える
    Private Sub MarkProject(docPath As String)
        Dim xmlFolderPath As String = clsWordQuest.WriteWordXML(docPath)
        For Each quest As clsOfficeQuest In _Current.QuestObjects
            quest.SetMark(False)
        Next
        clsWordQuest.DeleteWordXML(xmlFolderPath, "")
        _Current.QuestObjects(0).AfterProject(_IsTask)
    End Sub

    ' 1問の復習は mogiN-TT.ext、それ以外は mogiN-projectK.ext
    Private Function DocumentName() As String
        If _IsTask Then Return clsMosBase.ExamFileName(_Current.FileName, _Current.ExamNo, _Current.Quests(0).QuestNo)
        Return clsMosBase.ExamFileNameNew(_Current.FileName, _Current.ExamNo, _Current.ProjectNo)
    End Function

    ' data\N\examfile\N-TT.ext または data\N\mogiN-projectK.ext
    Private Function DocumentSourcePath() As String
        If _IsTask Then Return clsMosBase.GetExamFilePath(_Current.ExamNo, String.Format("{0}-{1:D2}{2}", _Current.ExamNo, _Current.Quests(0).QuestNo, Path.GetExtension(_Current.FileName)))
        Return clsMosBase.GetExamImageFilePath(_Current.ExamNo, _Current.FileName)
    End Function

    ' clsWordQuest.BeforeCloseが戻すWordの設定を試験前に保存する
    Private Sub SaveUserSettings()
        Dim filePath As String = Path.Combine(clsMosBase.GetHistoyFolderPath(), "userSettings.xml")
        With Window.App
            Dim settings As New Dictionary(Of String, Object) From {
                {"PrintBackgrounds", .Options.PrintBackgrounds},
                {"MoveFromTextColor", CInt(.Options.MoveFromTextColor)},
                {"MoveToTextColor", CInt(.Options.MoveToTextColor)},
                {"RevisionsBalloonShowConnectingLines", .ActiveWindow.View.RevisionsBalloonShowConnectingLines},
                {"RevisionsBalloonSide", CInt(.ActiveWindow.View.RevisionsBalloonSide)},
                {"TrackFormatting", .ActiveDocument.TrackFormatting},
                {"RevisedPropertiesMark", CInt(.Options.RevisedPropertiesMark)},
                {"RevisedPropertiesColor", CInt(.Options.RevisedPropertiesColor)},
                {"InsertedTextMark", CInt(.Options.InsertedTextMark)},
                {"InsertedTextColor", CInt(.Options.InsertedTextColor)},
                {"DeletedTextMark", CInt(.Options.DeletedTextMark)},
                {"DeletedTextColor", CInt(.Options.DeletedTextColor)},
                {"TrackMoves", .ActiveDocument.TrackMoves},
                {"MarkupMode", CInt(.ActiveWindow.View.MarkupMode)},
                {"RevisionsMarkup", CInt(.ActiveWindow.View.RevisionsFilter.Markup)},
                {"RevisionsView", CInt(.ActiveWindow.View.RevisionsFilter.View)},
                {"ShowFieldCodes", .ActiveWindow.View.ShowFieldCodes},
                {"BibliographyStyle", .Bibliography.BibliographyStyle}}
            For Each setting As KeyValuePair(Of String, Object) In settings
                clsCommon.WriteUserSettingsXml(filePath, setting.Key, setting.Value)
            Next
        End With
    End Sub

    Private Sub ShowProject()
        _Title.Text = String.Format("{0}  プロジェクト {1} / {2}", Exam.Name, ContainerIndex + 1, Containers.Count)
        If ReviewMode <> ReviewModes.None Then _Title.Text = String.Format("{0}  復習", Exam.Name)
        Dim lines As New List(Of String)
        For Each quest As clsExamQuest In _Current.Quests
            lines.Add(String.Format("{0}-{1:D2}  {2}", quest.ExamNo, quest.QuestNo, quest.Text))
        Next
        _Tasks.Text = String.Join(vbCrLf, lines)
    End Sub

    ' 問題ごとの正誤と得点
    Private Sub ShowResults()
        If ExamListForm.IsDisposed Then ExamListForm = New Form
        ExamListForm.Text = clsMos.AppConstName & "  結果"
        ExamListForm.Controls.Clear()
        Dim list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}
        list.Columns.Add("問題", 80)
        list.Columns.Add("結果", 80)
        list.Columns.Add("指示", 600)
        For Each quest As clsExamQuest In Exam.Quests
            list.Items.Add(New ListViewItem(New String() {String.Format("{0}-{1:D2}", quest.ExamNo, quest.QuestNo), If(quest.IsRight, "正解", "不正解"), quest.Text}) With {.Tag = quest})
        Next
        Dim score As New Label With {.Dock = DockStyle.Top, .Text = String.Format("得点 {0} / {1}", Exam.Score, Exam.Quests.Count)}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40}
        For Each isTask As Boolean In {True, False}
            Dim review As New Button With {.Text = If(isTask, "この問題を復習", "このプロジェクトを復習"), .AutoSize = True}
            Dim forTask As Boolean = isTask
            AddHandler review.Click, Sub()
                                         If list.SelectedItems.Count > 0 Then StartReview(list.SelectedItems(0).Tag, forTask)
                                     End Sub
            buttons.Controls.Add(review)
        Next
        ExamListForm.Controls.AddRange(New Control() {list, score, buttons})
        ExamListForm.Size = New Size(800, 500)
        ExamListForm.Show()
        Hide()
    End Sub

    Private Sub _EndButton_Click(sender As Object, e As EventArgs)
        If ReviewMode <> ReviewModes.None Then
            EndReview()
        ElseIf MessageBox.Show("試験を終了して採点しますか?", clsMos.AppConstName, MessageBoxButtons.YesNo) = DialogResult.Yes Then
            EndExam()
        End If
    End Sub

    Private Sub _FormClosing(sender As Object, e As FormClosingEventArgs)
        If _IsRunning Then InterruptExam()
    End Sub
End Class


''' <summary>
''' スタートメニュー：模擬試験を選んで始める
''' </summary>
Public Class fomStartMenu
    Inherits Form

    ''' <summary>受験中の試験</summary>
    Public Property Exam As clsExam
    ''' <summary>学習フォルダ (プログラムの終了時に閉じる)</summary>
    Public ReadOnly Property StudyFolder As New clsMosBase.clsStudyFolder

    Private _Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(20)}
    Private _ExamButtons As New List(Of Button)
    Private _ResumeButton As New Button With {.Text = "中断した試験を再開", .Width = 200}
    Private _DiscardButton As New Button With {.Text = "中断した試験を破棄", .Width = 200}

    Public Sub New()
        Text = clsMos.AppConstName
        Icon = clsMosBase.GetMainIcon()
        Size = New Size(360, 440)
        _Buttons.Controls.Add(New Label With {.Text = clsMos.BookConstName, .AutoSize = True})
        For examNo As Short = 1 To clsMos.ExamQty
            Dim no As Short = examNo
            Dim button As New Button With {.Text = "模擬試験" & examNo, .Width = 200}
            AddHandler button.Click, Sub() StartExam(no)
            _ExamButtons.Add(button)
        Next
        Dim randomButton As New Button With {.Text = "ランダム試験", .Width = 200}
        AddHandler randomButton.Click, Sub() StartRandomExam(New Random)
        _ExamButtons.Add(randomButton)
        _Buttons.Controls.AddRange(_ExamButtons.ToArray())
        _Buttons.Controls.AddRange(New Control() {_ResumeButton, _DiscardButton})
        Controls.Add(_Buttons)
        AddHandler _ResumeButton.Click, Sub() ResumeExam()
        AddHandler _DiscardButton.Click, Sub() DiscardExam()
        AddHandler Activated, Sub() ShowBackupChoice()
        AddHandler FormClosed, AddressOf _FormClosed
        ShowBackupChoice()
    End Sub

    ' 中断した試験があれば、再開か破棄を選ぶまで新しい試験は始めない
    Private Sub ShowBackupChoice()
        Dim isExist As Boolean = clsBackup.IsExist
        _ResumeButton.Visible = isExist
        _DiscardButton.Visible = isExist
        _ExamButtons.ForEach(Sub(button) button.Enabled = Not isExist)
    End Sub

    ''' <summary>
    ''' 受験中の試験の画面
    ''' </summary>
    Public ReadOnly Property ExamForm As fomExam
        Get
            Return fomExam
        End Get
    End Property

    ''' <summary>
    ''' 模擬試験examNoを始める
    ''' </summary>
    Public Sub StartExam(examNo As Short)
        Dim newExam As New clsExam
        newExam.SetExamXml(clsXml.GetRootNode(clsXml.LoadXml(clsMos.GetExamTextFilePath(examNo), False)))
        RunExam(newExam, clsExamQuestContainer.GetContainerList(newExam), 0, False, fomExam.ReviewModes.None)
    End Sub

    ''' <summary>
    ''' 模擬試験1～5からプロジェクトを選んだランダム試験を始める
    ''' </summary>
    Public Sub StartRandomExam(random As Random)
        Dim newExam As clsExam = clsExam.CreateRandom(random)
        RunExam(newExam, clsExamQuestContainer.GetContainerList(newExam), 0, False, fomExam.ReviewModes.None)
    End Sub

    ''' <summary>
    ''' 中断した試験を、記録したプロジェクトから再開する
    ''' </summary>
    Public Sub ResumeExam()
        Dim backup As New clsBackup
        Dim savedExam As clsExam = backup.ReadBackupXml()
        RunExam(savedExam, backup.ReadBackupContainerListXml(savedExam), backup.ReadBackupQuestContainerIndexXml(), True, backup.ReadBackupReviewModeXml())
    End Sub

    ''' <summary>
    ''' 中断した試験を破棄する。各プロジェクトの試験終了後処理が退避した状態を消す
    ''' </summary>
    Public Sub DiscardExam()
        Dim backup As New clsBackup
        Dim savedExam As clsExam = backup.ReadBackupXml()
        If StudyFolder.Open() Then
            Dim window As New clsWordWindow
            For Each container As clsExamQuestContainer In backup.ReadBackupContainerListXml(savedExam)
                container.OpenQuests(window, False, StudyFolder.Path)
                container.QuestObjects(0).AfterClose()
            Next
            window.CloseOffice(False)
        End If
        clsBackup.DeleteBackupXml()
        ShowBackupChoice()
    End Sub

    Private Sub RunExam(newExam As clsExam, containers As List(Of clsExamQuestContainer), containerIndex As Integer, isRestore As Boolean, reviewMode As fomExam.ReviewModes)
        If Not StudyFolder.Open() Then Return
        If Not isRestore Then StudyFolder.Clear()
        Exam = newExam
        fomExam.ReviewMode = reviewMode
        fomExam.Show()
        fomExam.StartExam(newExam, containers, containerIndex, isRestore, StudyFolder.Path)
    End Sub

    ' 中断した試験があれば学習フォルダを残す
    Private Sub _FormClosed(sender As Object, e As FormClosedEventArgs)
        If fomExam.Visible Then fomExam.Close()
        If Not clsBackup.IsExist Then StudyFolder.Close()
    End Sub
End Class

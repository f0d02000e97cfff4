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

    Public Sub New()
        Text = clsMos.AppConstName
        Icon = clsMosBase.GetMainIcon()
        Size = New Size(360, 360)
        _Buttons.Controls.Add(New Label With {.Text = clsMos.BookConstName, .AutoSize = True})
        For examNo As Short = 1 To clsMos.ExamQty
            Dim no As Short = examNo
            Dim button As New Button With {.Text = "模擬試験" & examNo, .Width = 200}
            AddHandler button.Click, Sub() StartExam(no)
            _Buttons.Controls.Add(button)
        Next
        Controls.Add(_Buttons)
        AddHandler FormClosed, AddressOf _FormClosed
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
        RunExam(newExam, clsExamQuestContainer.GetContainerList(newExam), 0, False)
    End Sub

    Private Sub RunExam(newExam As clsExam, containers As List(Of clsExamQuestContainer), containerIndex As Integer, isRestore As Boolean)
        If Not StudyFolder.Open() Then Return
        If Not isRestore Then StudyFolder.Clear()
        Exam = newExam
        fomExam.Show()
        fomExam.StartExam(newExam, containers, containerIndex, isRestore, StudyFolder.Path)
    End Sub

    ' 中断した試験があれば学習フォルダを残す
    Private Sub _FormClosed(sender As Object, e As FormClosedEventArgs)
        If fomExam.Visible Then fomExam.Close()
        If Not clsBackup.IsExist Then StudyFolder.Close()
    End Sub
End Class

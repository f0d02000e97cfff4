Imports System.IO

''' <summary>
''' スタートメニューから模擬試験を受け、学習者として答えて終了し、採点結果を確かめる
''' </summary>
Public Class ExamTests
    Implements IDisposable

    Private _Menu As New fomStartMenu

    Public Sub New()
        clsBackup.DeleteBackupXml()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Menu.ExamForm.Hide()
        _Menu.StudyFolder.Close()
        _Menu.Dispose()
    End Sub

    Private ReadOnly Property Exam As fomExam
        Get
            Return _Menu.ExamForm
        End Get
    End Property

    Private ReadOnly Property Word As Word.Application
        Get
            Return Exam.Window.App
        End Get
    End Property

    ' 受験者としてプロジェクトprojectNoまで進む
    Private Sub GoToProject(projectNo As Integer)
        Do While Exam.Containers(Exam.ContainerIndex).ProjectNo <> projectNo
            Exam.NextProject()
        Loop
    End Sub

    ' 学習者が保存した文書：開いている文書のファイルをWordの部品(名前, XML)から作る
    Private Sub SaveDocument(ParamArray parts As String())
        Using zip As New Ionic.Zip.ZipFile
            For i As Integer = 0 To parts.Length - 1 Step 2
                zip.AddEntry(parts(i), parts(i + 1))
            Next
            zip.Save(Word.ActiveDocument.FullName)
        End Using
    End Sub

    Private Shared Function Body(paragraphs As String) As String
        Return "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & paragraphs & "</w:body></w:document>"
    End Function

    Private Function IsRight(questNo As Integer) As Boolean
        Return Exam.Exam.Quests.Find(Function(q) q.QuestNo = questNo).IsRight
    End Function

    <Fact>
    Public Sub MockExam1()
        _Menu.StartExam(1)
        GoToProject(5)
        Word.ActiveDocument.AutoHyphenation = False
        GoToProject(8)
        Word.Options.SaveInterval = 0
        Exam.EndExam()
        Assert.True(Exam.ExamEnd)
        Console.Error.WriteLine(String.Join(",", Exam.Exam.Quests.ConvertAll(Function(q) q.QuestNo & ":" & q.IsRight)))
        Assert.True(IsRight(2), "2")
        Assert.True(IsRight(21), "21")
        Assert.False(IsRight(16), "16")
    End Sub
End Class

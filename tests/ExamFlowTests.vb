Imports System.IO

''' <summary>
''' 中断した試験の再開、試験後の復習、ランダム試験
''' </summary>
Partial Public Class ExamTests
    <Fact>
    Public Sub ResumeAnInterruptedExam()
        _Menu.StartExam(2)
        GoToProject(2)
        SaveDocument("word/document.xml", Body("<w:p><w:r><w:rPr><w:lang w:val=""es-ES""/></w:rPr><w:t>Boda de otoño</w:t></w:r></w:p>"))
        Exam.NextProject()
        Exam.Close()
        Assert.True(clsBackup.IsExist)
        _Menu.ResumeExam()
        Assert.Equal(3, Exam.Containers(Exam.ContainerIndex).ProjectNo)
        Exam.EndExam()
        Assert.True(IsRight(5), "5")
    End Sub

    <Fact>
    Public Sub DiscardAnInterruptedExam()
        _Menu.StartExam(1)
        Exam.NextProject()
        Exam.Close()
        Dim buildingBlocks As String = Path.Combine(clsMos.GetHistoyFolderPath(), "backup", "Building Blocks Food.dotx")
        Assert.True(clsBackup.IsExist)
        Assert.True(File.Exists(buildingBlocks))
        _Menu.DiscardExam()
        Assert.False(clsBackup.IsExist)
        Assert.False(File.Exists(buildingBlocks))
    End Sub

    <Fact>
    Public Sub ReviewATaskAndAProject()
        _Menu.StartExam(1)
        Exam.EndExam()
        Exam.StartReview(Exam.Exam.Quests.Find(Function(q) q.QuestNo = 16), True)
        Assert.Equal("mogi1-16.docx", Word.ActiveDocument.Name)
        Word.ActiveDocument.AutoHyphenation = True
        Exam.EndReview()
        Assert.True(IsRight(16), "16")
        Exam.StartReview(Exam.Exam.Quests.Find(Function(q) q.QuestNo = 21), False)
        Assert.Equal("mogi1-project8.docm", Word.ActiveDocument.Name)
        Word.Options.SaveInterval = 7
        Exam.EndReview()
        Assert.False(IsRight(21), "21")
        Assert.Equal(fomExam.ReviewModes.None, Exam.ReviewMode)
    End Sub

    <Fact>
    Public Sub TakeARandomExam()
        Dim composed As clsExam = clsExam.CreateRandom(New Random(1))
        Dim projects = clsExamQuestContainer.GetContainerList(composed).ConvertAll(Function(c) Tuple.Create(CInt(c.ExamNo), CInt(c.ProjectNo)))
        Assert.Equal(clsMos.ExamRandomNo, composed.ExamNo)
        Assert.Equal({5, 5, 4, 4, 4, 1, 1, 1}, projects.ConvertAll(Function(p) p.Item1))
        Assert.Equal(8, projects.Distinct().Count())
        For Each excluded As Tuple(Of Integer, Integer) In clsMos._RamdomMustSelectQuestPatterns(0).Item2
            Assert.DoesNotContain(excluded, projects)
        Next
        Assert.All(composed.Quests, Sub(q) Assert.True(q.IsRandom))
        Assert.Equal(projects.IndexOf(Tuple.Create(5, 1)) + 1, composed.Quests.Find(Function(q) q.ExamNo = 5 AndAlso q.QuestNo = 3).ProjectIndex)

        ' 模擬試験5のプロジェクト1で差し込み印刷の宛先をつなぎ、テーマを保存する
        _Menu.StartRandomExam(New Random(1))
        Do Until Exam.Containers(Exam.ContainerIndex).ExamNo = 5 AndAlso Exam.Containers(Exam.ContainerIndex).ProjectNo = 1
            Exam.NextProject()
        Loop
        Dim studyPath As String = Path.GetDirectoryName(Word.ActiveDocument.FullName)
        Word.ActiveDocument.MailMerge.OpenDataSource(Path.Combine(studyPath, "顧客名簿.xlsx"), SQLStatement:="SELECT * FROM `Sheet1$`")
        Dim themePath As String = Path.Combine(clsMos.GetDocumentThemesPath(), "案内状.thmx")
        Directory.CreateDirectory(Path.GetDirectoryName(themePath))
        File.WriteAllText(themePath, "")
        Exam.EndExam()
        File.Delete(themePath)
        Assert.True(Exam.Exam.Quests.Find(Function(q) q.ExamNo = 5 AndAlso q.QuestNo = 3).IsRight, "5-03")
        Dim index As Integer = Exam.Containers.FindIndex(Function(c) c.ExamNo = 5 AndAlso c.ProjectNo = 1) + 1
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(studyPath), "Result", index & "_mogi5-project1.docx")))
    End Sub
End Class

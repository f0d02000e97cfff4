Imports System.IO

''' <summary>
''' 問題クラスの採点と前後処理を、Wordの代役で学習者の操作を残して確かめる
''' </summary>
Public Class QuestTests
    Private Shared Function NewQuest(examNo As Short, questNo As Short, projectNo As Short, fileName As String) As clsExamQuest
        Return New clsExamQuest With {.ExamNo = examNo, .QuestNo = questNo, .ProjectNo = projectNo, .FileName = fileName}
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub MarkReadsTheDocumentMarkedFinal(isFinal As Boolean)
        Dim window As New clsWordWindow
        window.App.Documents.Add().Final = isFinal
        Dim quest = NewQuest(5, 5, 2, "mogi5-project2.docx")
        Dim task As New Q5_05
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.SetMark(False)
        Assert.Equal(isFinal, quest.IsRight)
    End Sub

    <Theory>
    <InlineData("    Selection.ClearFormatting", True)>
    <InlineData("    Selection.Font.Bold = False", False)>
    Public Sub MarkReadsTheRecordedMacroCode(lastMacroLine As String, isRight As Boolean)
        Dim window As New clsWordWindow
        Dim component As New Microsoft.Vbe.Interop.VBComponent With {.Name = "NewMacros"}
        component.CodeModule.AddFromString(String.Join(vbCrLf, "Sub 項目強調()", "    Selection.Font.Bold = True", "End Sub", "Sub 強調解除()", lastMacroLine, "End Sub"))
        window.App.Documents.Add().VBProject.VBComponents.List.Add(component)
        Dim quest = NewQuest(4, 8, 2, "mogi4-project2.docm")
        Dim task As New Q4_08
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.SetMark(False)
        Assert.Equal(isRight, quest.IsRight)
        window.App.CommandBars("Stop Recording").Visible = True
        task.SetMark(False)
        Assert.False(quest.IsRight)
    End Sub

    ' 学習者の自動保存の間隔はプロジェクトを離れる間も残り、ユーザーの値と登録はその間戻される
    <Theory>
    <InlineData(0, True)>
    <InlineData(7, False)>
    Public Sub SaveIntervalIsKeptAcrossLeavingTheProject(learnerInterval As Integer, isRight As Boolean)
        Dim backupPath As String = Path.Combine(clsMos.GetHistoyFolderPath(), "backup")
        For Each fileName As String In {"regiq1-8-1_SaveInterval.txt", "user_regiq1-8-1moto_SaveInterval.txt"}
            File.Delete(Path.Combine(backupPath, fileName))
        Next
        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 0, Microsoft.Win32.RegistryValueKind.DWord)
        Dim quest = NewQuest(1, 21, 8, "mogi1-project8.docm")
        Dim window As New clsWordWindow
        window.App.Documents.Add()
        window.App.Options.SaveInterval = 3
        Dim task As New Q1_21
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.BeforeProject(False)
        Assert.Equal(10, window.App.Options.SaveInterval)
        window.App.Options.SaveInterval = learnerInterval
        clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges", 1, Microsoft.Win32.RegistryValueKind.DWord)
        task.AfterProject(False)
        Assert.Equal(3, window.App.Options.SaveInterval)
        Assert.Equal(0, clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges"))

        Dim reopened As New clsWordWindow
        reopened.App.Documents.Add()
        Dim task2 As New Q1_21
        task2.Initialise(reopened, quest, False, Path.GetTempPath())
        task2.BeforeProject(False)
        Assert.Equal(1, clsCommon.GetRegValue(clsMos.OfficeOptionsKey, "KeepUnsavedChanges"))
        task2.SetMark(False)
        Assert.Equal(isRight, quest.IsRight)
    End Sub

    ' 試験後、プロジェクト2を採点し終えると、Normal.dotmは学習フォルダの1-06に退避した元のものに戻る
    <Fact>
    Public Sub NormalIsPutBackAfterGradingProject2()
        Dim normal As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        Dim studyFolder As New clsMosBase.clsStudyFolder
        studyFolder.Open()
        Dim original As String = Path.Combine(studyFolder.Path, "1-06", "Normal.dotm")
        Directory.CreateDirectory(Path.GetDirectoryName(original))
        File.WriteAllText(original, "元のNormal")
        Directory.CreateDirectory(Path.GetDirectoryName(normal))
        File.WriteAllText(normal, "学習者のNormal")
        Dim exam As fomExam = New fomStartMenu().ExamForm
        Dim task As New Q1_06
        task.Initialise(New clsWordWindow, NewQuest(1, 6, 2, "mogi1-project2.docx"), False, Path.GetTempPath())
        exam.ExamEnd = True
        Try
            task.AfterProject(False)
        Finally
            exam.ExamEnd = False
            studyFolder.Close()
        End Try
        Assert.Equal("元のNormal", File.ReadAllText(normal))
        File.Delete(normal)
    End Sub

    ' 表の下に「（2024年9月現在）」の段落がなければ1-20は不正解
    <Theory>
    <InlineData("（2024年9月現在）", True)>
    <InlineData("", False)>
    Public Sub MarkNeedsTheDateBelowTheTable(lastParagraph As String, isRight As Boolean)
        Dim studyFolder As New clsMosBase.clsStudyFolder
        studyFolder.Open()
        Dim docPath As String = Path.Combine(studyFolder.Path, "VELROVIK Food Deliveryのご案内.docx")
        Directory.CreateDirectory(Path.GetDirectoryName(docPath))
        File.WriteAllText(docPath, "")
        Dim window As New clsWordWindow
        Dim doc = window.App.Documents.Open(docPath)
        Dim table As New Word.Table
        table.Columns.List.AddRange({1, 2})
        table.Rows.List.AddRange({1, 2, 3})
        Dim cell As String = vbCr & ChrW(7)
        table.Range.Text = "関東" & cell & "東京都（160）、埼玉県（70）、千葉県（55）、神奈川県（127）" & cell & cell & "中部" & cell & "山梨県（20）、静岡県（43）、愛知県（45）" & cell & cell &
            "関西" & cell & "大阪府（82）、兵庫県（66）、京都府（10）、奈良県（3）" & cell & cell
        doc.Tables.List.Add(table)
        doc.Paragraphs.List.Add(New Word.Paragraph With {.Range = New Word.Range With {.Text = lastParagraph & vbCr}})
        For i As Integer = 1 To 16
            doc.Revisions.List.Add(New Word.Revision)
        Next
        doc.Revisions(1).Type = Word.WdRevisionType.wdRevisionInsert
        doc.Revisions(1).Range.Text = "160"
        doc.Revisions(2).Type = Word.WdRevisionType.wdRevisionDelete
        doc.Revisions(2).Range.Text = "154"
        doc.Save()
        Dim quest = NewQuest(1, 20, 7, "mogi1-project7.docx")
        Dim task As New Q1_20
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.SetMark(False)
        studyFolder.Close()
        Assert.Equal(isRight, quest.IsRight)
    End Sub
End Class

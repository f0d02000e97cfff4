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

    ' 改ページ位置の設定は段落書式のどの位置にあっても正解 (段落スタイルなし、次の段落と分離しない設定あり)
    <Theory>
    <InlineData("<w:pageBreakBefore/>")>
    <InlineData("<w:pStyle w:val=""a3""/><w:keepNext/><w:pageBreakBefore/>")>
    Public Sub MarkFindsPageBreakBeforeAmongParagraphProperties(pPr As String)
        Dim window As New clsWordWindow
        Dim para As New Word.Paragraph
        para.Range.Text = "ドゥラメンテ元住吉" & vbCr
        para.Range.WordOpenXML = "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:pPr>" & pPr & "</w:pPr></w:p></w:body></w:document>"
        window.App.Documents.Add().Paragraphs.List.Add(para)
        Dim quest = NewQuest(3, 3, 1, "mogi3-project1.docx")
        Dim task As New Q3_03
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.SetMark(False)
        Assert.True(quest.IsRight)
    End Sub
End Class

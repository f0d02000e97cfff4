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
    Private Const W As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"""

    ' 保存して展開した文書 (学習フォルダ\__文書名\word\ファイル)
    Private Shared Sub SaveUnpacked(folder As String, doc As Word.Document, fileName As String, xml As String)
        Directory.CreateDirectory(Path.Combine(folder, "__" & doc.Name, "word"))
        File.WriteAllText(Path.Combine(folder, "__" & doc.Name, "word", fileName), xml)
    End Sub

    ' 2-18: 番号のフィールドの後に空白を入れてラベルを続けた図表番号も正解
    <Fact>
    Public Sub MarkAcceptsCaptionWithSpaceAfterNumber()
        Dim window As New clsWordWindow
        window.App.Documents.Add().WordOpenXML = "<w:document " & W & "><w:body><w:p><w:r><w:t xml:space=""preserve"">Figure </w:t></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve""> SEQ Figure \* ARABIC </w:instrText></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>1</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>" &
            "<w:r><w:t xml:space=""preserve""> バスケットボール</w:t></w:r></w:p></w:body></w:document>"
        Dim quest = NewQuest(2, 18, 6, "mogi2-project6.docm")
        Dim task As New Q2_18
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.SetMark(False)
        Assert.True(quest.IsRight)
    End Sub

    ' 2-10: 編集を許可した最初と最後の文が、いくつかの実行に分かれて保存されていても数える
    <Fact>
    Public Sub MarkFindsEditableSentencesSplitAcrossRuns()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "q2-10")
        Dim window As New clsWordWindow
        Dim doc As Word.Document = window.App.Documents.Add()
        doc.Sections.List.Add(New Word.Section)
        doc.Protect(Word.WdProtectionType.wdAllowOnlyReading, , "1234")
        SaveUnpacked(folder, doc, "settings.xml", "<w:settings " & W & "/>")
        SaveUnpacked(folder, doc, "document.xml", "<w:document " & W & "><w:body><w:p><w:permStart w:id=""1"" w:edGrp=""everyone""/>" &
            "<w:r><w:t>東富士小学校での最後の運動会でしたが、</w:t></w:r><w:r><w:t>優勝できたのでとてもいい思い出になりました。</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>6年生のおにいさんやおねえさんにたすけてもらって、</w:t></w:r><w:r><w:t>うれしかったです。ありがとう。</w:t></w:r><w:permEnd w:id=""1""/></w:p></w:body></w:document>")
        Dim quest = NewQuest(2, 10, 4, "mogi2-project4.docx")
        Dim task As New Q2_10
        task.Initialise(window, quest, False, folder)
        task.SetMark(False)
        Assert.True(quest.IsRight)
    End Sub

    ' 2-25: 表のセルにも「知的財産権」がある文書で、採点を止めずに行番号の継続まで見る
    <Theory>
    <InlineData("continuous", True)>
    <InlineData("newSection", False)>
    Public Sub MarkGradesLineNumberingPastTableCell(restart As String, isRight As Boolean)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "q2-25")
        Dim window As New clsWordWindow
        Dim doc As Word.Document = window.App.Documents.Add()
        SaveUnpacked(folder, doc, "document.xml", "<w:document " & W & "><w:body>" &
            "<w:p><w:pPr><w:sectPr><w:footerReference w:type=""default""/></w:sectPr></w:pPr></w:p><w:p><w:r><w:t>知的財産権</w:t></w:r></w:p>" &
            "<w:tbl><w:tr><w:tc><w:tcPr><w:tcW w:w=""2000"" w:type=""dxa""/></w:tcPr><w:p><w:r><w:t>知的財産権</w:t></w:r></w:p></w:tc></w:tr></w:tbl>" &
            "<w:sectPr><w:footerReference w:type=""default""/><w:lnNumType w:countBy=""1"" w:restart=""" & restart & """/></w:sectPr></w:body></w:document>")
        Dim quest = NewQuest(2, 25, 8, "mogi2-project8.docx")
        Dim task As New Q2_25
        task.Initialise(window, quest, False, folder)
        task.SetMark(False)
        Assert.Equal(isRight, quest.IsRight)
    End Sub

    ' 2-17: 解答のテンプレートを退避する前にもう一度開くと、退避した既定のNormal.dotmに戻す
    <Fact>
    Public Sub SecondOpenRestoresSavedNormalTemplate()
        Dim normalPath As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        For Each folder As String In {"2-17", "2-17_Answer"}
            Dim folderPath As String = Path.Combine(clsMos.GetHistoyFolderPath(), "backup", folder)
            If Directory.Exists(folderPath) Then Directory.Delete(folderPath, True)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(normalPath))
        File.WriteAllText(normalPath, "既定")
        Dim task As New Q2_17
        task.Initialise(New clsWordWindow, NewQuest(2, 17, 6, "mogi2-project6.docm"), False, Path.GetTempPath())
        task.BeforeOpen()
        File.WriteAllText(normalPath, "マクロを記録")
        task.BeforeOpen()
        Dim normal As String = File.ReadAllText(normalPath)
        File.Delete(normalPath)
        Assert.Equal("既定", normal)
    End Sub
End Class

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

    ' Option Explicitの後に罫線とフォントのダイアログを記録した55行のマクロと、太字で囲んだ「カレーベース」は正解
    <Fact>
    Public Sub MarkAcceptsTheRecordedMacroAfterOptionExplicit()
        Dim window As New clsWordWindow
        Dim doc As Word.Document = window.App.Documents.Add()
        Dim studyPath As String = Path.Combine(Path.GetTempPath(), "mogi4-02")
        SaveUnpacked(studyPath, doc, "vbaData.xml", "<?xml version=""1.0""?><wne:vbaSuppData xmlns:wne=""http://schemas.microsoft.com/office/word/2006/wordml"">" &
                     "<wne:mcds><wne:mcd wne:macroName=""PROJECT.NEWMACROS.文字書式設定""/></wne:mcds></wne:vbaSuppData>")
        For Each text As String In {"カレーベースの作り方", "あいびき肉　200g"}
            doc.Paragraphs.List.Add(New Word.Paragraph With {.Range = New Word.Range With {.Text = text}})
        Next
        For i As Integer = 1 To 6
            Dim character As New Word.Range
            character.Font.Bold = True
            character.Font.Borders.List.Add(New Word.Border With {.LineStyle = 1})
            doc.Paragraphs(1).Range.Characters.List.Add(character)
        Next
        Dim component As New Microsoft.Vbe.Interop.VBComponent With {.Name = "NewMacros"}
        component.CodeModule.Name = "NewMacros"
        component.CodeModule.AddFromString("Option Explicit
Sub 文字書式設定()
'
' 文字書式設定 Macro
'
'
    With Selection.Font
        With .Borders(1)
            .LineStyle = wdLineStyleSingle
            .LineWidth = wdLineWidth050pt
            .Color = wdColorAutomatic
        End With
        .Borders.Shadow = False
    End With
    With Options
        .DefaultBorderLineStyle = wdLineStyleSingle
        .DefaultBorderLineWidth = wdLineWidth050pt
        .DefaultBorderColor = wdColorAutomatic
    End With
    With Selection.Font
        .NameFarEast = ""+本文のフォント - 日本語""
        .NameAscii = ""+本文のフォント""
        .NameOther = ""+本文のフォント""
        .Name = ""+本文のフォント - 日本語""
        .Size = 10.5
        .Bold = True
        .Italic = False
        .Underline = wdUnderlineNone
        .UnderlineColor = wdColorAutomatic
        .StrikeThrough = False
        .DoubleStrikeThrough = False
        .Outline = False
        .Emboss = False
        .Shadow = False
        .Hidden = False
        .SmallCaps = False
        .AllCaps = False
        .Color = wdColorAutomatic
        .Engrave = False
        .Superscript = False
        .Subscript = False
        .Spacing = 0
        .Scaling = 100
        .Position = 0
        .Kerning = 1
        .Animation = wdAnimationNone
        .DisableCharacterSpaceGrid = False
        .EmphasisMark = wdEmphasisMarkNone
        .Ligatures = wdLigaturesNone
        .NumberSpacing = wdNumberSpacingDefault
        .NumberForm = wdNumberFormDefault
        .StylisticSet = wdStylisticSetDefault
        .ContextualAlternates = 0
    End With
End Sub")
        doc.VBProject.VBComponents.List.AddRange({New Microsoft.Vbe.Interop.VBComponent With {.Name = "ThisDocument"}, component})
        Dim quest = NewQuest(4, 2, 1, "mogi4-project1.docm")
        Dim task As New Q4_02
        task.Initialise(window, quest, False, studyPath)
        task.SetMark(False)
        Directory.Delete(studyPath, True)
        Assert.True(quest.IsRight)
    End Sub

    ' 試験終了時、学習フォルダから退避した差し込みのブックは結果フォルダの同名のブックとしてつなぎ直す
    <Fact>
    Public Sub MergeSourceIsReopenedFromTheResultFolderAtExamEnd()
        Using menu As New fomStartMenu
            menu.StudyFolder.Open()
            Dim studyPath As String = menu.StudyFolder.Path
            Dim workbook As String = Path.Combine(Path.GetDirectoryName(studyPath), "Result", "divinglist.xlsx")
            Directory.CreateDirectory(Path.GetDirectoryName(workbook))
            File.WriteAllText(workbook, "")
            Directory.CreateDirectory(Path.Combine(studyPath, "4-09"))
            File.WriteAllLines(Path.Combine(studyPath, "4-09", "regiq4-2-5.txt"), {Path.Combine(studyPath, "divinglist.xlsx"), "SELECT * FROM [会員リスト$]"}, System.Text.Encoding.GetEncoding("shift_jis"))
            Dim window As New clsWordWindow
            window.App.Documents.Add()
            Dim task As New Q4_09
            task.Initialise(window, NewQuest(4, 9, 2, "mogi4-09.docm"), False, studyPath)
            menu.ExamForm.ExamEnd = True
            task.BeforeProject(True)
            menu.ExamForm.ExamEnd = False
            menu.StudyFolder.Close()
            Assert.Equal(workbook, window.App.ActiveDocument.MailMerge.DataSource.Name)
        End Using
    End Sub

    ' 4-14の退避にあるフォルダは、同じ名前のフォルダとして学習フォルダに戻す
    <Fact>
    Public Sub FolderInTheBackupIsRestoredAsAFolder()
        Dim backupFolder As String = Path.Combine(clsMos.GetHistoyFolderPath(), "backup", "4-14_files", "宛名")
        Directory.CreateDirectory(backupFolder)
        File.WriteAllText(Path.Combine(backupFolder, "宛名.txt"), "")
        Using menu As New fomStartMenu
            menu.StudyFolder.Open()
            Dim task As New Q4_14
            task.Initialise(New clsWordWindow, NewQuest(4, 14, 4, "mogi4-project4.docx"), False, menu.StudyFolder.Path)
            task.BeforeOpen()
            Dim isRestored As Boolean = File.Exists(Path.Combine(menu.StudyFolder.Path, "宛名", "宛名.txt"))
            menu.StudyFolder.Close()
            Directory.Delete(Path.GetDirectoryName(backupFolder), True)
            Assert.True(isRestored)
        End Using
    End Sub

    ' 改ページ位置 (3-03) と次の段落と分離しない (2-07) の設定は段落書式のどの位置にあっても正解 (段落スタイルなし、ほかの設定あり)
    <Theory>
    <InlineData(3, 3, 1, "ドゥラメンテ元住吉", "<w:pageBreakBefore/>")>
    <InlineData(3, 3, 1, "ドゥラメンテ元住吉", "<w:pStyle w:val=""a3""/><w:keepNext/><w:pageBreakBefore/>")>
    <InlineData(2, 7, 2, "■ブランド", "<w:keepNext/>")>
    Public Sub MarkFindsTheSettingAmongParagraphProperties(examNo As Short, questNo As Short, projectNo As Short, text As String, pPr As String)
        Dim window As New clsWordWindow
        Dim para As New Word.Paragraph
        para.Range.Text = text & vbCr
        para.Range.WordOpenXML = "<w:document " & W & "><w:body><w:p><w:pPr>" & pPr & "</w:pPr></w:p></w:body></w:document>"
        window.App.Documents.Add().Paragraphs.List.Add(para)
        Dim quest = NewQuest(examNo, questNo, projectNo, "mogi" & examNo & "-project" & projectNo & ".docx")
        Dim task As clsWordQuest = Activator.CreateInstance(GetType(clsWordQuest).Assembly.GetType(String.Format("MOS365.Q{0}_{1:00}", examNo, questNo)))
        task.Initialise(window, quest, False, Path.GetTempPath())
        task.SetMark(False)
        Assert.True(quest.IsRight)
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
        ' 1-20で比較した結果の文書 (試験データにある名前)
        Dim comparedPath As String = Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "1", "examfile", "1-20"))(0)
        Dim docPath As String = Path.Combine(studyFolder.Path, Path.GetFileName(comparedPath))
        Directory.CreateDirectory(Path.GetDirectoryName(docPath))
        File.Copy(comparedPath, docPath, True)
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

Imports System.IO

''' <summary>
''' スタートメニューから模擬試験を受け、学習者として答えて終了し、採点結果を確かめる
''' </summary>
Partial Public Class ExamTests
    Implements IDisposable

    Private _Menu As New fomStartMenu

    ' 前の試験の中断データと退避した状態を残さない
    Public Sub New()
        clsBackup.DeleteBackupXml()
        Dim backupPath As String = Path.Combine(clsMos.GetHistoyFolderPath(), "backup")
        If Directory.Exists(backupPath) Then Directory.Delete(backupPath, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Menu.ExamForm.ExamListForm.Dispose()
        _Menu.ExamForm.Dispose()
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

    Private Const W As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"""

    Private Shared Function Body(paragraphs As String) As String
        Return "<w:document " & W & "><w:body>" & paragraphs & "</w:body></w:document>"
    End Function

    ' 段落中のフィールド (コードと表示結果)
    Private Shared Function Field(code As String, result As String) As String
        Return "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">" & code & "</w:instrText></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>" & result & "</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>"
    End Function

    ' 学習者がWordから保存したファイル (テーマ、スタイルセットなど)
    Private Shared Sub SaveUserFile(filePath As String, Optional text As String = "")
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, text)
    End Sub

    Private Function IsRight(questNo As Integer) As Boolean
        Return Exam.Exam.Quests.Find(Function(q) q.QuestNo = questNo).IsRight
    End Function

    <Fact>
    Public Sub MockExam1()
        Dim normal As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        SaveUserFile(normal, "元のNormal")
        _Menu.StartExam(1)
        GoToProject(2)
        File.WriteAllText(normal, "学習者のNormal")
        GoToProject(5)
        Assert.Equal("学習者のNormal", File.ReadAllText(Path.Combine(clsMos.GetHistoyFolderPath(), "backup", "1-06_Answer", "Normal.dotm")))
        Word.ActiveDocument.AutoHyphenation = True
        GoToProject(8)
        Word.Options.SaveInterval = 0
        Exam.EndExam()
        Assert.True(Exam.ExamEnd)
        Assert.True(IsRight(2), "2")
        Assert.True(IsRight(16), "1-16 保存した文書の自動ハイフネーション")
        Assert.True(IsRight(21), "21")
        Assert.False(IsRight(17), "1-17 索引項目を登録していない")
        File.Delete(normal)
    End Sub

    <Fact>
    Public Sub MockExam2()
        _Menu.StartExam(2)
        GoToProject(2)
        SaveDocument("word/document.xml", Body("<w:p><w:r><w:rPr><w:lang w:val=""es-ES""/></w:rPr><w:t>Boda de otoño</w:t></w:r></w:p>"))
        GoToProject(6)
        SaveDocument("word/document.xml", Body("<w:p><w:r><w:pict><v:shape xmlns:v=""urn:schemas-microsoft-com:vml""><v:textbox><w:txbxContent><w:p>" &
            "<w:fldSimple w:instr="" USERINITIALS   \* MERGEFORMAT ""><w:r><w:t>KY</w:t></w:r></w:fldSimple></w:p></w:txbxContent></v:textbox></v:shape></w:pict></w:r></w:p>"))
        GoToProject(8)
        SaveDocument("word/document.xml", Body("<w:p><w:pPr><w:sectPr><w:footerReference w:type=""default""/></w:sectPr></w:pPr></w:p>" &
            "<w:p><w:r><w:t>知的財産権</w:t></w:r></w:p><w:sectPr><w:footerReference w:type=""default""/><w:lnNumType w:countBy=""1"" w:restart=""continuous""/></w:sectPr>"))
        Exam.EndExam()
        Assert.True(IsRight(5), "2-05 タイトルをスペイン語に")
        Assert.True(IsRight(25), "2-25 行番号を解除・前のセクションから継続")
        Assert.False(IsRight(19), "2-19 USERNAMEでなくUSERINITIALSを挿入")
    End Sub

    <Fact>
    Public Sub MockExam3()
        Dim theme As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "参加者募集.thmx")
        _Menu.StartExam(3)
        GoToProject(6)
        SaveDocument("word/styles.xml", "<w:styles " & W & "/>",
                     "word/document.xml", Body("<w:p><w:r><w:t>防犯インフォメーション</w:t></w:r></w:p><w:sectPr><w:lnNumType w:countBy=""1"" w:restart=""newSection""/></w:sectPr>"))
        GoToProject(7)
        SaveUserFile(theme)
        SaveDocument("word/document.xml", Body(""),
                     "word/vbaData.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><wne:vbaSuppData xmlns:wne=""http://schemas.microsoft.com/office/word/2006/wordml"">" &
                     "<wne:mcds><wne:mcd wne:macroName=""PROJECT.NEWMACROS.表題"" wne:name=""Project.NewMacros.表題""/></wne:mcds></wne:vbaSuppData>")
        Exam.EndExam()
        File.Delete(theme)
        Assert.True(IsRight(18), "3-18 行番号をセクションごとに振り直す")
        Assert.True(IsRight(24), "3-24 テーマを参加者募集として保存")
        Assert.False(IsRight(21), "3-21 マクロ名がタイトルでなく表題")
        ' 試験後に新商品案内.docxが開けなければ、解答ファイルをひな形に戻して開き、それを採点する
        Dim task15 As clsOfficeQuest = Exam.Containers.Find(Function(c) c.ProjectNo = 5).QuestObjects(0)
        task15.BeforeProject(False)
        task15.SetMark(False)
        Assert.Equal("mogi3-project5.docx", Word.ActiveDocument.Name)
    End Sub

    <Fact>
    Public Sub MockExam4()
        Dim fonts As String = Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts", "レシピ.xml")
        Dim normal As String = clsMos.GetTemplatesNormalFilePath(clsCommon.IsStoreOffice)
        SaveUserFile(normal, "利用者の標準テンプレート")
        _Menu.StartExam(4)
        SaveUserFile(fonts, "<a:fontScheme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" name=""レシピ"">" &
                     "<a:majorFont><a:latin typeface=""""/><a:ea typeface=""ＭＳ ゴシック""/></a:majorFont></a:fontScheme>")
        ' 4-07で学習者が変えた標準テンプレートは、試験の後で利用者のものに戻る
        GoToProject(2)
        SaveUserFile(normal, "4-07で変更した標準テンプレート")
        GoToProject(5)
        SaveUserFile(Path.Combine(clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice), "給食試食会.dotx"))
        GoToProject(8)
        SaveDocument("word/document.xml", Body("<w:p><w:r><w:t>今月のおすすめ（</w:t></w:r><w:sdt><w:sdtPr><w:date w:fullDate=""2024-10-01T00:00:00Z"">" &
            "<w:dateFormat w:val=""M月""/><w:lid w:val=""ja-JP""/><w:storeMappedDataAs w:val=""dateTime""/><w:calendar w:val=""japan""/></w:date></w:sdtPr>" &
            "<w:sdtContent><w:r><w:t>10月</w:t></w:r></w:sdtContent></w:sdt><w:r><w:t>）</w:t></w:r></w:p>"))
        Exam.EndExam()
        File.Delete(fonts)
        Dim normalText As String = File.ReadAllText(normal)
        File.Delete(normal)
        Assert.Equal("利用者の標準テンプレート", normalText)
        Assert.True(IsRight(16), "4-16 スタイルセットを給食試食会として保存")
        Assert.True(IsRight(23), "4-23 日付コンテンツコントロール")
        Assert.False(IsRight(4), "4-04 見出しのフォントがＭＳ Ｐゴシックでない")
    End Sub

    <Fact>
    Public Sub MockExam5()
        _Menu.StartExam(5)
        GoToProject(5)
        SaveDocument("word/document.xml", Body("<w:p>" & Field(" AUTHOR  \* Lower  \* MERGEFORMAT ", "kanto union") & "</w:p>" &
            "<w:p><w:r><w:t xml:space=""preserve"">乾杯は </w:t></w:r><w:r><w:rPr><w:lang w:val=""it-IT""/></w:rPr><w:t>vino rosso</w:t></w:r></w:p>"))
        GoToProject(7)
        Dim book As New Microsoft.Office.Interop.Word.Source
        book.Field("Year") = "2021" : book.Field("Title") = "事例で学ぶファシリティーマネジメント" : book.Field("SourceType") = "Book"
        book.Field("Author/b:Author/b:NameList/b:Person/b:Last") = "奥村六郎" : book.Field("Publisher") = "奥村書房"
        Word.ActiveDocument.Bibliography.Sources.List.Add(book)
        GoToProject(8)
        Dim workbook As String = Path.Combine(Path.GetDirectoryName(Word.ActiveDocument.FullName), "モニター会員.xlsx")
        File.WriteAllText(workbook, "学習者が編集した宛先")
        Dim greeting As String = "<w:p>" & Field(" MERGEFIELD 氏名 ", "«氏名»") & "<w:r><w:t xml:space=""preserve""> 様</w:t></w:r></w:p>"
        SaveDocument("word/document.xml", Body(greeting & greeting.Replace("氏名 ", """氏名"" ")))
        Exam.EndExam()
        Assert.True(IsRight(14), "5-14 vino rossoをイタリア語に")
        Assert.True(IsRight(21), "5-21 問題文の著者で参考文献を追加")
        Assert.True(IsRight(25), "5-25 差し込みフィールド氏名と様 (引用符付きも)")
        Assert.False(IsRight(12), "5-12 AUTHORを小文字で挿入")
        ' 5-25だけを復習すると、学習者の編集した宛先のブックが戻る
        Exam.StartReview(Exam.Exam.Quests.Find(Function(q) q.QuestNo = 25), True)
        Assert.Equal("学習者が編集した宛先", File.ReadAllText(workbook))
    End Sub
End Class

' Keeps 問い合わせ.docx in the desktop study folder during a task and restores the DontUpdateLinks
' Office option afterwards. BeforeProject copies the document from the history backup when one
' exists, otherwise from resources. AfterProject moves the desktop copy into backup while the exam
' is open, closes Office, and writes the saved registry text back. Both run for task calls only.
' AfterClose deletes the desktop and backup copies with no condition, so the next BeforeProject
' starts from the resource original.
Imports Microsoft.Office.Interop
Imports log4net
Public Class Q4_13
    Inherits Q4_Pj3Base
    Dim logger As ILog = LogManager.GetLogger("LQ413")
    ''' <summary>
    ''' The base preparation runs for every call, but only task calls go on to place the document.
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
            If Not isTask Then
                Return
            End If
            Dim fom As fomExam = fomExam
            Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim dirHistoryBackup = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim dirResourcesStudy = clsMosBase.GetResourcesFolderPath(4)
            Dim fileMatome = IO.Path.Combine(dirDesktopStudy, "問い合わせ.docx")
            Dim fileMatomeOrg = IO.Path.Combine(dirResourcesStudy, "問い合わせ.docx")
            Dim fileMatomeBackup = IO.Path.Combine(dirHistoryBackup, "問い合わせ.docx")
            ' A backup exists only when an earlier AfterProject ran with the exam still open and
            ' no AfterClose has deleted it since.
            If IO.File.Exists(fileMatomeBackup) Then
                CopyFile(fileMatomeBackup, fileMatome)
            Else
                CopyFile(fileMatomeOrg, fileMatome)
            End If
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        Try
            If Not isTask Then
                Return
            End If
            Dim fom As fomExam = fomExam
            Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim dirHistoryBackup = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim dirResultStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")
            ' OPEN状態の回答ファイルの保存
            Dim fileMatome = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName, "問い合わせ.docx")
            Dim fileMatomeBackup = IO.Path.Combine(dirHistoryBackup, "問い合わせ.docx")
            ' Exam open: Office is closed, the desktop file is copied to backup, there is a
            ' two-second pause, and then the desktop file is deleted. Once the exam has ended, the
            ' desktop file stays where it is and only Office is closed.
            If Not fom.ExamEnd Then
                _App.CloseOffice(False)
                If IO.File.Exists(fileMatome) Then
                    CopyFile(fileMatome, fileMatomeBackup)  '       デスクトップからのファイルコピー
                    System.Threading.Thread.Sleep(2000) '       コピー後にファイル削除するとエラーになることを防ぐ
                    DeleteFile(fileMatome, 0)
                End If
            End If
            _App.CloseOffice(False)

            Dim fileName4 As String = "user_regiq4-3-4moto_DontUpdateLinks.txt"
            Dim fileReg = ""
            ' Registry source: the history backup before the exam ends, the desktop study folder
            ' after. The text is read as Shift_JIS and written as the DWord DontUpdateLinks under
            ' OfficeOptionsKey.
            If fom.ExamEnd = False Then
                fileReg = IO.Path.Combine(dirHistoryBackup, fileName4)
            Else
                fileReg = IO.Path.Combine(dirDesktopStudy, fileName4)
            End If
            If IO.File.Exists(fileReg) Then
                Dim sr As New IO.StreamReader(fileReg, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim reg = sr.ReadToEnd
                sr.Close()
                SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", reg, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the base first and closes Office, then deletes both document copies with no review-mode
    ''' check. Exceptions inside the Try are dropped.
    ''' </summary>
    Public Overrides Sub AfterClose()
        MyBase.AfterClose()
        Dim dirDesktopStudy = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim dirHistoryBackup As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
        _App.CloseOffice(False)
        Try
            Dim fileMatome = IO.Path.Combine(dirDesktopStudy, "問い合わせ.docx")
            Dim fileMatomeBackup = IO.Path.Combine(dirHistoryBackup, "問い合わせ.docx")
            If IO.File.Exists(fileMatome) Then
                IO.File.Delete(fileMatome)
            End If
            If IO.File.Exists(fileMatomeBackup) Then
                IO.File.Delete(fileMatomeBackup)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when at least one inline shape is linked to a source named 問い合わせ.docx and the
    ''' document's last paragraph holds exactly one inline shape. The last-paragraph test ignores
    ''' which shape matched, so its result is the same on every pass. No match, or no inline shapes
    ''' at all, gives False.
    ''' </summary>
    Private Function Check_Link(ByVal sLinkID As String) As Boolean

        Dim doc As Word.Document
        doc = _Word.App.ActiveDocument

        Dim i As Integer
        Dim bRtn As Boolean = False

        For i = 1 To doc.InlineShapes.Count
            If Not IsNothing(doc.InlineShapes.Item(i).LinkFormat) AndAlso doc.InlineShapes.Item(i).LinkFormat.SourceName = "問い合わせ.docx" Then
                If doc.Paragraphs.Last.Range.InlineShapes.Count = 1 Then
                    bRtn = True
                End If
            End If
        Next
        Return bRtn
    End Function
End Class

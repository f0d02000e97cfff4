' Carries Word's legal-blackline compare default and the task document across leaving and
' re-entering the task, and grades the document. During the exam, AfterProject records the setting
' as a single 0 or 1 in a text file. After closing Office it moves the task document from the
' study folder into the backup folder and deletes a second resource document. BeforeProject reads
' the record, opens the task document if it is present and reapplies the setting, turning it off
' when there is no record. Mark reopens the document and checks settings, table content, a date
' line and revisions; AfterClose deletes the documents and the record.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q1_20
    Inherits Q1_Pj7Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ120")
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)

        MyBase.BeforeProject(isTask)

        Dim docPath As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim backupFolderPath As String = Path.Combine(clsMos.GetHistoyFolderPath, "backup")

        Dim buFilePath As String = ""
        Dim tmpFilePath As String = ""

        Dim exam As fomExam = fomExam
        Dim legalBlacklineFromFile As Boolean = True

        If exam.ExamEnd = False Then
            tmpFilePath = Path.Combine(backupFolderPath, "regiq1-7-1.txt")
            buFilePath = Path.Combine(docPath, "VELROVIK Food Deliveryのご案内.docx")
        Else
            ' Once the exam has ended, the reset flag is cleared and both the record and the
            ' document are taken from the study folder.
            fomExam.IsReset = False
            tmpFilePath = Path.Combine(docPath, "regiq1-7-1.txt")
            buFilePath = Path.Combine(docPath, "VELROVIK Food Deliveryのご案内.docx")
        End If

        If System.IO.File.Exists(tmpFilePath) Then
            Using sr As New StreamReader(tmpFilePath, System.Text.Encoding.GetEncoding("shift_jis"))

                ' The whole record is converted with CInt: "0" gives False and any other integer,
                ' e.g. "1", gives True. Text that CInt cannot convert throws here, and nothing in
                ' this method catches it.
                If CInt(sr.ReadToEnd) = 0 Then
                    legalBlacklineFromFile = False
                Else
                    legalBlacklineFromFile = True
                End If

                sr.Close()
            End Using
        End If

        If System.IO.File.Exists(buFilePath) Then
            ' The setting is applied only when the document exists and has been opened; otherwise
            ' Word keeps whatever value it already had.
            _App.OpenFile(buFilePath)

            If Not System.IO.File.Exists(tmpFilePath) Then
                _Word.App.DefaultLegalBlackline = False
            Else
                _Word.App.DefaultLegalBlackline = legalBlacklineFromFile
            End If
        End If

        ' Runs whether or not the document was found.
        _Word.App.DisplayRecentFiles = False
    End Sub

    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        Dim docPath As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim resourcesPath As String = clsMos.GetResourcesFolderPath(1)
        Dim backupFolderPath As String = Path.Combine(clsMos.GetHistoyFolderPath, "backup")

        Dim fileBackup1_7_1Path As String = System.IO.Path.Combine(docPath, "VELROVIK Food Deliveryのご案内.docx")
        Dim fileOriginBackup1_7_1Path As String = System.IO.Path.Combine(backupFolderPath, "VELROVIK Food Deliveryのご案内.docx")
        Dim fileResource1_7_1Path As String = System.IO.Path.Combine(docPath, "店舗数修正.docx")

        Dim filename As String = "regiq1-7-1.txt"
        Dim exam As fomExam = fomExam
        ' The value is read from Word before CloseOffice. Write adds no line break, so the file
        ' holds exactly "0" or "1", which BeforeProject converts back.
        If exam.ExamEnd = False Then
            'write the legal blackline setting to the file
            Using sw As New StreamWriter(System.IO.Path.Combine(backupFolderPath, filename), False, System.Text.Encoding.GetEncoding("shift_jis"))
                If _Word.App.DefaultLegalBlackline() = False Then
                    sw.Write(0)
                Else
                    sw.Write(1)
                End If
                sw.Close()
            End Using

        Else
            ' After the exam, a copy of the record in the Result folder is removed instead of
            ' writing a new one.
            Dim resultPath As System.String = System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result"), filename)
            If (exam.ExamEnd = True) Then
                If File.Exists(resultPath) Then
                    clsCommon.DeleteFile(resultPath, 0)
                End If
            End If
        End If

        _App.CloseOffice(False)

        If exam.ExamEnd = False Then
            ' The copy runs before the deletion, so the candidate's edited document survives in
            ' the backup folder once it leaves the study folder.
            If File.Exists(fileBackup1_7_1Path) Then
                clsCommon.CopyFile(fileBackup1_7_1Path, fileOriginBackup1_7_1Path)
            End If

            If File.Exists(fileBackup1_7_1Path) Then
                clsCommon.DeleteFile(fileBackup1_7_1Path, 0)
            End If

            If File.Exists(fileResource1_7_1Path) Then
                clsCommon.DeleteFile(fileResource1_7_1Path, 0)
            End If
        End If
    End Sub

    Public Overrides Sub AfterClose()
        Dim docPath As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
        Dim backupFolderPath As String = Path.Combine(clsMos.GetHistoyFolderPath, "backup")

        ' One Try covers every deletion, so the first failure silently skips all the deletions
        ' after it.
        Try

            Dim fileBackup1_7_1 As String = Path.Combine(docPath, "店舗数修正.docx")
            If File.Exists(fileBackup1_7_1) Then
                clsCommon.DeleteFile(fileBackup1_7_1, 0)
            End If

            Dim historyfileBackup1_7_1 As String = Path.Combine(docPath, "VELROVIK Food Deliveryのご案内.docx")
            Dim historyfileOriginBackup1_7_1 As String = Path.Combine(backupFolderPath, "VELROVIK Food Deliveryのご案内.docx")
            If File.Exists(historyfileBackup1_7_1) Then
                IO.File.Delete(historyfileBackup1_7_1)
            End If
            If File.Exists(historyfileOriginBackup1_7_1) Then
                IO.File.Delete(historyfileOriginBackup1_7_1)
            End If

            If IO.File.Exists(Path.Combine(backupFolderPath, "regiq1-7-1.txt")) Then
                IO.File.Delete(Path.Combine(backupFolderPath, "regiq1-7-1.txt"))
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each check adds one result to pResult, and its IsRight is returned. A missing document adds
    ''' a single False and returns before anything is opened.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        Dim pResult As New clsResult()

        logger.Info("QE01")

        Try
            Dim docPath As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)

            Dim filename As String = ""

            filename = System.IO.Path.Combine(docPath, "VELROVIK Food Deliveryのご案内.docx")
            If Not System.IO.File.Exists(filename) Then
                pResult.AddResult(False)
                logger.Info("QE02")
                Return pResult.IsRight
            End If

            _App.OpenFile(filename)
            ' The first two results record that the legal-blackline default and the document's
            ' revision tracking are both off.
            Dim doc As Word.Document = _Word.App.ActiveDocument

            'Check UI
            pResult.AddResult(_Word.App.DefaultLegalBlackline = False)
            pResult.AddResult(doc.TrackRevisions = False)

            _Word.App.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

            ' The paragraph count is taken once and bounds the date-line search below.
            Dim yoko = doc.Paragraphs()
            Dim yokoCount = yoko.Count

            ' Table
            If doc.Tables.Count >= 1 Then
                Dim tblA = doc.Tables(1)
                pResult.AddResult(tblA.Columns.Count = 2)
                pResult.AddResult(tblA.Rows.Count = 3)
                ' Word's table Range.Text ends each cell with vbCr + ChrW(7) and each row with one
                ' more such pair. A 3-row, 2-column table therefore yields nine markers: two cell
                ' markers plus one row marker per row. Any extra character or changed cell fails
                ' the comparison.
                pResult.AddResult(tblA.Range.Text = "関東" + vbCr + ChrW(7) + "東京都（160）、埼玉県（70）、千葉県（55）、神奈川県（127）" + vbCr + ChrW(7) + vbCr + ChrW(7) + "中部" + vbCr + ChrW(7) + "山梨県（20）、静岡県（43）、愛知県（45）" + vbCr + ChrW(7) + vbCr + ChrW(7) + "関西" + vbCr + ChrW(7) + "大阪府（82）、兵庫県（66）、京都府（10）、奈良県（3）" + vbCr + ChrW(7) + vbCr + ChrW(7))

                Dim rangeTableEnd As Long = tblA.Range.End

                '「(2024年9月現在)」を挿入
                Dim isDateFound As Boolean = False
                ' A paragraph's text includes its closing vbCr, so the expected line must match
                ' whole. The search stops at the first match anywhere in the document, not only
                ' after the table.
                For n As Integer = 1 To yokoCount
                    Dim rangeTableStart = yoko(n).Range.Text
                    If yoko(n).Range.Text = "（2024年9月現在）" + vbCr Then
                        isDateFound = True
                        Exit For
                    End If
                Next
                pResult.AddResult(isDateFound)
            Else
                ' With no table, one False stands in for the four table and date results.
                pResult.AddResult(False)
            End If

            ' The document must hold exactly 16 revisions. Only the first two are inspected:
            ' revision 1 must insert "160" and revision 2 must delete "154". Any other count adds
            ' one False.
            If _Word.App.ActiveDocument.Revisions.Count = 16 Then
                For nRev As Integer = 1 To doc.Revisions.Count
                    Dim revision1 As Revision = doc.Revisions(nRev)
                    Select Case nRev
                        Case 1
                            pResult.AddResult(revision1.Type = WdRevisionType.wdRevisionInsert)
                            pResult.AddResult(revision1.Range.Text() = "160")
                        Case 2
                            pResult.AddResult(revision1.Type = WdRevisionType.wdRevisionDelete)
                            pResult.AddResult(revision1.Range.Text() = "154")
                    End Select
                Next
            Else
                pResult.AddResult(False)
            End If

            ' Clears the opened document's undo stack after grading.
            doc.UndoClear()

        Catch ex As Exception
            ' Any COM or conversion failure logs a warning and adds False, so the question is not
            ' graded right.
            logger.Warn("QE03")
            pResult.AddResult(False)
        End Try
        logger.Info("QE02")

        Return pResult.IsRight

    End Function
End Class

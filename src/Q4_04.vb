' Grades and cleans up a task that saves a custom theme-font file. Mark reads the font scheme XML
' from the Office "Theme Fonts" folder and checks the East Asian major font. It checks "レシピ.xml"
' if present, and otherwise any file whose name matches "ユーザー定義 N.xml". AfterProject moves the
' saved font file into the history backup while the exam is running, and removes the Result copy
' once it ends. AfterClose deletes both the live file and its backup.
Imports System.IO
Imports Microsoft.Office.Interop

Public Class Q4_04
    Inherits Q4_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ404")

    ''' <summary>
    ''' These paths are built once, when the instance is created. The folder names come from the
    ''' base class.
    ''' </summary>
    Private path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)
    Private strHistoryFolderPath As String = IO.Path.Combine(GetHistoyFolderPath(), "backup")
    Private resoucesPath As String = GetResourcesFolderPath(4)

    Private resultPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, "Result")
    ''' <summary>
    ''' The templates folder depends on IsStoreOffice, so the same value must be used when these
    ''' files are written and when they are graded.
    ''' </summary>
    Private filepath As String = IO.Path.Combine(GetTemplatesDocumentThemesFolderPath(IsStoreOffice), "Theme Fonts")
    ''' <summary>
    ''' Office is closed before and after the base call, presumably so the font file is not held
    ''' open. All errors are swallowed, so a failed copy or delete leaves the files as they were,
    ''' with nothing reported.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        _App.CloseOffice(False)
        Try


            MyBase.AfterProject(isTask)
            _App.CloseOffice(False)
            Dim frm As fomExam = fomExam
            If Not isTask Then
                Return
            End If

            Dim filename As String = "レシピ.xml"

            Dim strHistoryFile As String = IO.Path.Combine(strHistoryFolderPath, filename)
            ' While the exam runs, the answer file is copied to the history backup and then
            ' removed. Copying must come first, or the saved answer is lost.
            If Not frm.ExamEnd Then
                If IO.File.Exists(IO.Path.Combine(filepath, filename)) Then
                    CopyFile(IO.Path.Combine(filepath, filename), strHistoryFile)
                    DeleteFile(IO.Path.Combine(filepath, filename), 0)
                End If
            End If

            'テーマフォントファイル削除
            If fomExam.ExamEnd Then
                Dim w_filePath As String = IO.Path.Combine(resultPath, filename)
                If IO.File.Exists(w_filePath) Then
                    DeleteFile(w_filePath, 0)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Overrides Sub AfterClose()
        Try


            MyBase.AfterClose()
            Dim frm As fomExam = fomExam
            ' Cleanup runs outside review, in project review mode, or when this is question 4.
            ' Files are deleted only while ExamEnd is false.
            If Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 4 Then
                Dim filename0 As String = "レシピ.xml"
                Dim strHistoryFile As String = IO.Path.Combine(strHistoryFolderPath, filename0)
                If Not frm.ExamEnd Then
                    'テーマフォントファイル消して
                    If IO.File.Exists(IO.Path.Combine(filepath, filename0)) Then
                        DeleteFile(IO.Path.Combine(filepath, filename0), 0)
                    End If

                    If IO.File.Exists(IO.Path.Combine(strHistoryFolderPath, filename0)) Then
                        DeleteFile(IO.Path.Combine(strHistoryFolderPath, filename0), 0)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub


    Protected Overrides Function Mark() As Boolean
        logger.Info("QE01")

        Dim rslt As New clsResult

        Try

            Dim filepath2 As String = IO.Path.Combine(GetTemplatesDocumentThemesFolderPath(IsStoreOffice), "Theme Fonts")
            Dim filename As String = "レシピ.xml"

            Dim xD As New Xml.XmlDocument
            Dim nametable As Xml.XmlNameTable = xD.NameTable
            Dim xns As New Xml.XmlNamespaceManager(nametable)
            AddNamespace(xns)


            Dim doc As Word.Document = _Word.App.ActiveDocument
            ' If the themes path is empty, the function returns False directly. It skips the catch
            ' and the closing log line.
            If Not filepath2.Length > 0 Then
                Mark = False
                Exit Function
            End If

            If IO.File.Exists(IO.Path.Combine(filepath2, filename)) Then
                xD.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(filepath2, filename)))
                ' The first majorFont under fontScheme must contain an a:ea element with a
                ' typeface. If any node is missing, a NullReferenceException is caught and
                ' recorded as false.
                Dim a As String = xD.SelectNodes("//a:fontScheme/a:majorFont", xns)(0)("a:ea").Attributes("typeface").Value
                If (a = "ＭＳ Ｐゴシック") Then
                    rslt.AddResult(True)
                Else
                    rslt.AddResult(False)
                End If

            Else
                ' An empty folder yields false. The regex has no anchors and its dot matches any
                ' character, so names such as "ユーザー定義 12.xml" match.
                If IO.Directory.GetFiles(filepath2).Length > 0 Then
                    Dim cnt As Integer = 0
                    For Each w_file In IO.Directory.GetFiles(filepath2)
                        Dim fl As New FileInfo(w_file)
                        If System.Text.RegularExpressions.Regex.IsMatch(fl.Name, "ユーザー定義 [0-9]+.xml") Then
                            xD.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(filepath2, fl.Name)))
                            Dim a As String = xD.SelectNodes("//a:fontScheme/a:majorFont", xns)(0)("a:ea").Attributes("typeface").Value
                            If a = "ＭＳ Ｐゴシック" Then
                                cnt += 1
                            End If
                            ' cnt is reset after each non-matching file, so the loop stops at the
                            ' first qualifying file. The result is true only if one was found.
                            If cnt = 1 Then
                                Exit For
                            Else
                                cnt = 0
                            End If
                        End If

                    Next
                    rslt.AddResult(cnt = 1)
                Else
                    rslt.AddResult(False)
                End If

            End If

            doc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03")
            rslt.AddResult(False)
        End Try

        logger.Info("QE02")

        Mark = rslt.IsRight
    End Function
End Class

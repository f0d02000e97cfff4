Imports log4net
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Office.Interop
Public Class Q3_13
    Inherits Q3_Pj4Base

    'テーマファイル LQ312,LQ313,Lq314で使用する。
    Private logger As ILog = LogManager.GetLogger("LQ313")
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub AfterClose()
        Try
            ' The base call sits inside the Try, so an exception from it is swallowed too, and the
            ' theme font and backup files are then left in place.
            MyBase.AfterClose()

            ' Also runs when reviewing question 13 on its own. Errors are swallowed so closing
            ' always finishes.
            If _IsReview = False OrElse My.Forms.fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse _ExamQuest.QuestNo = 13 Then
                Dim themeFontFileName As String = "みなと図書館.xml"
                Dim themeFontFolder As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")
                Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                                 clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
                Dim QFile As String
                Dim afterFile As String
                Dim resultFile As String
                ' Deleting the file in this backup folder discards the copy that AfterProject
                ' makes while an exam is running.
                Dim rirekiFolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")

                'オフィスがcloaseしない場合があるので　テンプレートファイルを削除する。その前にbackupする。
                QFile = IO.Path.Combine(themeFontFolder, themeFontFileName)
                afterFile = IO.Path.Combine(rirekiFolder, themeFontFileName)

                If IO.File.Exists(QFile) Then
                    IO.File.Delete(QFile)
                End If


                If IO.File.Exists(afterFile) Then
                    IO.File.Delete(afterFile)
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Unlike Q3_11, cleanup here runs only when isTask is True.
        If isTask = True Then


            Dim studyFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                             clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim rirekiFolder As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim themeFontFolder As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")
            Dim themeFontFileName As String = "みなと図書館.xml"
            Dim exm As fomExam = My.Forms.fomExam

            Dim QFile As String = IO.Path.Combine(themeFontFolder, themeFontFileName)
            Dim afterFile As String = IO.Path.Combine(rirekiFolder, themeFontFileName)

            ' Office is asked to close before the file is copied or deleted, and the steps below
            ' run whether or not it actually closed.
            _App.CloseOffice(False)

            'オフィスがcloaseしない場合があるので　テンプレートファイルを削除する。その前にbackupする。
            If exm.ExamEnd = False Then
                If IO.File.Exists(IO.Path.Combine(themeFontFolder, themeFontFileName)) Then
                    clsCommon.CopyFile(IO.Path.Combine(themeFontFolder, themeFontFileName), afterFile)
                    IO.File.Delete(IO.Path.Combine(themeFontFolder, themeFontFileName))
                End If

            End If

            ' Removes the file that the exam-ended path left in place.
            If IO.File.Exists(IO.Path.Combine(themeFontFolder, themeFontFileName)) Then
                IO.File.Delete(IO.Path.Combine(themeFontFolder, themeFontFileName))
            End If
        End If


    End Sub

    ''' <summary>
    ''' Prefers the named theme font file. Otherwise it accepts any saved theme font file that has
    ''' both required minor fonts.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        ' Each check adds one entry to result, and Mark returns its IsRight.
        Dim result As New clsResult
        logger.Info("QE01")

        Try

            Dim themeFontFileName As String = "みなと図書館.xml"
            Dim themeFontFolder As String = IO.Path.Combine(clsMos.GetTemplatesDocumentThemesFolderPath(clsCommon.IsStoreOffice), "Theme Fonts")
            Dim xml As New Xml.XmlDocument
            Dim xmlNameTable As XmlNameTable = xml.NameTable
            Dim xmlNamespaceManager As New XmlNamespaceManager(xmlNameTable)
            ' clsXml.AddNamespace must register the a prefix used in the XPath queries below; an
            ' unregistered prefix makes SelectSingleNode raise, which the Catch records as False.
            clsXml.AddNamespace(xmlNamespaceManager)

            ' The active document is used only to clear its undo history once marking finishes
            ' without error.
            Dim doc As Word.Document = _Word.App.ActiveDocument

            If themeFontFolder.Length <= 0 Then Return False
            If IO.File.Exists(IO.Path.Combine(themeFontFolder, themeFontFileName)) Then
                ' When the named file exists, only it is checked, and the other saved theme font
                ' files are not consulted even if this one fails.
                xml.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(themeFontFolder, themeFontFileName)))
                ' If either node is missing, SelectSingleNode gives Nothing, the attribute access
                ' raises, and the Catch records False.
                Dim nodeMinorFontE = xml.SelectSingleNode("//a:minorFont/a:ea", xmlNamespaceManager)
                result.AddResult(nodeMinorFontE.Attributes("typeface").Value = "游ゴシック")
                Dim nodeMinorFontEnglish = xml.SelectSingleNode("//a:minorFont/a:latin", xmlNamespaceManager)
                result.AddResult(nodeMinorFontEnglish.Attributes("typeface").Value = "Verdana")
            Else
                ' If the Theme Fonts folder does not exist, GetFiles raises and the question is
                ' marked wrong.
                If IO.Directory.GetFiles(themeFontFolder).Length > 0 Then
                    ' Example: a first matching file with the East Asian minor font right but the
                    ' Latin one wrong gives 1, which resets to 0; a second file with both gives 2
                    ' and exits the loop, so True is recorded.
                    Dim successNo As Integer = 0
                    For Each fname In IO.Directory.GetFiles(themeFontFolder)
                        Dim finfo As New IO.FileInfo(fname)
                        ' The pattern is not anchored and its dot matches any character, so any
                        ' file name containing this text followed by digits qualifies.
                        If Regex.IsMatch(finfo.Name, "ユーザー定義 [0-9]+.xml") Then
                            ' Files whose names do not match are skipped without touching the
                            ' count, and a matching file that is not valid XML raises and marks
                            ' the question wrong.
                            xml.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(themeFontFolder, finfo.Name)))
                            Dim nodeMinorFontE = xml.SelectSingleNode("//a:minorFont/a:ea", xmlNamespaceManager)
                            ' A matching file that lacks either node raises here and marks the
                            ' question wrong, even if a later file would pass.
                            If nodeMinorFontE.Attributes("typeface").Value = "游ゴシック" Then
                                successNo = successNo + 1
                            End If
                            Dim nodeMinorFontEnglish = xml.SelectSingleNode("//a:minorFont/a:latin", xmlNamespaceManager)
                            If nodeMinorFontEnglish.Attributes("typeface").Value = "Verdana" Then
                                successNo = successNo + 1
                            End If

                            ' Both fonts must come from the same file. The count resets before the
                            ' next file, and the first file with both ends the scan.
                            If successNo = 2 Then
                                Exit For
                            Else
                                successNo = 0
                            End If
                        End If
                    Next
                    ' successNo is 2 only when the loop left through Exit For; after a full pass
                    ' with no passing file it is 0.
                    result.AddResult(successNo = 2)


                Else
                    ' An empty Theme Fonts folder counts as wrong.
                    result.AddResult(False)
                End If
            End If


            ' Skipped when any check raised, since control then jumps to the Catch.
            doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")


            ' Any failure in loading or reading the XML ends up here as a single False entry.
            result.AddResult(False)
        End Try


        ' Logged on both the normal and the exception paths; the early Return above skips it.
        logger.Info("QE02")
        Return result.IsRight
    End Function
End Class

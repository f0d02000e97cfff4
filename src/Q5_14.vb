' Grades marking text as Italian and cleans up the it-IT editing-language preference. AfterProject
' clears that preference after a task. AfterClose clears it after the base cleanup, but only
' outside review, in project review, or when question 14 is reviewed. Mark reads word\document.xml
' from the extracted package folder and scores it-IT runs whose text starts with the target words.
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q5_14
    Inherits Q5_Pj5Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ514")

    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask Then
            clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "it-IT")
        End If
    End Sub

    Public Overrides Sub AfterClose()
        MyBase.AfterClose()
        If Me._IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse (_ExamQuest.QuestNo = 14) Then
            clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "it-IT")
        End If
    End Sub

    Protected Overrides Function Mark() As Boolean
        'QE01 = {0}
        Dim ret As New clsResult()
        logger.Info("QE01")

        'main
        Dim filePath As String = ""
        Try
            Dim xdoc As New XmlDocument()
            Dim nt As XmlNameTable = xdoc.NameTable
            Dim nsmgr As New XmlNamespaceManager(nt)
            clsXml.AddNamespace(nsmgr)

            Dim res As Boolean = False
            Dim activeDoc As Document = _Word.App.ActiveDocument

            Dim flg As Integer = 0
            filePath = System.IO.Path.Combine(StudyCurrentFolderPath, "__" & activeDoc.Name)
            If filePath.Length <= 0 Then
                Return False
            End If
            ' The path points inside the extracted package folder named with the double-underscore
            ' prefix.
            xdoc.LoadXml(My.Computer.FileSystem.ReadAllText(Path.Combine(filePath, "word\document.xml")))

            Dim rNodeList As XmlNodeList = xdoc.SelectNodes("//w:document//w:r", nsmgr)

            ' A run starting with the full phrase adds 2, and one starting with only one of the
            ' words adds 1; the check passes only at exactly 2. For example, one phrase run
            ' passes, two separate word runs (1+1) also reach 2, while a phrase run plus a word
            ' run gives 3 and fails.
            For Each row As XmlNode In rNodeList
                If Not IsNothing(row("w:rPr")) AndAlso Not IsNothing(row("w:rPr")("w:lang")) Then
                    If row("w:rPr")("w:lang").Attributes("w:val").Value = "it-IT" Then
                        ' An it-IT run without w:t, such as a tab or a break, throws here and is
                        ' caught as a failure.
                        If row("w:t").InnerText.IndexOf("vino rosso") = 0 Then
                            flg += 2
                        ElseIf row("w:t").InnerText.IndexOf("vino") = 0 OrElse row("w:t").InnerText.IndexOf("rosso") = 0 Then
                            flg += 1
                        End If
                    End If
                End If
            Next
            If flg = 2 Then
                res = True
            Else
                res = False
            End If
            ret.AddResult(res)
            ' The undo history is cleared after grading.
            activeDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try

        'QE02 = {0}
        logger.Info("QE02")
        Return ret.IsRight
    End Function
End Class

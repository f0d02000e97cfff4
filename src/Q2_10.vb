' Grades a Word exercise on the active document. It checks document-level style and theme locks,
' read-only protection, whether the listed paragraphs can still be edited, the protection
' password, and the permission ranges saved in the document's unpacked XML. Mark runs the live
' checks through _Word.App, adds each outcome to a clsResult, and calls chkProtection last. Any
' exception in Mark adds a False result instead of propagating.
Imports System.Reflection
Imports Word = Microsoft.Office.Interop.Word

Public Class Q2_10
    Inherits Q2_Pj4Base
    Private logger As log4net.ILog
    Sub New()
        logger = log4net.LogManager.GetLogger("LQ210")
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim res As New clsResult

        logger.Info("QE01")
        Try
            With _Word.App.ActiveDocument

                ' All four document flags must be off, so each result records the negation.
                res.AddResult(Not .EnforceStyle)
                res.AddResult(Not .AutoFormatOverride)
                res.AddResult(Not .LockTheme)
                res.AddResult(Not .LockQuickStyleSet)

                With .Sections(1)
                    res.AddResult(.Range.Font.NameFarEast = "")
                End With

                ' The document must be protected as read-only. ptProject keeps that type so the
                ' password probes below can restore the same protection.
                res.AddResult(_Word.App.ActiveDocument.ProtectionType = Word.WdProtectionType.wdAllowOnlyReading)


                Dim ptProject As Word.WdProtectionType
                ptProject = _Word.App.ActiveDocument.ProtectionType

                Dim paras = .Paragraphs
                Dim studyProcesses = New List(Of String) From {
                "東富士小学校での最後の運動会でしたが、優勝できたのでとてもいい思い出になりました。",
                "みんなといっしょにがんばった応援合戦がとても盛り上がりました。みんなの心がひとつになったと思います。",
                "ときょうそうが1ばんで、すごいねといってくれてうれしかったです。らいねんもがんばりたいです。",
                "6年生のおにいさんやおねえさんにたすけてもらって、うれしかったです。ありがとう。"
                }

                ' For each paragraph containing one of the expected texts, the paragraph's text is
                ' rewritten with itself and its list template is reapplied. Success records True
                ' and an exception records False. Exit For stops after the first matching text, so
                ' each paragraph yields at most one result.
                For i = 1 To paras.Count
                    For Each studyProcess In studyProcesses
                        If paras(i).Range.Text.Contains(studyProcess) Then
                            Try
                                Dim t As String = paras(i).Range.Text
                                Dim tp As Word.ListTemplate = paras(i).Range.ListFormat.ListTemplate
                                paras(i).Range.Text = t
                                paras(i).Range.ListFormat.ApplyListTemplate(tp, Missing.Value, Missing.Value, Missing.Value)
                                res.AddResult(True)
                            Catch ex As Exception
                                res.AddResult(False)
                            End Try
                            Exit For
                        End If
                    Next
                Next

                ' isUnprotected records whether unprotecting succeeded without the expected password.
                ' If it did, a False result is recorded and protection is put back.
                Dim isUnprotected As Boolean = False
                Try
                    .Unprotect("")
                    isUnprotected = True
                    res.AddResult(False)
                    .Protect(ptProject, , "")
                Catch ex As Exception

                End Try

                ' This is reached only when the empty-password attempt failed. Unprotecting with
                ' 1234 must succeed, and the same type and password are then reapplied so the
                ' document stays protected.
                Try
                    If isUnprotected = False Then
                        .Unprotect("1234")
                        res.AddResult(True)
                        .Protect(ptProject, , "1234")
                    End If
                Catch ex As Exception
                    res.AddResult(False)
                End Try

                res.AddResult(chkProtection())

                ' Discards the undo history, which otherwise holds the paragraph rewrites and
                ' protection toggles made while grading.
                .UndoClear()
            End With
        Catch ex As Exception
            logger.Warn("QE03")
            res.AddResult(False)
        End Try
        logger.Info("QE02")
        Return res.IsRight

    End Function


    ''' <summary>
    ''' Reads word\settings.xml and word\document.xml from a folder named after the document with a
    ''' __ prefix. It returns True only when the body gives exactly two marker hits: an everyone
    ''' permission start in the first expected paragraph, and a permission end in or right after the
    ''' last one. A missing file or failed read returns False.
    ''' </summary>
    Private Function chkProtection() As Boolean
        Dim tp As Boolean = False
        Dim docRoot As String = ""
        Try

            With _Word.App.ActiveDocument
                Dim xmlDoc As New Xml.XmlDocument
                Dim nsmgr As Xml.XmlNamespaceManager
                With xmlDoc
                    Dim nt As Xml.XmlNameTable = .NameTable
                    nsmgr = New Xml.XmlNamespaceManager(nt)
                    clsXml.AddNamespace(nsmgr)
                End With

                If _IsReview = False Or fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                    docRoot = IO.Path.Combine(StudyCurrentFolderPath, "__" & .Name)
                Else
                    docRoot = IO.Path.Combine(StudyCurrentFolderPath, "__" & .Name)
                End If

                If docRoot.Length > 0 Then
                Else
                    Return (False)
                End If

                With xmlDoc
                    .LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(docRoot, "word\settings.xml")))
                    Dim dp As Xml.XmlNode = .SelectSingleNode("//w:documentProtection", nsmgr)
                    If dp Is Nothing Then
                        tp = True
                    Else
                        ' An enforcement value that is absent or "0", "false" or "off" means a
                        ' protection element exists but is not enforced.
                        If dp.Attributes("w:enforcement") Is Nothing OrElse {"0", "false", "off"}.Contains(dp.Attributes("w:enforcement").Value) Then
                            tp = True
                        End If
                    End If
                End With

                ' ドキュメント構造のチェック

                Dim cnt As Integer = 0

                With xmlDoc
                    .LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(docRoot, "word\document.xml")))

                    Dim nodes As Xml.XmlNodeList = .SelectNodes("//w:body/w:p", nsmgr)
                    For Each np As Xml.XmlNode In nodes

                        ' Only the first w:permStart child is inspected. If w:edGrp is missing,
                        ' GetNamedItem returns Nothing and reading Value throws, which ends in
                        ' False.
                        If IsNothing(np.Item("w:permStart")) = False Then
                            If np.Item("w:permStart").Attributes.GetNamedItem("w:edGrp").Value = "everyone" Then
                                If np.InnerText = "東富士小学校での最後の運動会でしたが、優勝できたのでとてもいい思い出になりました。" Then
                                    cnt += 1
                                End If
                            End If
                        End If

                        If IsNothing(np.Item("w:r")) = False Then
                            If np.InnerText = "6年生のおにいさんやおねえさんにたすけてもらって、うれしかったです。ありがとう。" Then
                                ' The end marker may sit inside the paragraph or be the next body
                                ' element. If there is no next sibling, reading Name throws into
                                ' the Catch.
                                If IsNothing(np.Item("w:permEnd")) = False OrElse np.NextSibling.Name = "w:permEnd" Then
                                    cnt += 1
                                End If
                            End If
                        End If
                    Next
                End With

                ' One hit of each marker gives 2. A missing marker gives 1 and a duplicated
                ' paragraph could give 3, and both of these return False.
                If cnt = 2 Then
                    tp = True
                Else
                    tp = False
                End If

            End With
        Catch ex As Exception
            Return (False)
        End Try
        Return (tp)
    End Function

End Class

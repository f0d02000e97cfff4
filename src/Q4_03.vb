' Grades a cross-reference task in the active Word document. Mark first looks for exactly one
' paragraph matching the expected sentence and checks where its two parts sit. Only if there is
' exactly one does it read the unzipped document.xml and look for a REF field instruction naming
' the target. Every check feeds one clsResult, and any exception adds a failing result.
Imports Microsoft.Office.Interop

Public Class Q4_03
    Inherits Q4_Pj1Base
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ403")

    Protected Overrides Function Mark() As Boolean
        Dim rslt As New clsResult


        Dim w_filePath99 As String
        logger.Info("QE01")
        w_filePath99 = ""

        '相互参照を問う問題
        Try
            Dim w_doc As Word.Document = _Word.App.ActiveDocument
            Dim w_para As Word.Paragraphs = w_doc.Paragraphs
            Dim w_paraCount As Integer
            w_paraCount = 0
            With w_para
                Dim w_paraText As String
                ' Word collections are 1-based, so the loop runs from 1 to Count. Each matching
                ' paragraph adds two results and increments the counter.
                For w_ii = 1 To w_para.Count
                    w_paraText = .Item(w_ii).Range.Text
                    If CompStr(w_paraText, "カレーベースの作り方については、こちらを参照。") Then
                        rslt.AddResult(w_paraText.IndexOf("カレーベース") = 0)
                        ' "カレーベース" is 6 characters long. For example, with the prefix at index 0,
                        ' the remaining sentence must start at index 6. This check fails if
                        ' anything, such as field text, sits between the two parts.
                        rslt.AddResult(w_paraText.IndexOf("の作り方については、こちらを参照。") = w_paraText.IndexOf("カレーベース") + 6)

                        w_paraCount += 1
                    End If
                Next
            End With

            Dim w_blnRefCount As Boolean
            w_blnRefCount = False
            ' If there are zero matches or more than one, the REF check is skipped and a false
            ' result is added. The final REF result also stays false.
            If w_paraCount = 1 Then

                Dim w_doc1 As Word.Document = _Word.App.ActiveDocument
                Dim w_xD1 As New Xml.XmlDocument
                Dim w_NameTable1 As Xml.XmlNameTable = w_xD1.NameTable
                Dim w_Xnm1 As New Xml.XmlNamespaceManager(w_NameTable1)
                AddNamespace(w_Xnm1)


                ' The XML is read from a folder named "__" plus the document name, inside
                ' StudyCurrentFolderPath. That folder must already hold the document's unzipped
                ' parts, or ReadAllText throws and the catch records a failure.
                w_filePath99 = IO.Path.Combine(StudyCurrentFolderPath, "__" & w_doc1.Name)
                w_xD1.LoadXml(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(w_filePath99, "word\document.xml")))
                Dim w_rootElm1 As Xml.XmlElement = w_xD1.DocumentElement

                Dim w_count1 As Integer = w_rootElm1.GetElementsByTagName("w:instrText").Count
                If w_count1 > 0 Then
                    For i As Integer = 0 To w_count1 - 1
                        Dim w_Strlm1 As Xml.XmlElement = w_rootElm1.GetElementsByTagName("w:instrText").Item(i)


                        ' Trim removes only outer spaces. The comparison below still needs exactly
                        ' two spaces after REF, and it stops at the first match.
                        Dim w_innerText1 As String = Trim(w_Strlm1.InnerText)

                        If w_innerText1.Equals("REF  カレーベース") Then
                            w_blnRefCount = True

                            Exit For
                        End If
                    Next
                End If

            Else
                rslt.AddResult(False)
            End If
            rslt.AddResult(w_blnRefCount)


            ' The undo history is cleared after inspection. Without this, grading could leave
            ' undoable steps in the document.
            w_doc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            rslt.AddResult(False)
        End Try
        logger.Info("QE02")

        Return rslt.IsRight
    End Function
End Class

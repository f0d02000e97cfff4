' Grades a Word task in two stages: it first confirms, through the live Word document, that a
' specific introductory paragraph is present, and then inspects the saved document's
' WordprocessingML for ruby annotations. Mark picks which document folder to read from the review
' state and loads its word\document.xml into an XmlDocument. It then hands that XmlDocument to
' Check01 once for each matching paragraph. Any exception in either stage is recorded as a failed
' result.
Imports System.IO
Imports System.Windows.Forms.Design.AxImporter
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports System.Xml
Imports log4net
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Public Class Q4_06


    Inherits Q4_Pj2Base

    Dim logger As ILog = LogManager.GetLogger("LQ406")

    Protected Overrides Function Mark() As Boolean
        Dim rc As New clsResult()

        logger.Info("QE01")
        Dim fName As String = ""

        Try
            With _Word.App.ActiveDocument
                With .Paragraphs
                    Dim nMax As Integer = .Count

                    ' Outside review, or when reviewing in Project mode, the combined project
                    ' document is read; other review modes read the single-task document.
                    If _IsReview = False OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project Then
                        fName = System.IO.Path.Combine(StudyCurrentFolderPath, "__mogi4-project2.docm")
                    Else
                        fName = System.IO.Path.Combine(StudyCurrentFolderPath, "__mogi4-06.docm")
                    End If

                    If fName.Length <= 0 Then Return False

                    Dim xDoc As New System.Xml.XmlDocument()
                    Dim xMng As XmlNamespaceManager = New XmlNamespaceManager(xDoc.NameTable)
                    clsXml.AddNamespace(xMng)

                    ' The chosen .docm name is used as a folder, and the XML is read as plain text
                    ' from its word\document.xml entry.
                    xDoc.LoadXml(My.Computer.FileSystem.ReadAllText(System.IO.Path.Combine(fName, "word\document.xml")))

                    ' Paragraphs are 1-based in the Word object model. Each matching paragraph
                    ' adds another Check01 result, so if no paragraph matches, this loop adds
                    ' nothing.
                    For i As Integer = 1 To nMax
                        If clsOfficeQuest.CompStr(.Item(i).Range.Text, "今月は、会員の" + ChrW(21) + ChrW(21) + "さんからお寄せいただいたダイビング体験記をご紹介いたします。また、ダイビングをもっと楽しむための情報もお届けします。") Then
                            rc.AddResult(Check01(xDoc))
                        End If
                    Next

                End With

                .UndoClear()
            End With

        Catch ex As Exception
            logger.Warn("QE03")
            rc.AddResult(False)

        End Try

        logger.Warn("QE02")
        Return rc.IsRight

    End Function

    Private Function Check01(ByVal xDoc As System.Xml.XmlDocument) As Boolean
        Dim xMng As XmlNamespaceManager = New XmlNamespaceManager(xDoc.NameTable)
        clsXml.AddNamespace(xMng)

        Dim nodes As System.Xml.XmlNodeList = xDoc.SelectNodes("//w:p", xMng)

        Dim nCount As Integer = 0
        For Each rNode As System.Xml.XmlNode In nodes
            If rNode("w:r") IsNot Nothing Then
                For Each rChildNode As System.Xml.XmlNode In rNode.ChildNodes
                    If rChildNode("w:ruby") IsNot Nothing Then
                        ' Ruby children are read by position, so the check depends on the exact
                        ' element order in the saved XML. A missing node yields Nothing, and the
                        ' resulting exception reaches Mark's catch. A ruby reading やまだ over 山田
                        ' adds 2, and one reading なみ over 七海 adds 2.
                        If rChildNode("w:ruby").ChildNodes(1).ChildNodes(0).ChildNodes(1).InnerText = "やまだ" Then
                            nCount += 1
                        End If
                        If rChildNode("w:ruby").ChildNodes(2).ChildNodes(0).ChildNodes(0).InnerText = "山田" Then
                            nCount += 1
                        End If
                        If rChildNode("w:ruby").ChildNodes(1).ChildNodes(0).ChildNodes(1).InnerText = "なみ" Then
                            nCount += 1
                        End If
                        If rChildNode("w:ruby").ChildNodes(2).ChildNodes(0).ChildNodes(0).InnerText = "七海" Then
                            nCount += 1
                        End If
                    End If
                Next
            End If
        Next

        ' Exactly 4 is required: the two expected rubies give 2 + 2, while a third matching ruby
        ' raises the count past 4 and fails.
        If nCount = 4 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class

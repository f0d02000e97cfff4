' Marks the task by finding the first paragraph whose text holds ■ブ and checking its WordOpenXML
' for a keepNext paragraph property.
Imports MOS365.clsWordQuest
Imports Microsoft.Office

Public Class Q2_07
    Inherits Q2_Pj2Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ207")

    ''' <summary>
    ''' 採点にある場合、この関数で採点する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function Mark() As Boolean
        ' Passes when the first non-blank paragraph containing ■ブ has keepNext among its paragraph
        ' properties.
        Dim res As New clsResult

        logger.Info("QE01")
        Try

            With _Word.App.ActiveDocument
                With .Paragraphs
                    '対象段落を見つける
                    Dim xd As New Xml.XmlDocument
                    Dim nt As Xml.XmlNameTable = xd.NameTable
                    Dim xnm As New Xml.XmlNamespaceManager(nt)
                    clsXml.AddNamespace(xnm)

                    ' Word paragraphs are numbered from 1, so 0 means no match was found.
                    Dim findedPIndex As Integer = 0
                    For p As Integer = 1 To .Count
                        ' Trim does not remove Chr(7), so an empty table cell (vbCr & Chr(7))
                        ' passes the length test and needs the separate comparison.
                        If Len(.Item(p).Range.Text.Trim) > 0 AndAlso .Item(p).Range.Text <> vbCr & Chr(7) AndAlso IsInnerStr(.Item(p).Range.Text, "■ブ") Then
                            findedPIndex = p
                            Exit For
                        End If
                    Next

                    If findedPIndex >= 1 Then
                        ' The XPath takes the first w:pPr in document order from the paragraph's
                        ' OPC package.
                        xd.LoadXml(.Item(findedPIndex).Range.WordOpenXML)

                        Dim nPr As Xml.XmlNode = xd.SelectSingleNode("//w:p/w:pPr", xnm)

                        ' A missing pPr raises an exception, which records a failure.
                        res.AddResult(Not IsNothing(nPr("w:keepNext")))
                    Else
                        res.AddResult(False)
                    End If
                End With
                ' The document's undo list is cleared after marking, on the success path only.
                .UndoClear()
            End With

        Catch ex As Exception
            logger.Warn("QE03")
            res.AddResult(False)
        End Try

        logger.Info("QE02")

        Return res.IsRight
    End Function

End Class

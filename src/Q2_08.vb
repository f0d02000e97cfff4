' Marks the first section's primary footer on its exact text, a 10.5 pt font and centered
' alignment, with each check recorded as its own result.
Imports MOS365.clsWordQuest
Imports Word = Microsoft.Office.Interop.Word
Imports Microsoft.Office

Public Class Q2_08

    Inherits Q2_Pj2Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ208")

    ''' <summary>
    ''' 採点にある場合、この関数で採点する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function Mark() As Boolean
        Dim res As New clsResult

        logger.Info("QE01")
        Try
            With _Word.App.ActiveDocument.Sections(1).Footers(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
                ' Range.Text ends with the paragraph mark, so the footer must be exactly this one
                ' paragraph.
                If .Range.Text = "Autumn Bridal Fair 2024" & vbCr Then
                    res.AddResult(True)
                Else
                    res.AddResult(False)
                End If
                ' Mixed sizes in the footer give wdUndefined, so the check fails.
                res.AddResult(.Range.Font.Size = 10.5)
                ' Mixed alignments give wdUndefined here too, which fails.
                res.AddResult(.Range.Paragraphs.Alignment = Word.WdParagraphAlignment.wdAlignParagraphCenter)

            End With
        Catch ex As Exception
            logger.Warn("QE03")
            res.AddResult(False)
        End Try

        logger.Info("QE02")

        Return res.IsRight
    End Function

End Class

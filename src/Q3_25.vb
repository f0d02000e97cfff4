' Grades the index in the active Word document. There must be exactly one, placed after the
' heading text, with classic format, dot tab leaders, right-aligned page numbers, Japanese
' language, the Aiueo filter and three columns. Any other index count, or an exception, records a
' failure.
Imports Microsoft.Office.Interop

Public Class Q3_25
    Inherits Q3_Pj8Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ325")

    Protected Overrides Function Mark() As Boolean

        Dim Result = New clsResult

        logger.Info("QE01")

        Try
            Dim objDoc As Word.Document = _Word.App.ActiveDocument

            If objDoc.Indexes.Count = 1 Then
                Dim start = objDoc.Content
                ' Find.Execute moves the start range onto the first match, so start.End marks the
                ' end of that text; with no match the range stays the whole document and the
                ' position check fails.
                With start.Find
                    .Execute(FindText:="索引")
                End With
                Result.AddResult(objDoc.Indexes(1).Range.Start > start.End)   ' 「索引」の後にあることを確認

                Result.AddResult(objDoc.Indexes.Format = Word.WdIndexFormat.wdIndexClassic)
                Result.AddResult(objDoc.Indexes(1).TabLeader = Word.WdTabLeader.wdTabLeaderDots)
                Result.AddResult(objDoc.Indexes(1).RightAlignPageNumbers = True)
                Result.AddResult(objDoc.Indexes(1).IndexLanguage = Word.WdLanguageID.wdJapanese)   '日本語
                Result.AddResult(objDoc.Indexes(1).Filter = Word.WdIndexFilter.wdIndexFilterAiueo)
                Result.AddResult(objDoc.Indexes(1).NumberOfColumns = 3)
            Else
                Result.AddResult(False)
            End If
            objDoc.UndoClear()
        Catch ex As Exception
            logger.Warn("QE03")
            Result.AddResult(False)
        End Try

        logger.Info("QE02")

        Return Result.IsRight

    End Function

End Class

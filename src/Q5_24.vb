Imports Microsoft.Office.Interop.Word
Imports MOS365.clsOfficeQuest

''' <summary>
''' Grades the task by comparing the text of the document's first index with fixed expected
''' listings.
''' </summary>
Public Class Q5_24
    Inherits Q5_Pj7Base

    ''' <summary>
    ''' Each Q5_24 instance gets the logger named "LQ524" from log4net, and messages use short
    ''' codes: QE01 on entry, QE02 on exit and QE03 on failure.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ524")

    ''' <summary>
    ''' Returns True only when the first index's text equals one of four accepted listings character
    ''' for character.
    ''' </summary>
    Protected Overrides Function Mark() As Boolean
        ' objRes collects the outcome of the check, and its IsRight is what Mark returns. On the
        ' normal path it gets exactly one result, the comparison. If the comparison itself throws,
        ' it gets a single False. If UndoClear throws after the comparison was recorded, it holds
        ' two results: the comparison's and a False.
        Dim objRes As New clsResult
        ' QE01 is written before any Word access, so it appears even when the document cannot be
        ' read.
        logger.Info("QE01")
        ' Any exception inside this block becomes a False result rather than reaching the caller.
        ' That covers having no active document, or a document without an index, where Indexes(1)
        ' on Word's 1-based collection raises an error.
        Try
            ' The grade is taken from whichever document is active in the Word instance held by
            ' _Word. In the comparison below, Indexes(1).Range.Text is read from Word again for
            ' each listing. OrElse stops at the first match, so a text equal to the first listing
            ' needs one read, and one that matches none needs four. For example, with サージプロテクト機能
            ' on page 3 and 自家発電装置 on page 2, the first three comparisons fail and the fourth
            ' succeeds.
            Dim oDoc As Document = _Word.App.ActiveDocument
            ' The four listings differ only in two page numbers. サージプロテクト機能 may be 2 or 3 and
            ' 自家発電装置 may be 3 or 2, which gives all four combinations. Every other entry, heading
            ' letter, tab and vbCr must match exactly, and the text must start and end with
            ' vbFormFeed. Changing one listing without the others narrows what is accepted.
            objRes.AddResult(oDoc.Indexes(1).Range.Text = vbFormFeed & "Ｕ" & vbCr & _
                                    "UPS" & vbTab & "2" & vbCr & _
                                    "き" & vbCr & _
                                    "機器免震" & vbTab & "3" & vbCr & _
                                    "く" & vbCr & _
                                    "グリーンIT" & vbTab & "4" & vbCr & _
                                    "さ" & vbCr & _
                                    "サージ" & vbTab & "2" & vbCr & _
                                    "サージプロテクト機能" & vbTab & "2" & vbCr & _
                                    "し" & vbCr & _
                                    "自家発電装置" & vbTab & "3" & vbCr & _
                                    "せ" & vbCr & _
                                    "セキュリティワイヤー" & vbTab & "3" & vbCr & _
                                    "た" & vbCr & _
                                    "耐震・免震装置" & vbTab & "3" & vbCr & _
                                    "に" & vbCr & _
                                    "入退室管理" & vbTab & "3" & vbCr & _
                                    "ゆ" & vbCr & _
                                    "床免震" & vbTab & "3" & vbCr & _
                                    vbFormFeed _
                                    OrElse oDoc.Indexes(1).Range.Text = vbFormFeed & "Ｕ" & vbCr & _
                                                    "UPS" & vbTab & "2" & vbCr & _
                                                    "き" & vbCr & _
                                                    "機器免震" & vbTab & "3" & vbCr & _
                                                    "く" & vbCr & _
                                                    "グリーンIT" & vbTab & "4" & vbCr & _
                                                    "さ" & vbCr & _
                                                    "サージ" & vbTab & "2" & vbCr & _
                                                    "サージプロテクト機能" & vbTab & "3" & vbCr & _
                                                    "し" & vbCr & _
                                                    "自家発電装置" & vbTab & "3" & vbCr & _
                                                    "せ" & vbCr & _
                                                    "セキュリティワイヤー" & vbTab & "3" & vbCr & _
                                                    "た" & vbCr & _
                                                    "耐震・免震装置" & vbTab & "3" & vbCr & _
                                                    "に" & vbCr & _
                                                    "入退室管理" & vbTab & "3" & vbCr & _
                                                    "ゆ" & vbCr & _
                                                    "床免震" & vbTab & "3" & vbCr & _
                                                    vbFormFeed _
                                        OrElse oDoc.Indexes(1).Range.Text = vbFormFeed & "Ｕ" & vbCr & _
                                                    "UPS" & vbTab & "2" & vbCr & _
                                                    "き" & vbCr & _
                                                    "機器免震" & vbTab & "3" & vbCr & _
                                                    "く" & vbCr & _
                                                    "グリーンIT" & vbTab & "4" & vbCr & _
                                                    "さ" & vbCr & _
                                                    "サージ" & vbTab & "2" & vbCr & _
                                                    "サージプロテクト機能" & vbTab & "2" & vbCr & _
                                                    "し" & vbCr & _
                                                    "自家発電装置" & vbTab & "2" & vbCr & _
                                                    "せ" & vbCr & _
                                                    "セキュリティワイヤー" & vbTab & "3" & vbCr & _
                                                    "た" & vbCr & _
                                                    "耐震・免震装置" & vbTab & "3" & vbCr & _
                                                    "に" & vbCr & _
                                                    "入退室管理" & vbTab & "3" & vbCr & _
                                                    "ゆ" & vbCr & _
                                                    "床免震" & vbTab & "3" & vbCr & _
                                                    vbFormFeed _
                                        OrElse oDoc.Indexes(1).Range.Text = vbFormFeed & "Ｕ" & vbCr & _
                                                    "UPS" & vbTab & "2" & vbCr & _
                                                    "き" & vbCr & _
                                                    "機器免震" & vbTab & "3" & vbCr & _
                                                    "く" & vbCr & _
                                                    "グリーンIT" & vbTab & "4" & vbCr & _
                                                    "さ" & vbCr & _
                                                    "サージ" & vbTab & "2" & vbCr & _
                                                    "サージプロテクト機能" & vbTab & "3" & vbCr & _
                                                    "し" & vbCr & _
                                                    "自家発電装置" & vbTab & "2" & vbCr & _
                                                    "せ" & vbCr & _
                                                    "セキュリティワイヤー" & vbTab & "3" & vbCr & _
                                                    "た" & vbCr & _
                                                    "耐震・免震装置" & vbTab & "3" & vbCr & _
                                                    "に" & vbCr & _
                                                    "入退室管理" & vbTab & "3" & vbCr & _
                                                    "ゆ" & vbCr & _
                                                    "床免震" & vbTab & "3" & vbCr & _
                                                    vbFormFeed)

            ' Reached only when the comparison did not throw, so a failed read leaves the undo
            ' history in place.
            oDoc.UndoClear()
        Catch ex As Exception
            ' Only the code QE03 is logged, so the exception's message and stack do not reach the
            ' log.
            logger.Warn("QE03")
            ' Recording False here lets the caller receive a grade instead of an exception
            ' whenever the document cannot be read or inspected.
            objRes.AddResult(False)
        End Try
        ' QE02 is logged on both the success and the exception path, so each QE01 in the log is
        ' followed by a QE02.
        logger.Info("QE02")

        ' The returned value depends only on the results added to objRes in this call, because
        ' objRes is created fresh each time Mark runs.
        Return objRes.IsRight
    End Function

End Class

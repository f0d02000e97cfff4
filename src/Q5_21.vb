' Checks a bibliography source. BeforeProject switches the document's citation style to APA for
' task runs, and Mark compares the fields of the first source against the expected book data.
Imports log4net

''' <summary>
''' スタイルをAPAに設定してください。
''' 1ページ目の説明に記載されているURLの参考文献（「事例で学ぶファシリティーマネジメント」著者：奥村六郎 出版：奥村書房 出版年：2021年 ISBN番号：4-99643423X）を追加してください。
''' </summary>
''' <remarks></remarks>
Public Class Q5_21
    Inherits Q5_Pj7Base
    Dim logger As ILog = LogManager.GetLogger("LQ521")

    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)
            ' Only task runs get APA set here, and other runs leave the style as it is.
            If Not isTask Then Exit Sub
            With _Word.App.ActiveDocument.Bibliography
                Dim ss As String = .BibliographyStyle
                .BibliographyStyle = "APA"
            End With

        Catch ex As Exception
        End Try

    End Sub
    Protected Overrides Function Mark() As Boolean
        Dim ret As New clsResult()
        logger.Info("QE01")
        Try
            ' Only Sources(1) is read, so the book must be the first source; with no sources the
            ' call fails and the Catch adds False. The whole author string must sit in the Last
            ' element of the first person.
            With _Word.App.ActiveDocument.Bibliography.Sources(1)
                ret.AddResult(.Field("Year") = "2021")
                ret.AddResult(.Field("Title") = "事例で学ぶファシリティーマネジメント")
                ret.AddResult(.Field("SourceType") = "Book")
                ret.AddResult(.Field("Author/b:Author/b:NameList/b:Person/b:Last") = "奥村六郎")
                ret.AddResult(.Field("Publisher") = "奥村書房")
            End With

        Catch ex As Exception
            logger.Warn("QE03")
            ret.AddResult(False)
        End Try
        logger.Info("QE02")
        Return ret.IsRight
    End Function

End Class

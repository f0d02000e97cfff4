' Restores an Office option after this task and marks the document's table of figures.
' AfterProject closes Office. When a task ran, it writes the saved DontUpdateLinks value back from
' this task's own Shift-JIS file. That file is read from the history folder during the exam and
' from the study folder afterwards. Mark passes only if the first table of figures uses the 図
' caption label and its first five lines name the five buildings in order.
Imports Microsoft.Office.Interop
Imports System.IO
Imports Microsoft.Win32

Public Class Q3_04
    Inherits Q3_Pj1Base

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ304") 'ロガーの取得
    Private path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    Private resultPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, "Result")

    Public Overrides Sub AfterProject(isTask As Boolean)
        ' Office is closed on every call, before isTask is checked.
        _App.CloseOffice(False)
        Try

            If isTask = True Then

                Dim examFomExam = fomExam
                'ファイルでバックアップしたレジストリをもとに戻す
                Dim strRegistryFile As String = "user_regiq3-1-4moto_DontUpdateLinks.txt"
                Dim strRegistryFilePath As String = ""
                If examFomExam.ExamEnd = False Then
                    strRegistryFilePath = System.IO.Path.Combine(strHistoryFolderPath, strRegistryFile)
                Else
                    strRegistryFilePath = System.IO.Path.Combine(path, strRegistryFile)
                End If
                ' A missing value file leaves the option unchanged, and any error is swallowed by
                ' the empty Catch.
                If System.IO.File.Exists(strRegistryFilePath) = True Then
                    Dim sr As New System.IO.StreamReader(strRegistryFilePath, System.Text.Encoding.GetEncoding("shift_jis"))
                    Dim strRegistryValue As String = sr.ReadToEnd()
                    sr.Close()
                    ' The whole file text is written as a DWord under the Office options key, so
                    ' the file is expected to hold only that value.
                    clsCommon.SetRegValue(clsMos.OfficeOptionsKey, "DontUpdateLinks", strRegistryValue, RegistryValueKind.DWord)
                End If

            End If

        Catch ex As Exception
        End Try

    End Sub


    Protected Overrides Function Mark() As Boolean
        Dim clsResult As New clsResult
        logger.Info("QE01") '採点開始
        Try
            Dim doc As Word.Document = _Word.App.ActiveDocument
            Dim docParas As Word.Paragraphs = doc.Paragraphs

            Dim xmlDoc As New System.Xml.XmlDocument()
            Dim xmlNameTable As System.Xml.XmlNameTable = xmlDoc.NameTable
            Dim xmlNamespaceManager As New System.Xml.XmlNamespaceManager(xmlNameTable)

            '必要な名前空間を追加
            clsXml.AddNamespace(xmlNamespaceManager)

            xmlDoc.LoadXml(doc.WordOpenXML)

            Dim oWNodes As System.Xml.XmlNodeList
            '名前空間を利用してノードを絞り込む
            oWNodes = xmlDoc.SelectNodes("//w:t", xmlNamespaceManager)
            Dim bCaptionGet As Boolean = False

            ' TablesOfFigures is 1-based; a document without one throws, and the Catch marks the
            ' task wrong.
            If doc.TablesOfFigures(1).Caption = "図" Then
                ' The table text is split into lines, and entries 0 to 4 must contain the names
                ' for A to E in this order, so swapping two entries fails. Contains tolerates
                ' other text on each line, such as page numbers. Fewer than five entries throws,
                ' which also fails.
                Dim strcap() As String = doc.TablesOfFigures(1).Range.Text.Split(vbCrLf)
                If strcap(0).Contains("スカーレットタワー青島") AndAlso strcap(1).Contains("サイレンス中原") AndAlso strcap(2).Contains("タキオン南幸町") AndAlso strcap(3).Contains("クエストKOSUGI") AndAlso strcap(4).Contains("ドゥラメンテ元住吉") Then
                    bCaptionGet = True
                End If
            End If

            clsResult.AddResult(bCaptionGet)

            doc.UndoClear()

        Catch ex As Exception
            logger.Warn("QE03") '想定外のエラー
            clsResult.AddResult(False)
        End Try
        logger.Info("QE02") '採点終了

        Return clsResult.IsRight

    End Function

End Class

''' <summary>
''' Prepares project 3's documents in the study folder. Each override swallows exceptions from the
''' base class; BeforeOpen logs them.
''' </summary>
Public Class Q5_Pj3Base
    Inherits clsWordQuest
    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LQ5P3")

    ''' <summary>
    ''' Puts the two documents this project needs into the study folder without overwriting copies
    ''' already there, so the examinee's edits survive reopening.
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)

            Dim strFolderPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName) 'デスクトップ＞MOS＞2020年度用
            Dim strHistoryFolderPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
            Dim strResourcesFolderPath As String = clsMosBase.GetResourcesFolderPath(5)
            Dim strFromFileName As String = "案内状（山本修正）.docx"
            Dim strToCongratulationFile As String = IO.Path.Combine(strFolderPath, strFromFileName) 'デスクトップ＞MOS＞2020年度用＞現在開催中のイベント案内
            Dim strOriginalFilePath As String = IO.Path.Combine(strResourcesFolderPath, strFromFileName)
            ' A missing copy of the first document is replaced by the original from the resources.
            If Not IO.File.Exists(strToCongratulationFile) Then
                clsCommon.CopyFile(strOriginalFilePath, strToCongratulationFile)

            End If

            Dim strNewFileName As String = "2024年10月1日第1期登録受付開始.docx"
            Dim strToNewFilePath As String = IO.Path.Combine(strFolderPath, strNewFileName)
            Dim strRecordFilePath As String = IO.Path.Combine(strHistoryFolderPath, strNewFileName)

            ' The second document is restored only when a previous session saved it to the backup;
            ' with no backup it is not created here, and an existing study copy always wins over
            ' the backup.
            If IO.File.Exists(strRecordFilePath) Then
                If Not IO.File.Exists(strToNewFilePath) Then
                    clsCommon.CopyFile(strRecordFilePath, strToNewFilePath)
                End If
            End If

        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
    End Sub

    Public Overrides Sub BeforeProject(isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Office is closed outside the guarded block, so a failure in CloseOffice propagates, unlike
    ''' errors from the base call.
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)
        'アプリケーションを閉じる

        _App.CloseOffice(False)

        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub AfterClose()
        Try

            MyBase.AfterClose()

        Catch ex As Exception

        End Try


    End Sub

End Class

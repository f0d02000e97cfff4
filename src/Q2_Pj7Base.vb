''' <summary>
''' Word exam handler that, before the document opens, closes Office and restores a saved copy of
''' the theme file 清里高原荘.thmx into the Office document themes folder. The saved copy is read from
''' the history backup folder during the exam and from the desktop study folder after ExamEnd. The
''' other overrides delegate to clsWordQuest and swallow exceptions.
''' </summary>
Public Class Q2_Pj7Base
    Inherits clsWordQuest

    Public Sub New()

    End Sub

    ' デスクトップのパス
    Private path As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
    ' バックアップのパス
    Private strHistoryFolderPath As String = System.IO.Path.Combine(clsMosBase.GetHistoyFolderPath(), "backup")
    ''' <summary>
    ''' Field initializers run when an instance is created, so this path and the two above are fixed
    ''' once per instance. This one depends on clsCommon.IsStoreOffice at that moment.
    ''' </summary>
    Private docThemePath As String = clsMos.GetDocumentThemesPath(clsCommon.IsStoreOffice)

    ''' <summary>
    ''' オープン前イベント
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional isRestore As Boolean = False)
        Try

            MyBase.BeforeOpen(isRestore)

            Dim objForm As fomExam = fomExam

            Dim themeFileName As String = "清里高原荘.thmx"
            Dim docThemeFile As String = System.IO.Path.Combine(docThemePath, themeFileName)
            Dim savedThemeFile As String = ""

            ' OFFICEを終了
            _App.CloseOffice(False)

            If (objForm.ExamEnd = False) Then
                savedThemeFile = System.IO.Path.Combine(strHistoryFolderPath, themeFileName)
            Else
                savedThemeFile = System.IO.Path.Combine(path, themeFileName)
            End If


            ' With no saved copy the themes folder is left as it is; Office has already been
            ' closed just above before this copy.
            If (System.IO.File.Exists(savedThemeFile)) Then
                clsCommon.CopyFile(savedThemeFile, docThemeFile)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' 問題の実行前イベント
    ''' </summary>
    Public Overrides Sub BeforeProject(isTask As Boolean)
        ' Exceptions from the base handler are swallowed, so a failure here never reaches the
        ' caller.
        Try

            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' クローズ前イベント
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try

            MyBase.BeforeClose()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' 問題の実行後イベント
    ''' </summary>
    Public Overrides Sub AfterProject(isTask As Boolean)

        ' OFFICEを終了
        _App.CloseOffice(False)

        ' CloseOffice above runs outside this Try, so an exception from it reaches the caller and
        ' the base AfterProject does not run.
        Try

            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' クローズ後イベント
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try

            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub

End Class

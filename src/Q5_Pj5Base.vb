' Prepares Word state for tasks 11 and 14 before a document opens, then forwards the other
' lifecycle calls to the base class. Task 11 copies a template backup into the live quick-styles
' folder, and task 14 removes one editing-language registry value. The same exam-state and
' review-mode rules used elsewhere decide the source folder and which blocks run. Every exception
' is swallowed without logging.
Imports System.IO
Imports log4net
Public Class Q5_Pj5Base
    Inherits clsWordQuest

#Region "開く 前処理"
    ''' <summary>
    ''' 開く 前処理
    ''' </summary>
    Public Overrides Sub BeforeOpen(Optional ByVal isRestore As Boolean = False)
        Try
            MyBase.BeforeOpen(isRestore)
            '問題の操作前状態をコピーする
            Dim sourcePath As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), clsMos._StudyDocumentsFolderName, clsMos._StudyFolderName)
            Dim historyPath As String = IO.Path.Combine(clsMosBase.GetHistoyFolderPath, "backup")
            Dim destPath As String = clsMosBase.GetResourcesFolderPath(5)

            Dim frmExam As fomExam
            frmExam = fomExam

            ' The same name is used for the quick-styles target and for the backup looked up in
            ' history or in the study folder.
            Const CorrectFileName As String = "旅行しおり.dotx"
            Dim TemplatesQuickStyleFile As String = IO.Path.Combine(clsMos.GetQuickStylesPath(clsCommon.IsStoreOffice), CorrectFileName) 'ドキュメントのクイックスタイルフォルダのパスを返し、defaultquickstyles.dotxコピー
            Dim destFile As String = IO.Path.Combine(destPath, CorrectFileName)
            Dim PreparationSourceFile As String = ""
            Dim DeletePath As String = ""

            '2023 08追加
            If (Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 11) Then
                '人:問題5-11
                '残ってる問題
                'ドキュメントサンプルテンプレートパスを返します。（Microsoft Office または Microsoft Word がインストールされていない場合、返されるパスは存在しない可能性があります。）
                '旅行しおり.dotx　{Document}\カスタム OFFICEテンプレート
                '操作前 {デスクトップ}\MOS ExamFiles\旅行しおり.dotx
                If IO.File.Exists(IO.Path.Combine(DeletePath, CorrectFileName)) Then
                    Call clsCommon.DeleteFile(IO.Path.Combine(DeletePath, CorrectFileName), 0)
                End If
                ' Before the exam ends, the backup comes from the history backup folder;
                ' afterwards, from the desktop study folder. With no backup file, the live
                ' template is left untouched.
                If Not frmExam.ExamEnd Then
                    PreparationSourceFile = IO.Path.Combine(historyPath, CorrectFileName)
                Else
                    PreparationSourceFile = IO.Path.Combine(sourcePath, CorrectFileName) 'デスクトップ下の「MOS ExamFiles」
                End If
                If IO.File.Exists(PreparationSourceFile) Then
                    Call clsCommon.CopyFile(PreparationSourceFile, TemplatesQuickStyleFile)
                End If
            End If

            ' This block is independent of task 11, but any exception there ends the method before
            ' this deletion runs.
            If (Not _IsReview OrElse fomExam.ReviewMode = fomExam.ReviewModes.Project OrElse Me._ExamQuest.QuestNo = 14) Then
                '人: 一括問題5-14
                '残ってる問題
                Call clsCommon.DeleteRegValue(clsMos.OfficePreferEditLanguage, "it-IT")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成前処理"
    ''' <summary>
    ''' 問題作成前処理
    ''' </summary>
    ''' <param name="isTask"></param>
    ''' <remarks></remarks>
    Public Overrides Sub BeforeProject(ByVal isTask As Boolean)
        Try
            MyBase.BeforeProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる前処理"
    ''' <summary>
    ''' 閉じる前処理 ここから
    ''' </summary>
    Public Overrides Sub BeforeClose()
        Try
            MyBase.BeforeClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "問題作成後処理"
    ''' <summary>
    ''' 問題作成後処理
    ''' </summary>
    Public Overrides Sub AfterProject(ByVal isTask As Boolean)
        ' Office is closed outside the Try, so a failure here is not swallowed and the base
        ' AfterProject does not run.
        Call _App.CloseOffice(False)
        Try
            MyBase.AfterProject(isTask)

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "閉じる後処理"
    ''' <summary>
    ''' 閉じる後処理
    ''' </summary>
    Public Overrides Sub AfterClose()
        Try
            MyBase.AfterClose()

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class

Imports Microsoft.Vbe.Interop

''' <summary>
''' 問題クラスの基底：試験エンジンから呼ばれる処理の流れと共通の比較処理
''' </summary>
Public MustInherit Class clsOfficeQuest
    Inherits clsMos

    Private logger As log4net.ILog = log4net.LogManager.GetLogger("LC05")

    Protected _App As clsOfficeWindow
    Protected _ExamQuest As clsExamQuest
    Protected _IsReview As Boolean
    Private _StudyCurrentFolderPath As String = ""

    ''' <summary>
    ''' 開いている試験文書がある学習フォルダ
    ''' </summary>
    Protected ReadOnly Property StudyCurrentFolderPath As String
        Get
            Return _StudyCurrentFolderPath
        End Get
    End Property

    ''' <summary>
    ''' エンジンからの受け渡し：Word、受験中の問題、復習かどうか、学習フォルダ
    ''' </summary>
    Public Sub Initialise(app As clsOfficeWindow, examQuest As clsExamQuest, isReview As Boolean, studyCurrentFolderPath As String)
        _App = app
        _ExamQuest = examQuest
        _IsReview = isReview
        _StudyCurrentFolderPath = studyCurrentFolderPath
        _Initialise()
    End Sub

    Protected Overridable Sub _Initialise()
    End Sub

    ''' <summary>試験文書を開く前</summary>
    Public Overridable Sub BeforeOpen(Optional isRestore As Boolean = False)
    End Sub

    ''' <summary>試験文書を開いた後</summary>
    Public Overridable Sub AfterLoad(isLoaded As Boolean)
    End Sub

    ''' <summary>プロジェクト(isTask=False)または1問(True)の開始前</summary>
    Public Overridable Sub BeforeProject(isTask As Boolean)
    End Sub

    ''' <summary>プロジェクトまたは1問の終了後</summary>
    Public Overridable Sub AfterProject(isTask As Boolean)
    End Sub

    ''' <summary>試験終了前</summary>
    Public Overridable Sub BeforeClose()
    End Sub

    ''' <summary>試験終了後</summary>
    Public Overridable Sub AfterClose()
    End Sub

    Public Overridable Sub Save()
    End Sub

    ''' <summary>
    ''' 採点して結果を受験中の問題に記録する。採点中の例外は不正解
    ''' </summary>
    Public Overridable Sub SetMark(isTimeOut As Boolean)
        Dim isRight As Boolean = False
        Try
            isRight = Mark()
        Catch ex As Exception
            logger.Error(ex.ToString)
        End Try
        _ExamQuest.IsRight = isRight
        _ExamQuest.IsTimeOut = isTimeOut
    End Sub

    Protected Overridable Function Mark() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' すべてのモジュールのコード行 (コメント行・空行を含む)
    ''' </summary>
    Protected Function GetMacroCodeList(components As VBComponents) As List(Of String)
        Dim lines As New List(Of String)
        For i As Integer = 1 To components.Count
            lines.AddRange(GetMacroCodeList(components.Item(i).CodeModule))
        Next
        Return lines
    End Function

    Protected Function GetMacroCodeList(codeModule As CodeModule) As List(Of String)
        Dim lines As New List(Of String)
        If codeModule.CountOfLines > 0 Then
            lines.AddRange(codeModule.Lines(1, codeModule.CountOfLines).Split(New String() {vbCrLf}, StringSplitOptions.None))
        End If
        Return lines
    End Function

    Public Shared Function IsInnerStr(text As String, part As String) As Boolean
        Return text.Contains(part)
    End Function

    ''' <summary>
    ''' 文字列の比較。前後の空白は無視する
    ''' </summary>
    Public Shared Function CompStr(text1 As String, text2 As String) As Boolean
        Return text1.Trim() = text2.Trim()
    End Function

    ''' <summary>
    ''' コード行の比較。前後の空白は無視する
    ''' </summary>
    Public Shared Function CompCode(codeLine As String, rightLine As String) As Boolean
        Return CompStr(codeLine, rightLine)
    End Function

    ''' <summary>
    ''' パスの比較。大文字小文字は区別しない
    ''' </summary>
    Public Shared Function CompPathName(path1 As String, path2 As String) As Boolean
        Return String.Equals(path1, path2, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function BeginWith(text As String, prefix As String) As Boolean
        Return text.StartsWith(prefix, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' 記号と特殊文字の最近使用した記号。値が無ければ空
    ''' </summary>
    Public Shared Function GetSymbolMRU() As Byte()
        Dim value As Object = clsCommon.GetRegValue(clsMos.OfficeSymbolKey, "SymbolMRU")
        If value Is Nothing Then Return New Byte() {}
        Return CType(value, Byte())
    End Function

    Public Shared Sub SetSymbolMRU(value As Byte())
        clsCommon.SetRegValue(clsMos.OfficeSymbolKey, "SymbolMRU", value, Microsoft.Win32.RegistryValueKind.Binary)
    End Sub

    ''' <summary>
    ''' 退避したファイル
    ''' </summary>
    Public Class EscapeFile
    End Class

    ''' <summary>
    ''' 退避したInternet Explorerの入力URL
    ''' </summary>
    Public Class InternetExplorerTypedURLs
    End Class
End Class

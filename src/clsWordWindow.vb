''' <summary>
''' Wordの起動・ファイル操作・終了
''' </summary>
Public Class clsWordWindow
    Inherits clsOfficeWindow

    Private _App As Word.Application = Nothing

    ''' <summary>
    ''' 起動中のWord。終了後は次に使うときに起動し直す
    ''' </summary>
    Public ReadOnly Property App As Word.Application
        Get
            If _App Is Nothing Then
                _App = CreateObject("Word.Application")
                _App.Visible = True
            End If
            Return _App
        End Get
    End Property

    Public Overrides Sub OpenFile(filePath As String)
        App.Documents.Open(filePath)
    End Sub

    ''' <summary>
    ''' 開いている文書をすべて保存せずに閉じる
    ''' </summary>
    Public Overrides Sub CloseFile()
        Do While App.Documents.Count > 0
            App.ActiveDocument.Close(False)
        Loop
    End Sub

    Public Overrides Sub SaveFile()
        App.ActiveDocument.Save()
    End Sub

    ''' <summary>
    ''' 開いている文書fileNameをsavePathに保存する
    ''' </summary>
    Public Overrides Sub SaveFile(fileName As String, savePath As String)
        App.Documents(fileName).SaveAs2(savePath)
    End Sub

    Public Overrides Sub CloseOffice(isSave As Boolean)
        If _App Is Nothing Then Return
        Try
            _App.Quit(isSave)
        Catch ex As Exception
        End Try
        _App = Nothing
    End Sub

    ''' <summary>
    ''' 学習者がWordを閉じないようにする。閉じるボタンの無効化はWordの窓に対するネイティブ処理で、ここには無い
    ''' </summary>
    Public Overrides Sub CanNotClose()
    End Sub

    Public Overrides ReadOnly Property Hwnd As Integer
        Get
            Try
                Return App.ActiveWindow.Hwnd
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' マクロ記録中は「記録終了」のコマンドバーが表示される
    ''' </summary>
    Public Function IsMacroRecording() As Boolean
        Return App.CommandBars("Stop Recording").Visible
    End Function
End Class

' Stand-in for the maker's native utility library, written from its callers: ends processes by image name; there is no Word window to send keys to.
Public Class NativeMethods
    ''' <summary>
    ''' 実行ファイル名 (例 "glcnd.exe") のプロセスをすべて終了する
    ''' </summary>
    Public Shared Sub VALVITIXUtilKillProcess(imageName As String)
        For Each proc As Process In Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(imageName))
            Try
                proc.Kill()
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Wordの窓にEscを送る。Wordの代役には窓が無いので何もしない
    ''' </summary>
    Public Shared Sub VALVITIXUtilSendEsc(hwnd As Integer)
    End Sub
End Class

''' <summary>
''' 受験中の試験の1問：問題の定義と採点結果
''' </summary>
Public Class clsExamQuest
    Public Property ExamNo As Short
    Public Property QuestNo As Short
    Public Property ProjectNo As Short
    ''' <summary>問題クラス名 (QN_TT)</summary>
    Public Property ClassName As String = ""
    ''' <summary>プロジェクトの文書名。拡張子だけが使われる</summary>
    Public Property FileName As String = ""
    Public Property Text As String = ""
    Public Property IsRandom As Boolean
    ''' <summary>ランダム試験でのプロジェクトの位置 (1から)</summary>
    Public Property ProjectIndex As Integer
    Public Property IsRight As Boolean
    Public Property IsTimeOut As Boolean
End Class

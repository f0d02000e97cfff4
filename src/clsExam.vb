Imports System.Xml

''' <summary>
''' 受験中の試験：問題の一覧と採点結果。定義は data\N\text.xml
''' (exam no/name > project no/file > quest no/class/指示文)
''' </summary>
Public Class clsExam
    Public Property ExamNo As Short
    ''' <summary>試験名 (text.xmlが無いのはランダム試験だけ)</summary>
    Public Property Name As String = "ランダム試験"
    Public Property IsRandom As Boolean
    Public ReadOnly Property Quests As New List(Of clsExamQuest)
    ' 中断データの採点結果 (キー "試験番号-問題番号")
    Private _ResultList As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' text.xmlのルートから試験名を読み、問題が未設定なら全問題を作る
    ''' </summary>
    Public Function SetExamXml(examNode As XmlNode) As Boolean
        ExamNo = CShort(examNode.Attributes("no").Value)
        Name = examNode.Attributes("name").Value
        If Quests.Count = 0 Then
            For Each projectNode As XmlNode In examNode.SelectNodes("project")
                AddProject(examNode, projectNode, CShort(projectNode.Attributes("no").Value))
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' ランダム試験：clsMosの出題パターンに従い、模擬試験ごとに決まった数のプロジェクトを除外分を除いて無作為に選ぶ
    ''' </summary>
    Public Shared Function CreateRandom(random As Random) As clsExam
        Dim exam As New clsExam With {.ExamNo = clsMos.ExamRandomNo, .IsRandom = True}
        Dim patternNo As Integer = clsMos._RamdomMustSelectStandardPatterns
        ' <模擬試験番号, プロジェクト番号> の除外
        Dim excluded As New List(Of Tuple(Of Integer, Integer))
        For Each pattern In clsMos._RamdomMustSelectQuestPatterns.Concat(clsMos._RamdomBanSelectQuestPatterns)
            If pattern.Item1 = patternNo Then excluded.AddRange(pattern.Item2)
        Next
        Dim projectIndex As Integer = 0
        For Each examCount As KeyValuePair(Of Integer, Integer) In clsMos._RamdomQuestPatterns(patternNo - 1)
            Dim examNode As XmlNode = clsXml.GetRootNode(clsXml.LoadXml(clsMos.GetExamTextFilePath(examCount.Key), False))
            Dim projects = examNode.SelectNodes("project").Cast(Of XmlNode).Where(Function(p) Not excluded.Contains(Tuple.Create(examCount.Key, CInt(p.Attributes("no").Value))))
            For Each projectNode As XmlNode In projects.OrderBy(Function(p) random.Next()).Take(examCount.Value).ToList()
                projectIndex += 1
                exam.AddProject(examNode, projectNode, projectIndex)
            Next
        Next
        Return exam
    End Function

    ''' <summary>
    ''' 1プロジェクトの問題を追加する。projectIndexは試験の中でのプロジェクトの位置 (1から)
    ''' </summary>
    Public Sub AddProject(examNode As XmlNode, projectNode As XmlNode, projectIndex As Integer)
        For Each questNode As XmlNode In projectNode.SelectNodes("quest")
            Quests.Add(New clsExamQuest With {
                .ExamNo = CShort(examNode.Attributes("no").Value),
                .ProjectNo = CShort(projectNode.Attributes("no").Value),
                .FileName = projectNode.Attributes("file").Value,
                .QuestNo = CShort(questNode.Attributes("no").Value),
                .ClassName = questNode.Attributes("class").Value,
                .Text = questNode.InnerText,
                .IsRandom = IsRandom,
                .ProjectIndex = projectIndex})
        Next
    End Sub

    ''' <summary>
    ''' 中断データのexam要素から試験番号・ランダムと採点結果を読む
    ''' </summary>
    Public Function SetResultQuestList(examNode As XmlNode) As Boolean
        ExamNo = CShort(examNode.Attributes("no").Value)
        IsRandom = CBool(examNode.Attributes("random").Value)
        For Each questNode As XmlNode In examNode.SelectNodes("quest")
            If questNode.Attributes("right") IsNot Nothing Then
                _ResultList(questNode.Attributes("exam").Value & "-" & questNode.Attributes("no").Value) = CBool(questNode.Attributes("right").Value)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' 中断データの問題の並びを全試験の定義(text.xmlのルート)から作り直す
    ''' </summary>
    Public Function SetQuestXml(examNodes As List(Of XmlNode), examNode As XmlNode) As Boolean
        Quests.Clear()
        Dim projectIndex As Integer = 0
        Dim lastProject As String = ""
        For Each questNode As XmlNode In examNode.SelectNodes("quest")
            Dim examNo As String = questNode.Attributes("exam").Value
            Dim projectNo As String = questNode.Attributes("project").Value
            If examNo & "-" & projectNo <> lastProject Then
                lastProject = examNo & "-" & projectNo
                projectIndex += 1
                Dim root As XmlNode = examNodes(CInt(examNo) - 1)
                AddProject(root, root.SelectSingleNode("project[@no='" & projectNo & "']"), projectIndex)
            End If
        Next
        For Each quest As clsExamQuest In Quests
            _ResultList.TryGetValue(quest.ExamNo & "-" & quest.QuestNo, quest.IsRight)
        Next
        Return True
    End Function

    ''' <summary>
    ''' exam要素：試験番号・ランダムと問題の並び。withResultなら採点結果も書く
    ''' </summary>
    Public Function GetResultXml(doc As XmlDocument, withResult As Boolean) As XmlElement
        Dim examElement As XmlElement = doc.CreateElement("exam")
        examElement.SetAttribute("no", ExamNo)
        examElement.SetAttribute("random", IsRandom)
        For Each quest As clsExamQuest In Quests
            Dim questElement As XmlElement = doc.CreateElement("quest")
            questElement.SetAttribute("exam", quest.ExamNo)
            questElement.SetAttribute("project", quest.ProjectNo)
            questElement.SetAttribute("no", quest.QuestNo)
            If withResult Then questElement.SetAttribute("right", quest.IsRight)
            examElement.AppendChild(questElement)
        Next
        Return examElement
    End Function

    ''' <summary>
    ''' 正解数
    ''' </summary>
    Public ReadOnly Property Score As Integer
        Get
            Return Quests.FindAll(Function(q) q.IsRight).Count
        End Get
    End Property
End Class

Imports System.Xml

''' <summary>
''' 受験中の試験の1プロジェクト：同じ文書で解く問題と、その問題クラス
''' </summary>
Public Class clsExamQuestContainer
    Public Property ExamNo As Short
    Public Property ProjectNo As Short
    Public ReadOnly Property Quests As New List(Of clsExamQuest)
    ''' <summary>問題クラス (OpenQuestsで作る)</summary>
    Public ReadOnly Property QuestObjects As New List(Of clsOfficeQuest)

    ''' <summary>プロジェクトの文書の元の名前 (mogiN-projectK.ext)</summary>
    Public ReadOnly Property FileName As String
        Get
            Return Quests(0).FileName
        End Get
    End Property

    ''' <summary>
    ''' 試験の問題をプロジェクトごとに、出題順にまとめる
    ''' </summary>
    Public Shared Function GetContainerList(exam As clsExam) As List(Of clsExamQuestContainer)
        Dim list As New List(Of clsExamQuestContainer)
        For Each quest As clsExamQuest In exam.Quests
            If list.Count = 0 OrElse list(list.Count - 1).ExamNo <> quest.ExamNo OrElse list(list.Count - 1).ProjectNo <> quest.ProjectNo Then
                list.Add(New clsExamQuestContainer With {.ExamNo = quest.ExamNo, .ProjectNo = quest.ProjectNo})
            End If
            list(list.Count - 1).Quests.Add(quest)
        Next
        Return list
    End Function

    Public Function SetQuestXml(ByRef exam As clsExam, containerNode As XmlNode) As Boolean
        ExamNo = CShort(containerNode.Attributes("exam").Value)
        ProjectNo = CShort(containerNode.Attributes("project").Value)
        Quests.AddRange(exam.Quests.FindAll(Function(q) q.ExamNo = ExamNo AndAlso q.ProjectNo = ProjectNo))
        Return Quests.Count > 0
    End Function

    Public Function GetResultXml(doc As XmlDocument) As XmlElement
        Dim element As XmlElement = doc.CreateElement("container")
        element.SetAttribute("exam", ExamNo)
        element.SetAttribute("project", ProjectNo)
        Return element
    End Function

    ''' <summary>
    ''' 問題クラスを作り、Word・問題・学習フォルダを渡す。プロジェクト単位の処理は先頭の問題が行う
    ''' </summary>
    Public Sub OpenQuests(window As clsWordWindow, isReview As Boolean, studyFolderPath As String)
        QuestObjects.Clear()
        For Each quest As clsExamQuest In Quests
            Dim questObject As clsOfficeQuest = Activator.CreateInstance(Type.GetType("MOS365." & quest.ClassName))
            questObject.Initialise(window, quest, isReview, studyFolderPath)
            QuestObjects.Add(questObject)
        Next
    End Sub
End Class

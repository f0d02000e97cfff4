' Sets up and checks a macro exercise. For task runs, BeforeProject copies おすすめスイーツ.docm from the
' resources folder into the study folder, overwriting any copy, and AfterProject closes it in Word
' and deletes it. Mark reads the active document's VBA project and gets the code lines of the
' module named NewMacros through GetMacroCodeList. It passes when the first of those lines is Sub
' 日付挿入().
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Vbe.Interop
Imports System.IO.Packaging
Imports System.Runtime.InteropServices.ComTypes
Imports MOS365.clsCommon
Imports MOS365.clsMos
Imports MOS365.clsMosBase

Public Class Q4_25
    Inherits Q4_Pj8Base
    Private logger As log4net.ILog

    Sub New()
        logger = log4net.LogManager.GetLogger("LQ425")
    End Sub

    Public Overrides Sub BeforeProject(isTask As Boolean)
        MyBase.BeforeProject(isTask)
        If isTask Then
            Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
            Dim resourcePath = GetResourcesFolderPath(4)
            Dim newFileName As String = Path.Combine(studyPath, "おすすめスイーツ.docm")
            Dim oldFileName As String = Path.Combine(resourcePath, "おすすめスイーツ.docm")
            File.Copy(oldFileName, newFileName, True)
        End If
    End Sub

    Public Overrides Sub AfterProject(isTask As Boolean)
        If isTask Then
            Dim studyPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _StudyDocumentsFolderName, _StudyFolderName)    'デスクトップ\ドキュメント
            Dim filePath = Path.Combine(studyPath, "おすすめスイーツ.docm")
            If File.Exists(filePath) Then
                _App.CloseFile()
                File.Delete(filePath)
            End If
        End If
    End Sub

    Protected Overrides Function Mark() As Boolean
        Dim result As New clsResult
        Try
            ' Word throws when access to the VBA project object model is not allowed, and that
            ' lands in the Catch as a fail.
            Dim doc As Microsoft.Office.Interop.Word.Document = _Word.App.ActiveDocument
            Dim listCode As New List(Of String)
            If doc.VBProject.VBComponents.Count > 0 Then
                For i As Integer = 1 To doc.VBProject.VBComponents.Count
                    ' listCode stays empty when no component is named NewMacros, and the check
                    ' below then fails.
                    If doc.VBProject.VBComponents.Item(i).CodeModule.Name = "NewMacros" Then
                        listCode = GetMacroCodeList(doc.VBProject.VBComponents.Item(i).CodeModule)
                    End If
                Next
                If listCode.Count > 0 Then
                    ' Only the first returned line is compared, and it must match exactly, with no
                    ' extra spaces or parameters.
                    result.AddResult(listCode(0) = "Sub 日付挿入()")
                Else
                    result.AddResult(False)
                End If
            End If
            doc.UndoClear()
        Catch ex As Exception
            result.AddResult(False)
        End Try

        Return result.IsRight
    End Function
End Class

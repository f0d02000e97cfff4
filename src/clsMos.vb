' Keeps the saved state of an unfinished exam in backup.xml and gathers the application's fixed
' settings. clsBackup reads that file once, when it is constructed. WriteBackupXml rebuilds the
' file's entire content from a clsExam, a list of quest containers, a review mode and a container
' index, and the ReadBackup functions return those pieces again; ReadBackupContainerListXml needs
' a clsExam, such as the one ReadBackupXml rebuilds. clsMos extends clsMosBase with shared
' read-only names, registry key paths, XML namespace prefixes and question-pattern tables. It also
' has shared functions that build Word template, theme and building-block paths, either under
' roaming application data or under the Store package cache. Option Strict is off, so attribute
' strings convert implicitly to enums, Booleans and integers.
Option Strict Off

''' <summary>
''' Each instance loads the file once, in its constructor, so its Read functions see the file as it
''' was then, plus whatever this instance has written since.
''' </summary>
Public Class clsBackup
	''' <summary>
	''' While this is Nothing, every instance function returns its empty value (Nothing,
	''' ReviewModes.None, False or 0) without touching the file.
	''' </summary>
	Private xmlDoc As System.Xml.XmlDocument = Nothing
	Private logger As log4net.ILog = log4net.LogManager.GetLogger("LC06")
	''' <summary>
	''' Because this is shared, the path is fixed from the history folder the first time the class
	''' is used, and all instances and shared functions use this one file.
	''' </summary>
	Private Shared _FilePath As String = System.IO.Path.Combine(clsMos.GetHistoyFolderPath, "backup.xml")
	Public Sub New()
		xmlDoc = clsXml.LoadXml(_FilePath, True)
	End Sub
	'-----------------------------------------------------------------------
	'   描　述：backupフォルダ存在判定
	'   返り値：True, False
	'-----------------------------------------------------------------------
	Public Shared Function IsExist() As Boolean
		' Tests for the XML file itself, not for the backup folder.
		Return System.IO.File.Exists(_FilePath)
	End Function
	'-----------------------------------------------------------------------
	'   描　述：Result削除
	'   返り値：なし
	'-----------------------------------------------------------------------
	Public Shared Function DeleteBackupXml() As Boolean
		' File.Delete does not fail when the file is already gone, so the result is True whenever
		' no exception is thrown. Other errors, such as a locked file, propagate to the caller.
		System.IO.File.Delete(_FilePath)
		Return True
	End Function
	'-----------------------------------------------------------------------
	'   描　述：xmlからexamResultの出力
	'   返り値：True, False
	'-----------------------------------------------------------------------
	Public Function ReadBackupXml() As clsExam
		' Rebuilds the saved clsExam. Returns Nothing when no document was loaded, when there is
		' no exam element, when a setter reports failure, or when anything throws.
		If IsNothing(xmlDoc) Then Return Nothing
		Dim exam As clsExam = Nothing
		Try
			Dim quests As New List(Of System.Xml.XmlNode)
			' Loads the text of every exam from 1 to ExamQty, so list position idx - 1 holds exam
			' idx; with ExamQty 5, exam 3 lands at position 2.
			For idx As Short = 1 To clsMos.ExamQty Step 1
				Dim xmlExamDoc = clsXml.LoadXml(clsMos.GetExamTextFilePath(idx), False)
				quests.Add(clsXml.GetRootNode(xmlExamDoc))
			Next

			Dim rootNode As System.Xml.XmlNode = clsXml.GetRootNode(xmlDoc)
			' Only the first exam element is used. If there is none, exam stays Nothing and is
			' returned as it is.
			For Each nodeTmp As System.Xml.XmlNode In rootNode
				If nodeTmp.Name = "exam" Then
					exam = New clsExam
					' The result list is set first, then the question XML from all exams; a False
					' from either discards the exam.
					If Not exam.SetResultQuestList(nodeTmp) Then Return Nothing
					If Not exam.SetQuestXml(quests, nodeTmp) Then Return Nothing
					Exit For
				End If
			Next nodeTmp
			' The random exam number gets no exam-level XML. A fixed exam reads it from its own
			' entry, so ExamNo 3 uses quests(2).
			If Not IsNothing(exam) AndAlso exam.ExamNo <> clsMos.ExamRandomNo Then
				If Not exam.SetExamXml(quests(exam.ExamNo - 1)) Then Return Nothing
			End If
		Catch ex As System.Exception
			' Any failure while loading or parsing is logged and reported as Nothing, the same as
			' a missing backup.
			logger.Error(ex.ToString)
			Return Nothing
		End Try
		Return exam
	End Function

	Public Function ReadBackupContainerListXml(ByRef exam As clsExam) As List(Of clsExamQuestContainer)
		Dim qstList As New List(Of clsExamQuestContainer)
		' Returns Nothing here rather than the empty list above, so callers can tell a failed load
		' from a backup with no containers.
		If IsNothing(xmlDoc) Then Return Nothing
		Try
			' Only XmlException is caught. A missing questContainer element leaves this Nothing,
			' and the loop below then throws to the caller.
			Dim containerNode As System.Xml.XmlNode = clsXml.GetRootNode(xmlDoc).Item("questContainer")
			For Each childNode As System.Xml.XmlNode In containerNode
				If childNode.Name = "container" Then
					Dim qst As New clsExamQuestContainer
					' One container that cannot be rebuilt discards the whole list.
					If Not qst.SetQuestXml(exam, childNode) Then Return Nothing
					qstList.Add(qst)
				End If
			Next childNode
		Catch ex As System.Xml.XmlException
			logger.Error(ex.ToString)
			Return Nothing
		End Try
		Return qstList
	End Function

	Public Function ReadBackupReviewModeXml() As fomExam.ReviewModes
		If IsNothing(xmlDoc) Then Return fomExam.ReviewModes.None
		Try
			' The stored string is converted implicitly, so a stored "1" becomes the ReviewModes
			' value 1. A missing element or attribute raises an exception that is not an
			' XmlException, so it is not caught here.
			Return clsXml.GetRootNode(xmlDoc).Item("questContainer").Attributes("reviewMode").Value
		Catch ex As System.Xml.XmlException
			logger.Error(ex.ToString)
		End Try
		Return fomExam.ReviewModes.None
	End Function

	Public Function ReadBackupRandomModeXml() As Boolean
		If IsNothing(xmlDoc) Then Return False
		Try
			' "True" or "False", as written from exam.IsRandom, converts back to the Boolean.
			Return clsXml.GetRootNode(xmlDoc).Item("questContainer").Attributes("randomMode").Value
		Catch ex As System.Xml.XmlException
			logger.Error(ex.ToString)
		End Try
		Return False
	End Function
	Public Function ReadBackupQuestContainerIndexXml() As Integer
		If IsNothing(xmlDoc) Then Return 0
		Try
			' Converts back to the Integer that WriteBackupXml stored; 0 is also the result when
			' no document was loaded.
			Return clsXml.GetRootNode(xmlDoc).Item("questContainer").Attributes("questContainerIndex").Value
		Catch ex As System.Xml.XmlException
			logger.Error(ex.ToString)
		End Try
		Return 0
	End Function

	'-----------------------------------------------------------------------
	'   描　述：examResultのxml書き込み
	'   引　数：exam
	'   返り値：True, False
	'-----------------------------------------------------------------------
	Public Function WriteBackupXml(ByVal exam As clsExam, ByVal questContainerList As List(Of clsExamQuestContainer), ByVal reviewMode As fomExam.ReviewModes, questContainerIndex As Integer) As Boolean
		Dim outRet As Boolean = True
		If IsNothing(xmlDoc) Then Return False

		Try
			Dim rootNode As System.Xml.XmlNode = clsXml.GetRootNode(xmlDoc)
			If IsNothing(rootNode) Then
				' Creates the root when the loaded document has none.
				rootNode = xmlDoc.CreateElement("root")
				xmlDoc.AppendChild(rootNode)
			End If
			' Clears every child and attribute of the root, so each write replaces the previous
			' backup instead of adding to it.
			rootNode.RemoveAll()

			Dim resultnode As System.Xml.XmlElement = exam.GetResultXml(xmlDoc, True)
			rootNode.AppendChild(resultnode)

			Dim nodeTmp As System.Xml.XmlElement = xmlDoc.CreateElement("questContainer")
			' With Option Strict Off, these values are stored as strings: "1" for a review mode of
			' value 1, "3" for index 3, and "True" for random mode. The Read functions above
			' convert them back.
			nodeTmp.SetAttribute("reviewMode", reviewMode)
			nodeTmp.SetAttribute("questContainerIndex", questContainerIndex)
			nodeTmp.SetAttribute("randomMode", exam.IsRandom)
			' An empty list still writes the questContainer element with its attributes and no
			' children.
			For idx = 0 To questContainerList.Count - 1
				Dim child As System.Xml.XmlElement = questContainerList(idx).GetResultXml(xmlDoc)
				' idx is 1-based, so the container at list position 0 is written with idx="1".
				child.SetAttribute("idx", idx + 1)
				nodeTmp.AppendChild(child)
			Next
			' The file is written only after the whole tree is built, so an exception while
			' building leaves the previous file on disk.
			rootNode.AppendChild(nodeTmp)

			'ファイル作成
			xmlDoc.Save(_FilePath)
		Catch ex As System.Xml.XmlException
			' Only XmlException yields False; an I/O error from Save propagates to the caller.
			logger.Error(ex.ToString)
			outRet = False
		End Try
		Return outRet
	End Function
End Class


''' <summary>
''' Adds this course's fixed values and path builders to clsMosBase. Every member shown is shared,
''' so the empty constructor carries no state.
''' </summary>
Public Class clsMos
	Inherits clsMosBase

	''' <summary>
	''' バージョン
	''' </summary>
	Public Shared ReadOnly VersionCode As String = "01.001"

	''' <summary>
	''' アプリ制約名
	''' </summary>
	Public Shared ReadOnly AppConstName As String = "MOS Word 365 Expert"

	''' <summary>
	''' アプリ制約名
	''' </summary>
	Public Shared ReadOnly BookConstName As String = AppConstName & " 対策テキスト＆問題集"

	''' <summary>
	''' FOMオンラインコース
	''' </summary>
	Public Shared ReadOnly VelrovikUrl As String = "https://www.publisher.example/goods/downloads/officespecialist/fpt2402/r2b0a/movie/index.html"

	''' <summary>
	''' 商品更新
	''' </summary>
	Public Shared ReadOnly UpdatePage As String = "https://www.publisher.example/goods/downloads/officespecialist/fpt2402/update.html"

	''' <summary>
	''' コース名
	''' </summary>
	Public Shared ReadOnly CourseName As String = "Word 365 Expert"

	''' <summary>
	''' コース名
	''' </summary>
	Public Shared ReadOnly TextName As String = "Word"

	''' <summary>
	''' コース名
	''' </summary>
	Public Shared ReadOnly TextNameForCSV As String = "Word 365 Expert"

	''' <summary>
	''' レベル名
	''' </summary>
	Public Shared ReadOnly LevelName As String = "上級(エキスパート)"

	''' <summary>
	''' ヒストリーフォルダー名
	''' </summary>
	Public Shared ReadOnly HistoryFolderName As String = "VELROVIK Shuppan History\MOS 365-Word Expert"

	''' <summary>
	''' auth.xmlフォルダー名
	''' </summary>
	Public Shared ReadOnly AuthFolderName As String = "VELROVIK Shuppan Auth\MOS 365-Word Expert"

	''' <summary>
	''' プロファイルフォルダパス：[LocalApplicationData]\[ProfilesFolderName]
	''' </summary>
	Public Shared ReadOnly ProfilesFolderName As String = "VELROVIK Shuppan Profiles\MOS 365-Word Expert"

	''' <summary>
	''' The quest classes build the study folder from the desktop, this name and _StudyFolderName,
	''' and build the Result folder from the desktop, this name and Result.
	''' </summary>
	Friend Shared ReadOnly _StudyDocumentsFolderName As String = "VELROVIK Shuppan Documents"
	Friend Shared ReadOnly _StudyFolderName As String = "MOS 365-Word Expert(2)"
	Public Shared ReadOnly PrintTitleName As String = "MOS Word 365 Expert"

	Friend Shared ReadOnly _IconName As String = "MOS365.icon.ico"

	''' <summary>
	''' Officeクラス名
	''' </summary>
	Public Shared ReadOnly OfficeAppClassName As String = "clsWordWindow"

	Friend Shared ReadOnly _OfficeVersion As String = "16.0"
	Public Shared ReadOnly OfficeProductName() As String = {"365", "2021", "2024"}

	'シャッフル型
	''' <summary>
	''' ランダム必須出題パターン(選択回答)
	''' </summary>
	Public Shared ReadOnly _RamdomMustSelectStandardPatterns As Integer = 1
	''' <summary>
	''' ランダム必須は項目を選択し、選択される問題パターン情報(選択回答)
	''' </summary>
	Public Shared ReadOnly _RamdomQuestPatterns As New List(Of Dictionary(Of Integer, Integer)) From {
		New Dictionary(Of Integer, Integer) From {
		{5, 2},	'項目⑤：２
		{4, 3},	'項目④：３
		{1, 3}	'項目①：３
	}}

	'逆選択方式 new
	''' <summary>
	''' ランダム必須は項目を選択し、選択される問題パターン情報(逆選択回答)
	''' Item1:問題番号
	''' Item2:Listに入っている<項目番号, 除外する項目番号>から除外する項目番号を排除する
	''' </summary>
	Public Shared ReadOnly _RamdomMustSelectQuestPatterns As New List(Of Tuple(Of Integer, List(Of Tuple(Of Integer, Integer)))) From {
		Tuple.Create(1, New List(Of Tuple(Of Integer, Integer)) From {
			Tuple.Create(1, 1),
			Tuple.Create(2, 6),
			Tuple.Create(4, 5),
			Tuple.Create(5, 5),
			Tuple.Create(5, 7)
	})}
	''' <summary>
	''' ランダムは必ず選択しない項目を選択し、選択されない項目と問題パターン(逆選択回答)
	''' Item1:問題番号
	''' Item2:Listに入っている<項目番号, 除外する項目番号>から除外する項目番号を排除する
	''' </summary>
	Public Shared ReadOnly _RamdomBanSelectQuestPatterns As New List(Of Tuple(Of Integer, List(Of Tuple(Of Integer, Integer))))()
	'end 逆選択方式 

	'スタンダード型
	''' <summary>
	''' スタンダード型設問リスト
	''' </summary>
	Public Shared ReadOnly StandardList() As String = {
		"文書のオプションと設定の管理",
		"高度な編集機能や書式設定機能の利用",
		"ユーザー設定のドキュメント要素の作成",
		"高度なWord機能の利用"
	}
	''' <summary>
	''' 指示書表示ボタン領域下部の線の色
	''' </summary>
	Public Shared ReadOnly InstructionFormLineColor As System.Drawing.Color = System.Drawing.Color.FromArgb(33, 115, 70)

	''' <summary>
	''' オフィス名称
	''' </summary>
	Public Shared ReadOnly OfficeAppName As String = "MOS Word 365 Expert"

	''' <summary>
	''' オフィスファイル名
	''' </summary>
	Public Shared ReadOnly OfficeFileName As String = "WINWORD.EXE"
	''' <summary>
	''' 親ウィンドウクラス名
	''' </summary>
	Public Shared ReadOnly WindowClassName As String = "OpusApp"
	Public Shared ReadOnly InnerWindowTitle As String = "Word"

	''' <summary>
	''' 製品ルートキー
	''' </summary>
	Public Shared ReadOnly OfficeInstallRootKey As String = "Software\Microsoft\Office\16.0\Word\InstallRoot"

	''' <summary>
	''' オプション設定キー
	''' </summary>
	Public Shared ReadOnly OfficeOptionsKey As String = "Software\Microsoft\Office\16.0\Word\Options"
	Public Shared ReadOnly OfficeStatusBarKey As String = "Software\Microsoft\Office\16.0\Word\StatusBar"
	Public Shared ReadOnly OfficeReadingLocationsKey As String = "Software\Microsoft\Office\16.0\Word\Reading Locations"
	Public Shared ReadOnly OfficeSecurityKey As String = "Software\Microsoft\Office\16.0\Word\Security"
	Public Shared ReadOnly OfficeErrorCheckingKey As String = "Software\Microsoft\Office\16.0\Word\Error Checking"
	Public Shared ReadOnly OfficeSymbolKey As String = "Software\Microsoft\Office\16.0\Common\General"

	''' <summary>
	''' 言語設定
	''' </summary>
	Public Shared ReadOnly OfficePreferEditLanguage As String = "SOFTWARE\Microsoft\Office\16.0\Common\LanguageResources\EnabledEditingLanguages"

	''' <summary>
	''' マシンUUIDキー
	''' </summary>
	Public Shared ReadOnly MachineUuid As String = "SYSTEM\HardwareConfig"

	''' <summary>
	''' 製品ルートキー
	''' </summary>
	Public Shared ReadOnly ProductRootKey As String = "SOFTWARE\PELVITIA LEARNING MEDIA\WD365E"
	Public Shared ReadOnly ProductVersionKey As String = "ProductVersion"

	''' <summary>
	''' 名前空間群
	''' 第2引数で外部指定される値一覧
	''' </summary>
	Public Shared ReadOnly XmlNamespaceList()() As String = {
			New String() {"pkg", "http://schemas.microsoft.com/office/2006/xmlPackage"},
			New String() {"mc", "http://schemas.openxmlformats.org/markup-compatibility/2006"},
			New String() {"r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships"},
			New String() {"o", "urn:schemas-microsoft-com:office:office"},
			New String() {"v", "urn:schemas-microsoft-com:vml"},
			New String() {"w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main"},
			New String() {"wp", "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"},
			New String() {"a", "http://schemas.openxmlformats.org/drawingml/2006/main"},
			New String() {"c", "http://schemas.openxmlformats.org/drawingml/2006/chart"},
			New String() {"dgm", "http://schemas.openxmlformats.org/drawingml/2006/diagram"},
			New String() {"pic", "http://schemas.openxmlformats.org/drawingml/2006/picture"},
			New String() {"xdr", "http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"},
			New String() {"a14", "http://schemas.microsoft.com/office/drawing/2010/main"},
			New String() {"wps", "http://schemas.microsoft.com/office/word/2010/wordprocessingShape"}
		}

	''' <summary>
	''' 副ウィンドウ分類
	''' </summary>
	Public Shared ReadOnly SubWindowHandleList()() As String = {
	}

	''' <summary>
	''' コンストラクタ
	''' </summary>
	Public Sub New()

	End Sub

	''' <summary>
	''' Returns the same class that OfficeAppClassName names as a string.
	''' </summary>
	Public Overloads Shared Function GetOfficeType() As Type
		Return GetType(clsWordWindow)
	End Function
	''' <summary>
	''' This is the base folder for Store-installed Office. Each isStore branch below extends it
	''' with the same Microsoft tail that the roaming branch uses.
	''' </summary>
	Public Overloads Shared Function GetStoreFolderBasePath() As String
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Packages", "Microsoft.Office.Desktop_8wekyb3d8bbwe", "LocalCache", "Roaming")
	End Function
	''' <summary>
	''' Q1_Pj3Base passes clsCommon.IsStoreOffice here. With False, the result is
	''' ApplicationData\Microsoft\Templates\Normal.dotm.
	''' </summary>
	Public Overloads Shared Function GetTemplatesNormalFilePath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Templates", "Normal.dotm")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Normal.dotm")
	End Function
	''' <summary>
	''' Uses the same folder as GetTemplatesNormalFilePath, with the file name __Normal.dotm.
	''' </summary>
	Public Overloads Shared Function GetTemplatesNormalFileExpandPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Templates", "__Normal.dotm")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "__Normal.dotm")
	End Function
	''' <summary>
	''' There is no Store branch; this folder is always under roaming application data.
	''' </summary>
	Public Overloads Shared Function GetTemplatesChartsFolderPath() As String
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Charts")
	End Function
	Public Overloads Shared Function GetTemplatesDocumentThemesFolderPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Templates", "Document Themes")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Document Themes")
	End Function
	Public Overloads Shared Function GetDocumentBuildingBlocksFolderPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Document Building Blocks", "1041", "16")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Document Building Blocks", "1041", "16")
	End Function
	Public Overloads Shared Function GetDocumentThemesThemeColorsPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Templates", "Document Themes", "Theme Colors")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Document Themes", "Theme Colors")
	End Function
	Public Overloads Shared Function GetDocumentThemesThemeFontsPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Templates", "Document Themes", "Theme Fonts")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Document Themes", "Theme Fonts")
	End Function
	Public Overloads Shared Function GetQuickStylesPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "QuickStyles")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "QuickStyles")
	End Function
	''' <summary>
	''' Gives the same path as GetTemplatesDocumentThemesFolderPath for the same flag.
	''' </summary>
	Public Overloads Shared Function GetDocumentThemesPath(Optional isStore As Boolean = False) As String
		If isStore Then Return System.IO.Path.Combine(GetStoreFolderBasePath, "Microsoft", "Templates", "Document Themes")
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates", "Document Themes")
	End Function
	''' <summary>
	''' Uses roaming application data only, like GetTemplatesChartsFolderPath.
	''' </summary>
	Public Overloads Shared Function GetDocumentWordPath() As String
		Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Microsoft", "Word")
	End Function
End Class

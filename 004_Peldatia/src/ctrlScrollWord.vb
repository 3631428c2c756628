' Shows a list of words with their explanations in one label that a timer scrolls across the
' control. FillWordList builds WordList either from a customized word list or from a dictionary
' file opened by LoadWordList. ScrollTimer_Tick fills the list on demand and advances the shared
' CurrentIdx. In single-line mode the label slides two pixels per tick. In multi-line mode a
' countdown shows the word, then adds its explanation, then slides it out. The navigation methods,
' the current* properties and the mouse handlers all read the same WordList, CurrentIdx and timer
' t.
Imports System.Data.SQLite
Imports Peldatia.FrDataBase
Public Class ctrlScrollWord
  Friend Class RevWordListItem
    Private _line As String
    ''' <summary>
    ''' The stored text is Base64; its bytes are turned back into a string with UTF-7 decoding.
    ''' </summary>
    Private Function DecryptRev(ByVal WordToEncrypt As String) As String
      Return System.Text.Encoding.UTF7.GetString(Convert.FromBase64String(WordToEncrypt))
    End Function
    Public ReadOnly Property OrgLine() As String
      Get
        Return _line
      End Get
    End Property
    Public ReadOnly Property Word() As String
      Get
        ' Word is the text before the first "@". A line with no "@" gives the whole line as Word.
        Return _line.Split("@".ToCharArray, 2)(0)
      End Get
    End Property
    ''' <summary>
    ''' Exp is everything after the first "@", or the whole line when there is no "@". When enc is
    ''' True the result is decoded by DecryptRev.
    ''' </summary>
    Default Public ReadOnly Property Exp(ByVal enc As Boolean) As String
      Get
        If enc Then
          Dim splits = _line.Split("@".ToCharArray, 2)
          If splits.Length > 1 Then
            Return DecryptRev(splits(1))
          Else
            Return DecryptRev(_line)
          End If
        Else
          Dim splits = _line.Split("@".ToCharArray, 2)
          If splits.Length > 1 Then
            Return splits(1)
          Else
            Return _line
          End If
        End If
      End Get
    End Property
    Public Sub New(ByVal line As String)
      _line = line
    End Sub
  End Class

  ''' <summary>
  ''' Supplies the speed, scroll mode, range, list type and encryption settings read on every tick.
  ''' </summary>
  Private _config As Configuration_Reciter

  ''' <summary>
  ''' Set only by an explicit SuspendScroll(False), so that a mouse leave does not restart scrolling
  ''' the user paused.
  ''' </summary>
  Private _suspended As Boolean

  Friend WordList As New List(Of RevWordListItem)
  ''' <summary>
  ''' Shared, so every instance of the control moves through the same index.
  ''' </summary>
  Friend Shared CurrentIdx As Integer
  Public t As Timer

  Public Sub New(ByVal thisconfig As Configuration_Reciter)
    ' 此调用是 Windows 窗体设计器所必需的。
    InitializeComponent()
    ' 在 InitializeComponent() 调用之后添加任何初始化。
    _config = thisconfig
  End Sub

  Private Sub ctrlScrollWord_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Starting far left makes the first tick find the label off-screen, which loads the list and
    ' shows the first item.
    WordLb1.Left = -1000
    t = New Timer()
    ' A higher scroll speed means a shorter interval; for example, a speed of 150 gives a 50 ms
    ' tick.
    t.Interval = 200 - _config.Rev_ScrollSpeed
    AddHandler t.Tick, AddressOf ScrollTimer_Tick
    t.Start()
  End Sub
  Private Sub ctrlScrollWord_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    t.Stop()
  End Sub
  Public Sub SuspendScroll(ByVal byMouseMove As Boolean)
    t.Stop()
    If Not byMouseMove Then
      _suspended = True
    End If
  End Sub
  Public Sub ResumeScroll(ByVal byMouseMove As Boolean)
    If byMouseMove AndAlso _suspended Then
      Exit Sub
    End If
    t.Start()
    _suspended = False
  End Sub

#Region "内存缓存的词典和文件缓冲的词典"
  ''' <summary>
  ''' The reader is returned ByRef with the header line already consumed, so the caller reads only
  ''' entries. Encryption is marked when the first "@" field of the header is "1". A missing file,
  ''' or a read error after the error dialog is shown, returns False.
  ''' </summary>
  Public Function LoadWordList(ByVal Filename As String, ByRef sr As IO.StreamReader) As Boolean
    If Not IO.File.Exists(Filename) Then
      _config.Rev_CuttentDicEncrypted = False
      Return False
    End If
    Dim header() As String
    Try
      sr = New IO.StreamReader(New IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read))
      header = sr.ReadLine().Split("@".ToCharArray)
      _config.Rev_CuttentDicEncrypted = (header(0) = "1")
      Return True
    Catch ex As Exception
      If sr IsNot Nothing Then sr.Close()
      Dim f As New frmErrorReporter("读取文件错误。" & ex.ToString)
      f.ShowDialog()
    End Try
  End Function

#End Region

#Region "根据设置填充内存词典"
  ''' <summary>
  ''' Only Rev_CurrentDicType 0 to 3 selects a list. Words are kept when their lower-cased form lies
  ''' between Rev_BeginLine and Rev_EndLine inclusive; a word that starts with Rev_EndLine is in range.
  ''' </summary>
  Private Sub FillByCusList()
    ' These providers are passed to GetSimpDbExp, which builds each entry's explanation.
    Dim cs As New CustomizeSQL
    Dim dicprovider As New DicLibsWindows(IO.Path.Combine(FrDBConstants.ApplicationPath, "Eshelper.Main.exe"), True)
    Dim cgprovider As New ConjugaisonFetchPC(FrDBConstants.ApplicationPath & "\dic\cg.bin", IO.Path.Combine(FrDBConstants.ApplicationPath, "Eshelper.Main.exe"))

    Dim cpls As List(Of CustomizeListItemSQL) = Nothing
    Select Case _config.Rev_CurrentDicType
      Case 0
        cpls = cs.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, _config.Rev_SortType)
      Case 1
        cpls = cs.GetSortedList(CustomizeSQL.CustomizeListType.CustomWordsList, _config.Rev_SortType)
      Case 2
        cpls = cs.GetSortedList(CustomizeSQL.CustomizeListType.AnnoList, _config.Rev_SortType)
      Case 3
        cpls = cs.GetSortedList(CustomizeSQL.CustomizeListType.HistoryList, _config.Rev_SortType)
    End Select
    If Not cpls Is Nothing Then
      For Each cpl As CustomizeListItemSQL In cpls
        ' Example: with BeginLine "b" and EndLine "c", "apple" is skipped, "cat" is kept because
        ' Left("cat",1) = "c", and "dog" is skipped.
        If cpl.Word.ToLower < _config.Rev_BeginLine.ToLower OrElse Strings.Left(cpl.Word.ToLower, _config.Rev_EndLine.Length) > _config.Rev_EndLine.ToLower Then
          Continue For '正常的就要这个限制范围
        End If
        Dim exp As String = cpl.GetSimpDbExp(dicprovider, cgprovider)
        If Not exp Is Nothing Then
          ' Line breaks are flattened so the explanation fits the single scrolling label.
          exp = exp.Replace(vbCrLf, " ")
        End If
        WordList.Add(New RevWordListItem(cpl.Word & "@" & exp))
      Next
    End If
  End Sub
  Private Sub FillWordList()
    WordList.Clear()
    CurrentIdx = 0
    ' Types 0 to 3 come from the customized lists, which are never encrypted, so the flag is
    ' cleared after filling.
    If _config.Rev_CurrentDicType < 4 Then
      FillByCusList()
      _config.Rev_CuttentDicEncrypted = False
    ElseIf _config.Rev_CurrentDicType = 4 Then
      Dim sr As IO.StreamReader = Nothing
      Dim line As String
      Dim i As Integer
      If LoadWordList(_config.Rev_CurrentDicName, sr) Then
        Do While sr.Peek > -1
          line = sr.ReadLine()
          If line.ToLower < _config.Rev_BeginLine.ToLower OrElse Strings.Left(line.ToLower, _config.Rev_EndLine.Length) > _config.Rev_EndLine.ToLower Then
            Continue Do
          End If
          WordList.Add(New RevWordListItem(line))
          i += 1
          If _config.Rev_LastViewedline = line Then
            ' The index of the last kept line equal to Rev_LastViewedline becomes the starting
            ' position.
            CurrentIdx = i - 1
          End If
        Loop
        sr.Close()
      End If
    End If
    If WordList.Count = 0 Then
      ' This placeholder keeps WordList non-empty, so the WordList(CurrentIdx) lookups elsewhere
      ' always have an item. Its Word is empty.
      WordList.Add(New RevWordListItem("@" & "没有指定范围内的单词"))
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Multi-line countdown. At 0 the next word is shown and the count is set to 50. From 49 to 31
  ''' the word stays still. At 30 the explanation is appended. Below 30 the label moves 1 px per
  ''' tick, since the count is reset to 20 and then decremented to 19. Once the label is off-screen
  ''' the count drops to 0.
  ''' </summary>
  Private waittime As Integer
  Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
    If _config.Rev_ScrollMethod = 0 Then
      '滚动方式为"单行"

      WordLb1.Left = WordLb1.Left - 2
      If WordLb1.Location.X + WordLb1.Size.Width < 0 Then
        If WordList.Count = 0 Then
          FillWordList()
        ElseIf CurrentIdx = WordList.Count - 1 Then
          CurrentIdx = 0
        Else
          CurrentIdx = CurrentIdx + 1
        End If
        Dim CurrentWordLine As RevWordListItem = WordList(CurrentIdx)
        WordLb1.Text = "    " & CurrentWordLine.Word & " ： " & CurrentWordLine.Exp(_config.Rev_CuttentDicEncrypted)
        '发音功能
        If _config.Rev_ReadWord Then
          ReadWord(CurrentWordLine.Word)
        End If
        ' The first item appears at the left edge; every other item enters from the right edge.
        If CurrentIdx = 0 Then
          WordLb1.Left = 10
        Else
          WordLb1.Left = Me.Width
        End If
      End If
    Else
      '滚动方式为"多行" 
      Select Case waittime
        Case 30
          If WordList.Count = 0 Then
            FillWordList()
          End If
          Dim CurrentWordLine As RevWordListItem = WordList(CurrentIdx)
          WordLb1.Text &= " ： " & CurrentWordLine.Exp(_config.Rev_CuttentDicEncrypted)
        Case 0
          If WordList.Count = 0 Then
            ' In this branch FillWordList runs before the advance, so the first word shown is the
            ' one after the restored index.
            FillWordList()
          End If
          If CurrentIdx = WordList.Count - 1 Then
            CurrentIdx = 0
          Else
            CurrentIdx = CurrentIdx + 1
          End If
          Dim CurrentWordLine As RevWordListItem = WordList(CurrentIdx)
          WordLb1.Left = 20
          WordLb1.Text = "    " & CurrentWordLine.Word
          '发音功能
          If _config.Rev_ReadWord Then
            ReadWord(CurrentWordLine.Word)
          End If
          waittime = 50
        Case Is < 30
          If WordLb1.Location.X + WordLb1.Size.Width < 0 Then
            waittime = 1
          Else
            WordLb1.Left = WordLb1.Left - 1
            waittime = 20
          End If
      End Select
      waittime = waittime - 1
    End If
  End Sub

  Private Speech As SpeechClass
  Public Sub ReadWord(ByVal s As String)
    If Speech Is Nothing Then
      Dim C As New Configuration
      Configuration.LoadConfiguration(C)
      ' The voice is created once, on first use, with speed and volume from the saved
      ' configuration.
      Speech = New SpeechClass("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\ESTTS", C.Speak_SpeechSpeed, C.Speak_Volume)
    End If
    Try
      ' The word is spoken twice, once as a question and once as a statement. Speech errors are
      ' ignored so scrolling continues.
      Speech.Speak(s & "? " & s & ".")
    Catch ex As Exception

    End Try
  End Sub

  Public Sub goBackWard()
    ' Going back stops at the first item, while goForward wraps around.
    If CurrentIdx > 0 Then
      CurrentIdx = CurrentIdx - 1
    Else
      CurrentIdx = 0
    End If
    Dim CurrentWordLine As RevWordListItem = WordList(CurrentIdx)
    WordLb1.Text = "    " & CurrentWordLine.Word & " ： " & CurrentWordLine.Exp(_config.Rev_CuttentDicEncrypted)
    ' Only single-line mode repositions the label; in multi-line mode the countdown keeps
    ' controlling it.
    If _config.Rev_ScrollMethod = 0 Then
      WordLb1.Left = 100
    End If
  End Sub

  Public Sub goForward()
    If CurrentIdx < WordList.Count - 1 Then
      CurrentIdx = CurrentIdx + 1
    Else
      CurrentIdx = 0
    End If
    Dim CurrentWordLine As RevWordListItem = WordList(CurrentIdx)
    WordLb1.Text = "    " & CurrentWordLine.Word & " ： " & CurrentWordLine.Exp(_config.Rev_CuttentDicEncrypted)
    If _config.Rev_ScrollMethod = 0 Then
      WordLb1.Left = 100
    End If
  End Sub

  Public Sub RefreshDic()
    ' After a refill CurrentIdx is 0 or the restored last-viewed position, and it is shown at
    ' once.
    FillWordList()
    Dim CurrentWordLine As RevWordListItem = WordList(CurrentIdx)
    WordLb1.Text = "    " & CurrentWordLine.Word & " ： " & CurrentWordLine.Exp(_config.Rev_CuttentDicEncrypted)
    WordLb1.Left = 100
  End Sub

  Public ReadOnly Property currentWord() As String
    Get
      Return WordList(CurrentIdx).Word
    End Get
  End Property
  Public ReadOnly Property currentLine() As String
    Get
      Return WordList(CurrentIdx).OrgLine
    End Get
  End Property
  Public ReadOnly Property currentExp() As String
    Get
      Return WordList(CurrentIdx).Exp(_config.Rev_CuttentDicEncrypted)
    End Get
  End Property

  Private Sub ctrlScrollWord_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave, WordLb1.MouseLeave
    ResumeScroll(True)
  End Sub

  Private Sub ctrlScrollWord_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter, WordLb1.MouseEnter
    ' Hover pauses scrolling without setting _suspended, so leaving the control resumes it.
    SuspendScroll(True)
  End Sub

  Private Sub WordLb1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WordLb1.Click
    SystemCtrl.SearchInPeldatia(currentWord)
  End Sub
End Class

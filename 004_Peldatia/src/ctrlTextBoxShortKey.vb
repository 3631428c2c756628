''' <summary>
''' 可以保存快捷键组合的文本框
''' </summary>
''' <remarks></remarks>
Public Class ctrlTextBoxShortKey
  Inherits System.Windows.Forms.UserControl

  ''' <summary>
  ''' Holds the key combination. Each bare modifier is stored as its modifier flag alone.
  ''' </summary>
  Private m_KeyData As Keys
  Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
    ' Pressing only Ctrl reports ControlKey together with the Control flag. Storing Control alone
    ' makes the text read "Control".
    If e.KeyData = (Keys.ControlKey Or Keys.Control) Then
      m_KeyData = Keys.Control
    ElseIf e.KeyData = (Keys.ShiftKey Or Keys.Shift) Then
      m_KeyData = Keys.Shift
    ElseIf e.KeyData = (Keys.Menu Or Keys.Alt) Then
      m_KeyData = Keys.Alt
    Else
      m_KeyData = e.KeyData
    End If
    TextBox1.Text = ProcessText(m_KeyData.ToString)
    e.Handled = True '不加这句，按 Enter的时候会有声音
  End Sub
  Public Property KeyData() As Keys
    Get
      Return m_KeyData
    End Get
    Set(ByVal value As Keys)
      m_KeyData = value
      TextBox1.Text = ProcessText(m_KeyData.ToString)
    End Set
  End Property
  Public Property LabelTXT() As String
    Get
      Return label.Text
    End Get
    Set(ByVal value As String)
      ' An empty label is hidden and the text box moves up to fill its space.
      If value = String.Empty Then
        label.Visible = False
        TextBox1.Top = 8
      End If
      label.Text = value
    End Set
  End Property
  Public ReadOnly Property KeyStr() As String
    Get
      Return TextBox1.Text
    End Get
  End Property
  ''' <summary>
  ''' 转换显示用的文本， ControlA-> A
  ''' </summary>
  ''' <param name="keydata"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ProcessText(ByVal keydata As String) As String
    ' These removals drop the key name of a modifier pressed on top of other modifiers.
    keydata = keydata.Replace("Menu, ", "").Replace("ControlKey, ", "").Replace("ShiftKey, ", "")
    Dim keypart() As String = keydata.Split(",".ToCharArray)
    If keypart.Length > 1 Then
      keydata = keypart(0)
      ' Keys.ToString lists the key before its modifiers, for example "A, Control". Walking the
      ' parts backwards puts the modifiers first, so the result is " Control + A" with the leading
      ' space kept.
      For i As Integer = keypart.Length - 1 To 1 Step -1
        keydata = keypart(i) & " + " & keydata
      Next
    End If
    Return keydata
  End Function

  Private Sub TextBox1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyUp
    ' Also handles KeyUp so releasing the key does not beep.
    e.Handled = True '不加这句，按 Enter的时候会有声音
  End Sub

  Public Sub New()
    InitializeComponent()
  End Sub
End Class

Imports System.Reflection

''' <summary>
''' Drives windows as a user would: pumps their messages, and answers the modal dialogs and
''' message boxes that open meanwhile, so that no test hangs on one.
''' </summary>
Public Class UiDriver
    Implements IDisposable

    ''' <summary>The text of each message box closed so far.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The file name typed into the next file dialog; Nothing cancels it.</summary>
    Public FileName As String
    ''' <summary>The answer given to message boxes and other dialogs.</summary>
    Public Answer As DialogResult = DialogResult.OK
    ''' <summary>The type names of the other dialogs answered so far.</summary>
    Public ReadOnly Dialogs As New List(Of String)
    Private WithEvents timer As New Timer With {.Interval = 50, .Enabled = True}
    Private ReadOnly keep As New HashSet(Of Form)

    Public Sub New(ByVal ParamArray forms() As Form)
        keep.UnionWith(forms)
    End Sub

    ''' <summary>Run on each other dialog before it is answered, as the user filling it in.</summary>
    Public OnDialog As Action(Of Form)
    ''' <summary>Set to leave the other dialogs open (they close themselves).</summary>
    Public AnswerOtherDialogs As Boolean = True
    ''' <summary>Run after a file dialog is answered, before the program reads the file.</summary>
    Public Chosen As Action

    ''' <summary>A private field of the object, as the program sees it.</summary>
    Public Shared Function Field(Of T)(ByVal o As Object, ByVal name As String) As T
        Return CType(o.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).GetValue(o), T)
    End Function

    ''' <summary>Calls a private method of the object, as the program would.</summary>
    Public Shared Function Invoke(ByVal o As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return o.GetType.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(o, args)
    End Function

    Public Shared Function Pump(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If keep.Contains(f) OrElse Not f.Modal Then Continue For
            Dim textField As FieldInfo = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(f)))
                f.DialogResult = Answer
            ElseIf Not AnswerFileDialog(f) AndAlso AnswerOtherDialogs Then
                Dialogs.Add(f.GetType.Name)
                If OnDialog IsNot Nothing Then OnDialog(f)
                If f.Visible AndAlso f.DialogResult = DialogResult.None Then f.DialogResult = Answer
            End If
        Next
    End Sub

    ''' <summary>
    ''' Types FileName into a file dialog and presses its Open or Save button; False for other forms.
    ''' </summary>
    Private Function AnswerFileDialog(ByVal f As Form) As Boolean
        Dim controls As New List(Of Control)
        Dim stack As New Stack(Of Control)(New Control() {f})
        Do While stack.Count > 0
            Dim c As Control = stack.Pop
            controls.Add(c)
            For Each child As Control In c.Controls
                stack.Push(child)
            Next
        Loop
        Dim nameBox As ComboBox = controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
        Dim okButton As Button = controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save")
        If nameBox Is Nothing OrElse okButton Is Nothing Then Return False
        If FileName Is Nothing Then
            f.DialogResult = DialogResult.Cancel
        Else
            nameBox.Text = FileName
            FileName = Nothing
            okButton.PerformClick()
            If Chosen IsNot Nothing Then Chosen()
        End If
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

' Registers system-wide hotkeys for one window handle, given at construction, so matching key
' presses are posted to that window as hotkey messages. Each hotkey uses a global atom created
' from the key's name as its id. Both AddHotkey overloads record every atom in HotKeyList in call
' order, whether or not registration succeeded, and RemoveHotKey and FinalizeHotkeys read that
' list to unregister keys and delete their atoms.
Imports System.Runtime.InteropServices

Public Class SystemKeyHookClass

    Enum HotkeyModifierFlags
        MOD_ALT = &H1
        MOD_CONTROL = &H2
        MOD_SHIFT = &H4
        MOD_WIN = &H8
        NONE = 0
    End Enum
    Public Declare Function RegisterHotKey Lib "user32" (ByVal hwnd As Integer, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Integer
    Public Declare Function UnregisterHotKey Lib "user32" (ByVal hwnd As Integer, ByVal id As Integer) As Integer

    Public Declare Function GlobalAddAtom Lib "kernel32" Alias "GlobalAddAtomA" (ByVal lpString As String) As Integer
    Public Declare Function GlobalDeleteAtom Lib "kernel32" (ByVal nAtom As Integer) As Integer

    Dim hwnd As Integer

    ''' <summary>
    ''' Holds atom ids in registration order; RemoveHotKey takes a position in this list, not an id.
    ''' </summary>
    Public HotKeyList As New List(Of Integer)
    ''' <summary>
    ''' Either AddHotkey sets this to True when RegisterHotKey returns 0; nothing here resets it, so
    ''' it tells whether any registration so far has failed.
    ''' </summary>
    Public RegKeyFail As Boolean
    Public SuspendHotKey As Boolean

    ''' <summary>
    ''' 手动注册键盘热键
    ''' </summary>
    ''' <param name="key">要得到的键组合（根据字母生成的虚拟码） </param>
    ''' <param name="KeyName"> 键的标识名</param>
    ''' <returns>返回键的唯一标识ID</returns>
    ''' <remarks></remarks>
    Function AddHotkey(ByVal key As Integer, ByVal KeyName As String) As Integer  '增加一个热键
        Dim aid, kid, Modifiers As Integer
        Dim flag As HotkeyModifierFlags
        aid = GlobalAddAtom(KeyName)        '获取唯一标识符

        ' The key value follows the .NET Keys layout: the low 16 bits hold the virtual-key code,
        ' and Shift, Control and Alt sit at &H10000, &H20000 and &H40000; for example Control plus
        ' A (&H20041) gives kid &H41 and flag MOD_CONTROL. No bit maps to MOD_WIN.
        kid = key And &HFFFF
        Modifiers = (key And Not &HFFFF)
        If Modifiers And &H40000 Then flag = flag Or HotkeyModifierFlags.MOD_ALT
        If Modifiers And &H20000 Then flag = flag Or HotkeyModifierFlags.MOD_CONTROL
        If Modifiers And &H10000 Then flag = flag Or HotkeyModifierFlags.MOD_SHIFT
        If RegisterHotKey(hwnd, aid, flag, kid) = 0 Then
            RegKeyFail = True
        End If
        HotKeyList.Add(aid)
        Return aid
    End Function

    ''' <summary>
    ''' 手动注册键盘热键
    ''' </summary>
    ''' <param name="vkCode">按键的虚拟码</param>
    ''' <param name="modKey">辅助键功能键：Alt,Ctrl,Shift等</param>
    ''' <param name="KeyName">按键的名字，唯一标识</param>
    ''' <returns>键的唯一标识符ID</returns>
    ''' <remarks></remarks>
    Function AddHotkey(ByVal vkCode As Integer, ByVal modKey As Integer, ByVal KeyName As String) As Integer
        Dim aid As Integer
        '增加一个热键
        aid = GlobalAddAtom(KeyName)        '获取唯一标识符
        ' modKey goes straight to RegisterHotKey, so it must already use the MOD_ flag values
        ' rather than the Keys layout.
        If RegisterHotKey(hwnd, aid, modKey, vkCode) = 0 Then
            RegKeyFail = True
        End If
        HotKeyList.Add(aid)
        Return aid
    End Function

    Sub RemoveHotKey(ByVal orgKeyIdx As Integer)
        UnregisterHotKey(hwnd, HotKeyList(orgKeyIdx))
        GlobalDeleteAtom(HotKeyList(orgKeyIdx))
        HotKeyList.RemoveAt(orgKeyIdx)
    End Sub
    ''' <summary>
    ''' Reset all hotkeys
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FinalizeHotkeys()
        ' Unregisters and deletes every recorded atom but leaves HotKeyList itself unchanged.
        For Each aid As Integer In HotKeyList
            UnregisterHotKey(hwnd, aid)
            GlobalDeleteAtom(aid)
        Next

    End Sub

    Public Sub New(ByVal handle As Integer)
        hwnd = handle
    End Sub
End Class

Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports System.Diagnostics
Imports Microsoft.Win32
Imports System.Data
Imports System.Threading
Imports System.Security
Imports Peldatia.FrDataBase

''' <summary>
''' Shared helpers for the desktop program, with no instance state. They cover Win32 and IME interop
''' for finding, activating and closing windows and for synthesizing keystrokes; registry access in
''' the current-user and local-machine hives; gzip plus Base64 string packing; character and line
''' classification; and HTTP download and post. Licensing runs through getMachineCode, which derives
''' an 8-character code from a native DLL's output. GenerateSystemInfo then collects hardware
''' strings through WMI, joins them with the machine and license codes and DES-encrypts the result,
''' which GetREGKeyOnline posts for a serial that CheckREGKey later verifies. The one mutable shared
''' field, mainForm_IEServer, is written only by EnumChild while GetBrowserHandle enumerates child
''' windows.
''' </summary>
Public Class SystemCtrl
    Public Const KEYEVENTF_KEYUP = &H2
    Public Const VK_SHIFT = &H10
    Public Const VK_CONTROL = &H11
    Public Const VK_SCROLL = &H91
    Public Const VK_MENU = &H12
    Public Const VK_V = &H56
    Public Const VK_SELECT = &H29
    Public Const VK_INSERT = &H2D
    ''' <summary>
    ''' SendKey adds a digit's value to this numpad base, so the digit 7 becomes &amp;H67, the
    ''' numpad 7 key.
    ''' </summary>
    Private Const VK_NUMPAD0 = &H60
    ''' <summary>
    ''' IsSentence treats any line that does not start with a CJK character as a sentence once it is
    ''' longer than this, whatever its punctuation.
    ''' </summary>
    Private Const MIN_Sentence_LEN As Integer = 20
    ''' <summary>
    ''' FixIME tests the full-shape bit in the IME conversion mode, and sends the shape-toggle
    ''' hotkey when it is set.
    ''' </summary>
    Private Const IME_CMODE_FULLSHAPE As Integer = &H8
    Private Const IME_CHOTKEY_SHAPE_TOGGLE As Integer = &H11
    ''' <summary>
    ''' Sent to windows found by title, asking them to close as if the user had closed them.
    ''' </summary>
    Private Const WM_CLOSE = &H10

    Public Declare Function GetCursorPos Lib "user32" Alias "GetCursorPos" (ByRef lpPoint As Point) As Integer
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As _
        StringBuilder, ByVal nSize As Integer) As Integer

    ' LPStr: Mono cannot pass Nothing as a Declare's default by-reference string.
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr

    Public Declare Function ShowWindow Lib "user32" Alias "ShowWindow" (ByVal hWnd As Integer, ByVal nCmdShow As _
        Integer) As Integer
    Declare Function SetActiveWindow Lib "user32" Alias "SetActiveWindow" (ByVal hwnd As IntPtr) As Integer
    Declare Function SetForegroundWindow Lib "user32" Alias "SetForegroundWindow" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' Each call synthesizes one key transition: dwFlags 0 presses the key and KEYEVENTF_KEYUP
    ''' releases it, so a full keystroke takes two calls.
    ''' </summary>
    Declare Sub keybd_event Lib "user32" Alias "keybd_event" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal _
        dwFlags As Integer, ByVal dwExtraInfo As Integer)

    ''' <summary>
    ''' The Auto overload takes a String buffer and is the one GetWindowClass calls. EnumChild
    ''' passes a StringBuilder, so overload resolution picks the ANSI declaration further down.
    ''' </summary>
    Private Declare Auto Function GetClassName Lib "user32" (ByVal hwnd As Integer, ByVal lpClassName As String, ByVal nMaxCount As _
        Integer) As Integer

    Public Declare Function ReleaseCapture Lib "user32" Alias "ReleaseCapture" () As Integer

    ''' <summary>
    ''' SendMessage is synchronous: it returns only after the target window's procedure has handled
    ''' the message.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As _
        Integer, ByVal wParam As Integer, ByVal IParam As Integer) As Integer
    Public Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As _
        Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" Alias "GetForegroundWindow" () As Integer

    ''' <summary>
    ''' With map type 0 this turns a virtual-key code into a scan code, which SendKey passes as
    ''' keybd_event's bScan.
    ''' </summary>
    Public Declare Function MapVirtualKey Lib "user32" Alias "MapVirtualKeyA" (ByVal wCode As Integer, ByVal wMapType As Integer) As Byte

    Private Declare Function SetProcessWorkingSetSize Lib "kernel32" (ByVal hProcess As IntPtr, _
        ByVal dwMinimumWorkingSetSize As Integer, ByVal dwMaximumWorkingSetSize As Integer) As Integer

    ''' <summary>
    ''' The full collection comes first and is followed by waiting for finalizers, so unmanaged
    ''' resources held by dead objects are released before the working set is trimmed. Trimming only
    ''' pages memory out, so pages the process touches again come back.
    ''' </summary>
    Public Shared Sub OptmizeMemory()
        GC.Collect(GC.MaxGeneration)
        GC.WaitForPendingFinalizers()
        Dim mainHandle As IntPtr
        mainHandle = Process.GetCurrentProcess.Handle()
        ' 参数（-1,-1）释放最小的内存
        SystemCtrl.SetProcessWorkingSetSize(mainHandle, -1, -1)
    End Sub

    ''' <summary>
    ''' GetD and GetDN bind the same entry point name in two different native DLLs. Each is handed a
    ''' 1024-character buffer of null characters, which the machine-code functions then hash.
    ''' </summary>
    Private Declare Function GetD Lib "caret.dll" (ByVal lpszSN As String) As Integer
    Private Declare Function GetDN Lib "caretn.dll" Alias "GetD" (ByVal lpszSN As String) As Integer
    Private Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hWnd As Integer, ByVal _
        lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer

    ''' <summary>
    ''' Callback shapes for window enumeration; a callback that returns True keeps the enumeration
    ''' going.
    ''' </summary>
    Public Delegate Function EnumChildWindProc(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean
    Public Delegate Function EnumWindProc(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean

    ''' <summary>
    ''' EnumChildWindows returns only after every callback has run, so a delegate created inline
    ''' with AddressOf stays alive for the whole enumeration.
    ''' </summary>
    Public Declare Function EnumChildWindows Lib "user32" Alias "EnumChildWindows" (ByVal hWnd As IntPtr, _
        ByVal lpEnumFunc As EnumWindProc, ByRef lParam As IntPtr) As Integer

    Private Declare Function ImmGetContext Lib "imm32.dll" (ByVal hwnd As Integer) As Integer
    Private Declare Function ImmGetOpenStatus Lib "imm32.dll" (ByVal himc As Integer) As Boolean
    Private Declare Function ImmGetConversionStatus Lib "imm32.dll" (ByVal himc As Integer, ByRef lpdw As Integer, ByRef lpdw2 As Integer) As Boolean
    Private Declare Function ImmSimulateHotKey Lib "imm32.dll" (ByVal hwnd As Integer, ByVal dw As Integer) As Integer

    ''' <summary>
    ''' UTF-8 bytes are gzip-compressed and then Base64-encoded. Even an empty input produces a
    ''' non-empty gzip header, so a returned empty string can only mean an exception occurred.
    ''' </summary>
    Public Shared Function compressData(ByVal strInput As String) As String
        Try
            Dim buffer() As Byte
            buffer = Encoding.UTF8.GetBytes(strInput)

            Dim mStream As New MemoryStream
            Dim gzs As New Compression.GZipStream(mStream, IO.Compression.CompressionMode.Compress, False)
            gzs.Write(buffer, 0, buffer.Length)
            ' Closing the gzip stream writes its final block and trailer; calling ToArray before
            ' this would return truncated data. MemoryStream.ToArray still works after the stream
            ' is closed.
            gzs.Close()

            Return Convert.ToBase64String(mStream.ToArray)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reverses compressData: Base64 text goes back to bytes, then through gzip decompression to
    ''' UTF-8 text. Invalid Base64 or data that is not gzip makes the function return an empty
    ''' string.
    ''' </summary>
    Public Shared Function deCompressData(ByVal strInput As String) As String
        Try
            Dim buffer() As Byte
            buffer = Convert.FromBase64String(strInput)

            Dim mStream As New MemoryStream
            mStream.Write(buffer, 0, buffer.Length)
            ' Write leaves the position at the end of the stream; without rewinding, the
            ' decompressor would read no bytes at all.
            mStream.Position = 0

            Dim gzs As New Compression.GZipStream(mStream, IO.Compression.CompressionMode.Decompress, False)
            Dim sr As New StreamReader(gzs, Encoding.UTF8)

            Return sr.ReadToEnd
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' CreateSubKey opens the path under HKEY_CURRENT_USER and creates any missing keys along it
    ''' before the value is written.
    ''' </summary>
    Public Shared Sub RegWriteData_User(ByVal KeyPos As String, ByVal KeyName As String, ByVal KeyValue As Object)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPos)
            key.SetValue(KeyName, KeyValue)
        End Using
    End Sub
    ''' <summary>
    ''' Even a read uses CreateSubKey, so reading a path that does not exist yet creates it empty.
    ''' GetValue returns defaultValue when the name is missing, so the first call with
    ''' ("...\Customer Info", "TimesLeft3", "50") returns "50".
    ''' </summary>
    Public Shared Function RegReadData_User(ByVal keypos As String, ByVal KeyName As String, ByVal defaultValue As Object) As Object
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(keypos)
            If (key Is Nothing) Then
                Return defaultValue
            Else
                Return key.GetValue(KeyName, defaultValue)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Removes one named value inside keypos, creating the key path first if it is missing.
    ''' </summary>
    Public Shared Sub RegDeleteKey_User(ByVal keypos As String, ByVal KeyName As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(keypos)
            ' A value that is not there is already deleted.
            key.DeleteValue(KeyName, False)
        End Using
    End Sub

    ''' <summary>
    ''' Creating or writing keys under HKEY_LOCAL_MACHINE normally needs administrator rights.
    ''' Without them, CreateSubKey throws UnauthorizedAccessException, and this method does not
    ''' catch it.
    ''' </summary>
    Public Shared Sub RegWriteData_Machine(ByVal KeyPos As String, ByVal KeyName As String, ByVal KeyValue As Object)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyPos)
            key.SetValue(KeyName, KeyValue)
        End Using
    End Sub
    ''' <summary>
    ''' OpenSubKey opens the key read-only and never creates it. A missing key and denied access
    ''' both produce defaultValue, while any other exception reaches the caller.
    ''' </summary>
    Public Shared Function RegReadData_Machine(ByVal keypos As String, ByVal KeyName As String, ByVal defaultValue As Object) As Object
        Dim key As RegistryKey
        Try
            key = Registry.LocalMachine.OpenSubKey(keypos)
        Catch ex As System.UnauthorizedAccessException
            key = Nothing
        End Try

        If (key Is Nothing) Then
            Return defaultValue
        Else
            Using key
                Return key.GetValue(KeyName, defaultValue)
            End Using
        End If
    End Function

    ''' <summary>
    ''' Builds a query from a fixed product ID, the loader version, the program version and the
    ''' local registration code, then downloads the reply as UTF-8 text. Network errors are not
    ''' caught and reach the caller.
    ''' </summary>
    Public Shared Function GetExtDicList() As String
        Dim wc As Net.WebClient = New Net.WebClient
        wc.Encoding = System.Text.Encoding.UTF8
        Const ProductID As Integer = 31
        Const DicLoaderVersion As Integer = 10
        Dim PacketURL As String = "http://services.evviria.com/ExtraDicService.aspx?cmd=GetList&ProductID=" _
                                 + ProductID.ToString + "&platform=@PC@&DicLoaderVersion=" + DicLoaderVersion.ToString + "&ProgramVersion=" + Application.ProductVersion _
                                 + "&SerailCode=" + SystemCtrl.GetLocalRegCode()
        Dim data As String = wc.DownloadString(PacketURL)

        Return data
    End Function
    ''' <summary>
    ''' A missing key or value gives defaultValue, but any exception returns the Integer -1 instead.
    ''' Callers therefore have to handle both kinds of fallback.
    ''' </summary>
    Public Shared Function RegReadDataOld(ByVal KeyName As String, ByVal defaultValue As Object) As Object
        Dim key As RegistryKey
        Try
            ' Opened, not created: a user without rights to the machine hive can still read it.
            key = Registry.LocalMachine.OpenSubKey("Software\Francophonie\Eshelper")
            If key Is Nothing Then Return defaultValue
            Using key
                Return key.GetValue(KeyName, defaultValue)
            End Using
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns False at the first character whose Asc code lies outside 0–200, unless that
    ''' character is in the listed accented-letter and apostrophe set. An empty string passes
    ''' because the loop never runs. Asc depends on the system ANSI code page, so the same text can
    ''' pass on one system and fail on another.
    ''' </summary>
    Public Shared Function IsValueLine(ByVal l As String) As Boolean
        Dim i As Integer
        For i = 0 To l.Length - 1
            Dim c As Integer = Asc(l.Chars(i))
            If (Not ((c >= 0 AndAlso c <= 200) OrElse ("ùçœæàâïéèêëîôöüûäß'’".Contains(l(i))))) Then
                Debug.WriteLine("not a line:" + l.ToString())
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Lowercasing first lets A–Z fall into the 97–122 range; 'É' becomes 'é', which is in the
    ''' list, so it counts as WESTEN_CHAR. Asc returns a negative value only for double-byte
    ''' characters under a DBCS code page, so CHINESE_CHAR occurs only on such systems. '5' (code
    ''' 53) falls through to OTHER.
    ''' </summary>
    Public Shared Function CheckCharType(ByVal c As Char) As DBEnums.CHAR_TYPE
        c = Char.ToLower(c)
        Dim code As Integer = Asc(c)
        If ((code >= 97 AndAlso code <= 122) OrElse ("ñçœæàâáïéèêëîíôóöúüûùäß".Contains(c))) Then
            Return DBEnums.CHAR_TYPE.WESTEN_CHAR
        ElseIf (c = "'"c OrElse c = "’" OrElse c = "-") Then
            Return DBEnums.CHAR_TYPE.GUILLEMET
        ElseIf (code < 0) Then
            Return DBEnums.CHAR_TYPE.CHINESE_CHAR
        ElseIf (code = 32) Then
            Return DBEnums.CHAR_TYPE.SPACE
        End If
        Return DBEnums.CHAR_TYPE.OTHER
    End Function
    Public Shared Function IsSentence(ByVal line As String) As Boolean
        Try
            ' In VB an empty string compares equal to Nothing, so "" returns here and never
            ' reaches Chars(0), which would throw.
            If (line = Nothing) Then
                Return False
            End If
            Dim c1 As DBEnums.CHAR_TYPE
            ' Only the first character decides which rule applies. A line starting with a CJK
            ' character counts as a sentence once it has more than 4 characters. Any other line
            ' needs more than 20 characters, or a space together with '.' or ','. So "Hola, amigo"
            ' returns True and "casa" returns False.
            c1 = CheckCharType(line.Chars(0))
            If (c1 = DBEnums.CHAR_TYPE.CHINESE_CHAR) Then
                If (line.Length > 4) Then
                    Return True
                End If
            Else
                If ((line.Length > MIN_Sentence_LEN) OrElse (line.Contains(" ") AndAlso (line.Contains(".") OrElse line.Contains(",")))) Then
                    Return True
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True only when pos is inside the string and the character there classifies as CHINESE_CHAR.
    ''' </summary>
    Public Shared Function isChineseLine(ByRef s As String, ByVal pos As Integer) As Boolean
        If (s.Length > pos) Then
            Dim charType As Integer
            charType = CheckCharType(s(pos))
            If (charType = DBEnums.CHAR_TYPE.CHINESE_CHAR) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Samples at most three positions: index 1, the last index and CInt(Length / 2). Index 0 is
    ''' never looked at. CInt rounds halves to even, so length 5 samples index 2 and length 7
    ''' samples index 4. For "ab中" the samples are 'b' and '中', which gives one western and one CJK;
    ''' western does not outnumber CJK, so the result is True. An empty string, and strings whose
    ''' samples are all spaces or punctuation, also return True.
    ''' </summary>
    Public Shared Function isChineseLine(ByRef s As String) As Boolean
        Dim chineseC As Integer = 0
        Dim otherC As Integer = 0
        Dim wingC As Integer = 0
        Dim i As Integer = 0

        For i = 0 To s.Length - 1
            ' When positions coincide, as index 1 does with the last and middle indexes for length
            ' 2, the character is still counted once, because each loop index is tested only once.
            If (i = 1 OrElse i = s.Length - 1 OrElse i = CInt(s.Length / 2)) Then
                Dim charType As Integer
                charType = CheckCharType(s(i))
                If (charType = DBEnums.CHAR_TYPE.CHINESE_CHAR) Then
                    chineseC = chineseC + 1
                Else
                    If (charType = DBEnums.CHAR_TYPE.WESTEN_CHAR) Then
                        otherC = otherC + 1
                    Else
                        wingC = wingC + 1
                    End If
                End If
            End If
        Next
        If (otherC = 0 AndAlso chineseC > 0) Then
            Return True
        ElseIf (otherC > chineseC) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' StrConv converts in place through ByRef, using the Traditional Chinese (Taiwan) locale ID
    ''' here and the Simplified Chinese (PRC) locale ID in GetGB.
    ''' </summary>
    Public Shared Sub GetBig5(ByRef s As String)
        s = StrConv(s, VbStrConv.TraditionalChinese, &H404)
    End Sub
    Public Shared Sub GetGB(ByRef s As String)
        s = StrConv(s, VbStrConv.SimplifiedChinese, &H804)
    End Sub

    ''' <summary>
    ''' Types one character into the foreground window with the Windows Alt+numpad method: Alt is
    ''' held, three numpad digits are tapped and Alt is released. Focus is set before the length
    ''' check runs, so even a rejected code moves focus. The method returns False only when altcode
    ''' is not exactly 3 characters long.
    ''' </summary>
    Public Shared Function SendKey(ByVal altcode As String, ByVal bWait As Boolean) As Boolean
        Dim handle As IntPtr
        ' The window that has the focus is the one that takes the keys.
        handle = New IntPtr(GetForegroundWindow())
        SetActiveWindow(handle)

        If (altcode.Length <> 3) Then
            Return False
        End If
        Dim t() As Char
        t = altcode.ToCharArray
        Dim result1 As Byte
        ' Val of a non-digit character is 0, so it becomes numpad 0. "233" maps to the keys &H62,
        ' &H63 and &H63.
        result1 = VK_NUMPAD0 + Val(t(0))
        Dim result2 As Byte
        result2 = VK_NUMPAD0 + Val(t(1))
        Dim result3 As Byte
        result3 = VK_NUMPAD0 + Val(t(2))

        keybd_event(VK_MENU, MapVirtualKey(VK_MENU, 0), 0, 0)

        keybd_event(result1, MapVirtualKey(result1, 0), 0, 0)
        keybd_event(result1, MapVirtualKey(result1, 0), KEYEVENTF_KEYUP, 0)
        keybd_event(result2, MapVirtualKey(result2, 0), 0, 0)
        keybd_event(result2, MapVirtualKey(result2, 0), KEYEVENTF_KEYUP, 0)
        keybd_event(result3, MapVirtualKey(result3, 0), 0, 0)
        keybd_event(result3, MapVirtualKey(result3, 0), KEYEVENTF_KEYUP, 0)

        ' Releasing Alt after the last digit is what makes Windows insert the character; if Alt
        ' were released earlier, the digits would arrive as plain numpad keys.
        keybd_event(VK_MENU, MapVirtualKey(VK_MENU, 0), KEYEVENTF_KEYUP, 0)
        Return True
    End Function
    ''' <summary>
    ''' Simulates Ctrl+V into whichever window has focus: Ctrl goes down, V is tapped, Ctrl comes
    ''' up, with scan code 0 throughout.
    ''' </summary>
    Public Shared Sub SendPasteKey()

        keybd_event(VK_CONTROL, 0, 0, 0)
        keybd_event(VK_V, 0, 0, 0)
        keybd_event(VK_V, 0, KEYEVENTF_KEYUP, 0)

        keybd_event(VK_CONTROL, 0, KEYEVENTF_KEYUP, 0)
    End Sub

    Public Shared Sub ShowHelp()
        Try
            SystemCtrl.ShellStart("help.chm")
        Catch ex As Exception
            MsgBox("找不到帮助文件。", MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub showRegHelp(ByVal handle As Integer)
        SystemCtrl.ShellStart("http://www.selvafen.com/Eshelper/Purchase.aspx")
    End Sub

    Public Shared Sub showBuyCDHelp(ByVal handle As Integer)
        MsgBox("暂时不提供该服务")
    End Sub

    ''' <summary>
    ''' An ms-its URL points straight at one topic inside help.chm in the executing assembly's
    ''' folder, so the help viewer opens that page whatever the current directory is.
    ''' </summary>
    Public Shared Sub showSupport(ByVal handle As Integer)
        Dim path As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        path = "ms-its:" + System.IO.Path.GetDirectoryName(path) + "\help.chm::/support.htm"
        SystemCtrl.ShellStart(path)
    End Sub

    ''' <summary>
    ''' Set by EnumChild to the handle of a child window whose class is "Internet Explorer_Server".
    ''' It stays 0 until a match is found and is never reset, so with several matches the last one
    ''' enumerated wins.
    ''' </summary>
    Public Shared mainForm_IEServer As Integer = 0
    Public Shared Sub GoHomePage()
        SystemCtrl.ShellStart("http://es.quavefen.net/")
    End Sub

    ''' <summary>
    ''' The word is written to the registry before the program is started or signalled. Message 1025
    ''' carries 0 for both parameters, so in this method the word travels only through the registry
    ''' value. Because SendMessage blocks, the value is already in place while the receiver handles
    ''' the message.
    ''' </summary>
    Public Shared Sub SearchInPeldatia(ByVal word As String)
        Dim peldatiaHandle As Integer = FindWindow(Nothing, "Peldatia.MouseCap")
        SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Miscellaneous", "rev_request", word)
        If (peldatiaHandle = 0) Then
            SystemCtrl.ShellStart(Path.Combine(FrDBConstants.ApplicationPath, "Eshelper.Main.exe"))
        Else
            SendMessage(peldatiaHandle, 1025, 0, 0) '1025 is NAV_SEARCH,so sendmsg is to start search
        End If
    End Sub
    ''' <summary>
    ''' Starts a file, document or URL through ProcessStartInfo, with the application folder as
    ''' working directory. Every exception is swallowed, so callers never learn that the launch
    ''' failed.
    ''' </summary>
    Public Shared Sub ShellStart(ByVal d As String)
        Try
            Dim i As ProcessStartInfo = New ProcessStartInfo(d)
            i.WorkingDirectory = FrDBConstants.ApplicationPath
            Process.Start(i)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finds the target window by its exact title and sends it msg with both parameters 0; if no
    ''' such window exists, nothing happens.
    ''' </summary>
    Public Shared Sub SendMsgToMotherForm(ByVal msg As Integer)
        Dim peldatiaHandle As Integer = FindWindow(Nothing, "Peldatia.MouseCap")
        If (peldatiaHandle <> 0) Then
            SendMessage(peldatiaHandle, msg, 0, 0)
        End If
    End Sub


    ''' <summary>
    ''' Returns the stored SerialCode. When none is stored, it returns the localized no-registration
    ''' text followed by the TimesLeft3 value, or "50" when that is unset too. Both reads create the
    ''' Customer Info key if it is missing.
    ''' </summary>
    Public Shared Function GetLocalRegCode() As String
        Dim stringWrongReg As String = FrResource.GetText("FrmAbout.NoReg") + RegReadData_User("Software\Francophonie\Eshelper\Customer Info", "TimesLeft3", "50").ToString
        Dim sc As String
        sc = RegReadData_User("Software\Francophonie\Eshelper\Customer Info", "SerialCode", stringWrongReg)
        Return sc
    End Function


    Public Shared Function DecodeUrl(ByVal u As String) As String
        Return System.Web.HttpUtility.UrlDecode(u)
    End Function

    ''' <summary>
    ''' Blocks until the whole response body has been copied into memory. Any failure returns
    ''' Nothing: a bad host, an HTTP error status (GetResponse throws for these) or a non-HTTP URL
    ''' whose request cannot be converted to HttpWebRequest.
    ''' </summary>
    Public Shared Function DownloadWebDataSync(ByVal url As String) As Byte()
        Try
            Dim request As Net.HttpWebRequest = Net.WebRequest.Create(url)
            Dim response As Net.WebResponse = request.GetResponse
            Dim responseStream As Stream = response.GetResponseStream
            Dim ms As New MemoryStream
            responseStream.CopyTo(ms)
            ' Closing the response frees its connection; the client keeps only two per server.
            response.Close()
            Dim buffer() As Byte = ms.ToArray

            Return buffer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Delegate Sub DownloadWebDataSyncDelegate(ByVal url As String)

    ''' <summary>
    ''' Joins the product ID, program version, current time, message, email and machine code plus
    ''' stored serial, separated by '※'. The joined text is UTF-7 encoded, Base64'd behind a fixed
    ''' prefix and URL-encoded as the form field msg. Only a PostDataToServer result of "error"
    ''' gives False; any other reply counts as success.
    ''' </summary>
    Public Shared Function SendWebReport(ByVal _ErrorMessage As String, ByVal _Email As String) As Boolean
        Const ProductID As Integer = 31
        Dim sendStr As String
        Dim tmpStr As String
        Dim dt, SerialCode As String

        dt = Now.ToString
        SerialCode = getMachineCode() + "--" + CStr(SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Customer Info", "Serialcode", ""))

        tmpStr = ProductID.ToString + "※" + Application.ProductVersion + "※" + dt + "※" + _
                    _ErrorMessage + "※" + _Email + "※" + SerialCode

        sendStr = "jfJhjOMhUh" + Convert.ToBase64String(Encoding.UTF7.GetBytes(tmpStr))

        sendStr = "msg=" + System.Web.HttpUtility.UrlEncode(sendStr)

        'post
        If PostDataToServer(sendStr, "http://www.selvafen.com/product/error_report.aspx") = "error" Then
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Sends postData as a UTF-8, form-urlencoded POST and returns the response body. On any
    ''' exception it returns the string "error", which callers cannot tell apart from a server reply
    ''' that is literally "error".
    ''' </summary>
    Public Shared Function PostDataToServer(ByVal postData As String, ByVal Url As String) As String
        '//http client connect
        Try
            Dim httpState As Net.HttpWebRequest = Net.WebRequest.Create(Url)
            httpState.Method = "POST"
            Dim buf() As Byte
            buf = System.Text.Encoding.UTF8.GetBytes(postData)

            httpState.Credentials = New System.Net.NetworkCredential
            httpState.ContentType = "application/x-www-form-urlencoded"
            ' HttpWebRequest needs ContentLength set before GetRequestStream is called; setting it
            ' after the stream is open throws.
            httpState.ContentLength = buf.Length
            ' Only bodies larger than 2,048,000 bytes get a longer timeout, 1 ms for every 10
            ' bytes, so a 3,000,000-byte body gets 300,000 ms (5 minutes). Smaller bodies keep the
            ' default timeout.
            If (buf.Length > 2048000) Then
                httpState.Timeout = buf.Length / 10
            End If

            Dim sendStream As Stream = httpState.GetRequestStream
            sendStream.Write(buf, 0, buf.Length)
            sendStream.Close()

            Dim serverResponse As Net.WebResponse = httpState.GetResponse
            Dim rData As String
            Dim readStream As Stream = serverResponse.GetResponseStream
            Dim readStreamReader As New StreamReader(readStream)
            rData = readStreamReader.ReadToEnd
            serverResponse.Close()
            Return rData
        Catch ex As Exception
            Return "error"
        End Try
    End Function

    Public Shared Sub CloseMainForm()
        ' FindWindow needs the title to match exactly, trailing spaces included.
        Dim handle As Integer = FindWindow(Nothing, "西班牙语助手  ")
        SendMessage(handle, WM_CLOSE, 0, 0)
    End Sub
    ''' <summary>
    ''' When a window with this class and title exists, it is brought forward, the splash window is
    ''' closed and the window's handle is returned; otherwise the result is -1.
    ''' </summary>
    Public Shared Function CheckRunOnce(ByVal AppClassName As String, ByVal AppName As String) As Integer
        Dim mainHandle As Integer
        mainHandle = FindWindow(AppClassName, AppName)
        If (mainHandle <> 0) Then
            SystemCtrl.ActiveWindow(mainHandle)
            SystemCtrl.CloseSplash()
            Return mainHandle
        Else
            Return -1
        End If
    End Function
    Public Shared Sub CloseSplash()
        Dim handle As Integer = FindWindow("Peldatia_Splash", "")
        If (handle <> 0) Then
            SendMessage(handle, WM_CLOSE, 0, 0)
        End If
    End Sub
    ''' <summary>
    ''' The buffer holds 255 characters, but nMaxCount is 40, and that count includes the
    ''' terminating null. Class names are therefore cut to 39 characters, and a failed call returns
    ''' 0, which yields an empty string.
    ''' </summary>
    Public Shared Function GetWindowClass(ByVal hwnd As Integer) As String
        Dim s As String = New String(" "c, 255)
        Dim len As Integer
        len = GetClassName(hwnd, s, 40)
        s = s.Substring(0, len)
        Return s
    End Function
    ''' <summary>
    ''' The window is first brought to the foreground, then shown in its current state without
    ''' activation (8, SW_SHOWNA) and finally restored if it was minimized (9, SW_RESTORE).
    ''' </summary>
    Public Shared Sub ActiveWindow(ByVal hwnd As Integer)
        SystemCtrl.SetForegroundWindow(hwnd)
        SystemCtrl.ShowWindow(hwnd, 8)
        SystemCtrl.ShowWindow(hwnd, 9)
    End Sub
    ''' <summary>
    ''' Returns the creation time of one fixed file under the Windows directory's assembly\GAC_MSIL
    ''' folder. If the file is missing, no Return statement runs and the function yields Date's
    ''' default value.
    ''' </summary>
    Public Shared Function GetInstallDate() As Date
        Dim s As New StringBuilder(1024)
        GetWindowsDirectory(s, 1024)
        Dim cerPath As String = s.ToString + "\assembly\GAC_MSIL\System.pdb"

        If (File.Exists(cerPath)) Then
            Dim fi As FileInfo = New FileInfo(cerPath)
            Return fi.CreationTime
        End If
    End Function

    ''' <summary>
    ''' Returns False unless the native DLL beside the application exists and the Base64 of its
    ''' SHA-1 hash equals a fixed digest. Any error while reading the file also gives False. Only
    ''' after these checks does KeyGen.VerifyRegCode decide the result.
    ''' </summary>
    Public Shared Function CheckREGKey(ByVal MachineCode As String, ByVal SerialCode As String) As Boolean
        Dim tmpPath As String
        tmpPath = FrDBConstants.ApplicationPath + "\Caretn.dll"

        If (Not (File.Exists(tmpPath))) Then
            Return False
        End If

        Dim sha As Security.Cryptography.SHA1CryptoServiceProvider = New Security.Cryptography.SHA1CryptoServiceProvider()
        Try
            Dim f As FileStream = New FileStream(tmpPath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)

            Dim hashValueString As String
            hashValueString = Convert.ToBase64String(sha.ComputeHash(f))

            If (hashValueString <> "1zR1qaleDY3Z3Puj/wWSCSDaR6Q=") Then
                Return False
            End If
            f.Close()
        Catch
            Return False

        End Try

        Dim kg As KeyGen = New KeyGen()

        Return kg.VerifyRegCode(MachineCode, SerialCode)
    End Function

    ''' <summary>
    ''' The null-filled buffer goes through GetDN and is then hashed; the absolute value plus a
    ''' fixed offset is prefixed with "H" and cut to 8 characters. For a hash of 123456789:
    ''' 123456789 + 15834824 = 139291613, giving "H139291613", which is cut to "H1392916". Any
    ''' exception, including a missing DLL, returns the fixed fallback code below.
    ''' </summary>
    Public Shared Function getMachineCode() As String

        Try
            Dim lpszSN As String = New String(Chr(0), 1024)
            GetDN(lpszSN)
            Dim SSN As String


            Dim HH As Long
            HH = Math.Abs(HKey.GetHashCode(lpszSN))
            HH = HH + 15834824
            SSN = "H" + HH.ToString
            ' The offset keeps HH at 8 or more digits whenever the hash is non-negative, so the
            ' "H"-prefixed string is always long enough for Substring(0, 8).
            SSN = SSN.Substring(0, 8)
            Return SSN
        Catch
        End Try


        Return "11243636"
    End Function
    ''' <summary>
    ''' Repeats getMachineCode's derivation with GetD and String.GetHashCode, for up to 11 attempts
    ''' (0 To 10), and returns the first code that differs from MachineCode. If every attempt
    ''' matches, or anything throws (Math.Abs of Integer.MinValue included), it returns MachineCode
    ''' unchanged.
    ''' </summary>
    Public Shared Function getDiffMachineCode(ByVal MachineCode As String) As String
        Try
            For t As Integer = 0 To 10
                Dim lpszSN As String = New String(Chr(0), 1024)
                GetD(lpszSN)
                Dim HH As Long
                Dim SSN As String
                HH = Math.Abs(lpszSN.GetHashCode())
                HH = HH + 15834824
                SSN = "H" + HH.ToString
                Dim s As String
                s = SSN.Substring(0, 8)
                If (MachineCode <> s) Then
                    Return s

                End If
            Next
        Catch
        End Try
        Return MachineCode
    End Function

    Public Shared Function GenerateSystemInfo(ByVal LincenseCode As String) As String
        Dim sb As System.Text.StringBuilder
        sb = New System.Text.StringBuilder

        Try
            sb.Append("@PCS")
            Dim search As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("Select Name FROM Win32_Processor")
            Dim queryCollection As System.Management.ManagementObjectCollection = search.Get()

            For Each m As System.Management.ManagementObject In queryCollection
                sb.Append(m("Name").ToString)

                Exit For


            Next
        Catch
        Finally
            sb.Append("¿"c)
        End Try
        Try
            sb.Append("@BOS")
            Dim search As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("Select SerialNumber,Name FROM Win32_BIOS")
            Dim queryCollection As System.Management.ManagementObjectCollection = search.Get()

            For Each m As System.Management.ManagementObject In queryCollection
                sb.Append(m("SerialNumber").ToString)
                sb.Append("@")
                sb.Append(m("Name").ToString)

                Exit For

            Next

        Catch
        Finally
            sb.Append("¿"c)
        End Try
        Try
            sb.Append("@VDO")
            Dim search As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("Select VideoProcessor FROM Win32_VideoController")
            Dim queryCollection As System.Management.ManagementObjectCollection = search.Get()

            For Each m As System.Management.ManagementObject In queryCollection
                sb.Append(m("VideoProcessor").ToString)

                Exit For

            Next

        Catch
        Finally
            sb.Append("¿"c)
        End Try
        Try
            sb.Append("@HDD")
            Dim search As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("Select PNPDeviceID FROM Win32_DiskDrive")
            Dim queryCollection As System.Management.ManagementObjectCollection = search.Get()

            For Each m As System.Management.ManagementObject In queryCollection
                sb.Append(m("PNPDeviceID").ToString)

                Exit For


            Next

        Catch
        Finally
            sb.Append("¿"c)
        End Try
        Try
            sb.Append("@MAC")
            Dim adapters As Net.NetworkInformation.NetworkInterface()
            Dim myAdapterProperties As Net.NetworkInformation.IPInterfaceProperties
            adapters = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            Dim adapter As Net.NetworkInformation.NetworkInterface
            For Each adapter In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                myAdapterProperties = adapter.GetIPProperties

                If (adapter.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Ethernet) Then
                    sb.Append(adapter.GetPhysicalAddress.ToString + "@")
                End If
            Next
        Catch
        Finally
            ' Drops the last character, which after at least one Ethernet address is the '@'
            ' following it, before closing the MAC section.
            sb.Remove(sb.Length - 1, 1)
            sb.Append("¿"c)
        End Try

        Dim encKey As String
        encKey = SystemCtrl.getMachineCode

        Return EncryptDes(encKey + "@" + LincenseCode + "@" + sb.ToString)


    End Function
    ''' <summary>
    ''' The code is lowercased, its first character skipped, the next 21 characters taken and
    ''' hyphens removed, and the rest Base32-decoded. At 5 bits per character, 18 characters give 90
    ''' bits, enough for the 11 bytes indexed here. Codes shorter than 22 characters or too short
    ''' after decoding throw, and the Catch turns that into False.
    ''' </summary>
    Public Shared Function ValidLicenseCode(ByVal LicenseCode As String) As Boolean
        Dim sha As Security.Cryptography.SHA1CryptoServiceProvider
        If (LicenseCode = Nothing) Then
            Return False
        End If
        Try

            sha = New Security.Cryptography.SHA1CryptoServiceProvider()
            Dim licenseReal As String
            licenseReal = LicenseCode.ToLower.Substring(1, 21).Replace("-", Nothing)
            Dim remoteCode As Byte() = Base32.Decode(licenseReal)
            Dim fakeData(7) As Byte
            Array.Copy(remoteCode, fakeData, 8)

            Dim result() As Byte
            result = sha.ComputeHash(fakeData)
            ' The double negative means True only when all three hash bytes match: SHA-1 bytes 1,
            ' 11 and 18 of the first 8 decoded bytes must equal decoded bytes 8, 9 and 10.
            If (Not (result(1) <> remoteCode(8) OrElse result(11) <> remoteCode(9) OrElse result(18) <> remoteCode(10))) Then
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DES needs an 8-byte key, and the same bytes serve as the IV; CBC mode and PKCS7 padding are
    ''' the provider's defaults. On any exception the input comes back unencrypted, so callers
    ''' cannot tell the two outcomes apart.
    ''' </summary>
    Private Shared Function EncryptDes(ByVal encStr As String) As String
        Try

            Using des As New System.Security.Cryptography.DESCryptoServiceProvider

                Using ms As New IO.MemoryStream
                    Dim KEY_64() As Byte = System.Text.Encoding.UTF8.GetBytes("CHANGEME")

                    Dim IV_64() As Byte = KEY_64
                    des.CreateEncryptor(KEY_64, IV_64)

                    Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(KEY_64, IV_64), System.Security.Cryptography.CryptoStreamMode.Write)
                    Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(encStr)
                    cs.Write(data, 0, data.Length)
                    ' FlushFinalBlock writes the padded last block into ms; the Base64 has to be
                    ' taken after this call, or the output would lose its final block.
                    cs.FlushFinalBlock()
                    Dim ret As String = Convert.ToBase64String(ms.ToArray)

                    cs.Close()

                    Return ret
                End Using
            End Using
        Catch
            Return encStr
        End Try
    End Function

    ''' <summary>
    ''' Uses the stored LicenseCode when none is passed, and returns Nothing when neither exists.
    ''' The encrypted system info is posted as text/xml, and the whole response body is returned as
    ''' the serial code. A WebException shows a message containing the machine code and any other
    ''' error shows a generic one; both messages are suppressed when Silent is set, and both paths
    ''' return Nothing.
    ''' </summary>
    Public Shared Function GetREGKeyOnline(ByVal LicenseCode As String, ByVal Silent As Boolean) As String
        If (LicenseCode = Nothing) Then
            LicenseCode = CStr(RegReadData_User("Software\Francophonie\Eshelper\Customer Info", "LicenseCode", Nothing))
        End If
        If (LicenseCode = Nothing) Then
            Return Nothing
        End If
        Dim d As String
        d = GenerateSystemInfo(LicenseCode)
        Dim cfg As Configuration
        Try
            Configuration.LoadConfiguration(cfg)

            If (cfg.NET_Proxy_UserName <> Nothing) Then
                Dim myProxyCredential As System.Net.NetworkCredential
                myProxyCredential = New System.Net.NetworkCredential(cfg.NET_Proxy_UserName, cfg.NET_Proxy_Password)
                ' The credentials go onto the process-wide DefaultWebProxy, so every later web
                ' request in the process uses them as well.
                System.Net.WebRequest.DefaultWebProxy.Credentials = myProxyCredential
            End If
            cfg = Nothing

            Dim request As Net.WebRequest = Net.WebRequest.Create("http://www.selvafen.com/activate/ActivateProduct.aspx")
            request.Method = "POST"
            request.ContentType = "text/xml"
            Dim sw As IO.StreamWriter = New IO.StreamWriter(request.GetRequestStream)
            sw.Write(d)
            sw.Close()
            Dim response As Net.WebResponse = request.GetResponse()
            Dim responseStream As IO.Stream = response.GetResponseStream()
            Dim responseReader As IO.StreamReader = New IO.StreamReader(responseStream)
            Dim serialCode As String
            serialCode = responseReader.ReadToEnd
            response.Close()
            Return serialCode
        Catch webex As Net.WebException
            If (Not (Silent)) Then
                MsgBox(FrResource.GetText("reg11").Replace("@MachineCode", getMachineCode()), MsgBoxStyle.Critical, "西班牙语助手  ")
            End If

        Catch ex As Exception
            If (Not (Silent)) Then
                MsgBox(FrResource.GetText("reg6"), MsgBoxStyle.Exclamation, "西班牙语助手  ")
            End If

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs once for each descendant window, grandchildren included. It always returns True so the
    ''' enumeration reaches the end, which is why the last matching window ends up in
    ''' mainForm_IEServer.
    ''' </summary>
    Private Shared Function EnumChild(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean

        Dim s As New StringBuilder(255)
        GetClassName(hWnd, s, 256)

        If (s.ToString = "Internet Explorer_Server") Then
            mainForm_IEServer = hWnd

        End If

        Return True
    End Function
    ''' <summary>
    ''' The handle is not returned; callers read mainForm_IEServer afterwards, and it keeps its
    ''' earlier value if no match is found.
    ''' </summary>
    Public Shared Sub GetBrowserHandle(ByVal hwnd As IntPtr)
        EnumChildWindows(hwnd, AddressOf EnumChild, IntPtr.Zero)
    End Sub
    ''' <summary>
    ''' Acts only when the window's IME is open and reports full-width shape; it then sends the
    ''' shape-toggle hotkey to switch to half-width. An IME that is closed, already half-width or
    ''' unable to report its status is left alone.
    ''' </summary>
    Public Shared Sub FixIME(ByVal h As Integer)
        Dim context As Integer = ImmGetContext(h)
        Dim fret As Boolean
        Dim conversionMode As Integer
        Dim sentenceMode As Integer
        If (ImmGetOpenStatus(context) = True) Then
            conversionMode = 0
            sentenceMode = 0
            fret = ImmGetConversionStatus(context, conversionMode, sentenceMode)
            If (fret = True) Then
                If ((conversionMode And IME_CMODE_FULLSHAPE) > 0) Then
                    ImmSimulateHotKey(h, IME_CHOTKEY_SHAPE_TOGGLE)
                End If

            End If

        End If

    End Sub

End Class

Imports System.Drawing.Imaging

''' <summary>
''' The option pages, hot keys and controls of the libraries, shown as the main program shows them.
''' </summary>
Public Class OptionTests
    ''' <summary>
    ''' Every test here reads FrResource texts, and xUnit builds a new instance for each test, so
    ''' the resources are loaded again before each one.
    ''' </summary>
    Public Sub New()
        FrResource.Initialize()
    End Sub

    ''' <summary>A window holding the page, shown so that its Load runs.</summary>
    Private Shared Function Host(ByVal page As Control) As Form
        ' A page's Load only runs once its window is shown; DoEvents then handles the queued
        ' messages before the test reads the page. The caller must dispose the returned form.
        Dim f As New Form
        f.Controls.Add(page)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub SystemPageShowsAndStoresTheSettings()
        Dim res As String = FrDBConstants.ApplicationPath & "/dat/res/"
        ' The page only lists a style file that starts with the marker comment, naming it by the
        ' marker's suffix; style_plain.css lacks the marker and must stay out of the list, which
        ' holds just Default and Vert.
        IO.File.WriteAllText(res & "style_green.css", "/*quavefen_style_Vert*/" & vbLf)
        IO.File.WriteAllText(res & "style_plain.css", "body {}" & vbLf)
        Dim quotes As String = IO.Path.GetTempFileName
        Const run As String = "Software\Microsoft\Windows\CurrentVersion\Run"
        Try
            ' The stored style file name picks the selected entry, so style_green.css must give
            ' index 1.
            SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Miscellaneous", "StyleFileName", "style_green.css")
            Dim config As New Configuration With {.System_RunMin = True, .System_Startup_ShowCusQod = True, .System_ProverbPos = "x.txt", .System_ProverbIdx = 3,
                                                  .System_LanguageLCID = New Globalization.CultureInfo("zh-CHS").LCID}
            Dim page As New optSystem(config)
            Using f As Form = Host(page), ui As New UiDriver(f)
                Assert.True(page.cbRunMin.Checked)
                Assert.True(page.tbTipFile.Enabled)
                Assert.Equal("x.txt", page.tbTipFile.Text)
                Assert.Equal({"Default", "Vert"}, page.cbCssColor.Items.Cast(Of Object).Select(Function(i) CStr(i.GetType.GetProperty("StyleName").GetValue(i))).ToArray)
                Assert.Equal(1, page.cbCssColor.SelectedIndex)
                Assert.Equal(0, page.cbLanguage.SelectedIndex)
                ' Checking this box writes the program path into the user's Run key at once,
                ' without waiting for UnloadMe.
                page.cbRunAtWindowsStart.Checked = True
                Assert.EndsWith("Eshelper.Main.exe", CStr(SystemCtrl.RegReadData_User(run, "Eshelper.Main.exe", "")))
                ' ui.FileName answers the file dialog that Button3 opens; picking a new quote file
                ' also resets the quote index from 3 to 0.
                ui.FileName = quotes
                page.Button3.PerformClick()
                Assert.Equal({quotes, "0"}, {config.System_ProverbPos, CStr(config.System_ProverbIdx)})
                page.rbQodOnline.Checked = True
                page.cbRunMin.Checked = False
                page.cbCssColor.SelectedIndex = 0
                ' UnloadMe copies the controls back into config and stores the style choice, so
                ' index 0 (Default) is saved as style.css.
                page.UnloadMe()
                ' Unchecking after UnloadMe still removes the Run entry, which shows that this box
                ' acts immediately rather than on unload.
                page.cbRunAtWindowsStart.Checked = False
            End Using
            ' Choosing the online quote option is what clears System_Startup_ShowCusQod.
            Assert.Equal({"False", "False", quotes}, {CStr(config.System_RunMin), CStr(config.System_Startup_ShowCusQod), config.System_ProverbPos})
            Assert.Equal("style.css", SystemCtrl.RegReadData_User("Software\Francophonie\Eshelper\Miscellaneous", "StyleFileName", ""))
            Assert.Equal("", SystemCtrl.RegReadData_User(run, "Eshelper.Main.exe", ""))
        Finally
            IO.File.Delete(res & "style_green.css")
            IO.File.Delete(res & "style_plain.css")
        End Try
    End Sub

    <Fact>
    Public Sub ShortcutPageShowsThePressedKeysAndStoresThem()
        Dim config As New Configuration With {.ShortCut_Speak = Keys.Control Or Keys.F8}
        Dim page As New optShortCuts(config)
        Using f As Form = Host(page)
            ' The key text puts a leading space before each part and joins parts with " + "; for
            ' Alt+Shift+S this gives " Shift +  Alt + S", with Shift listed before Alt.
            Assert.Equal(" Control + F8", page.tbSpeak.KeyStr)
            For Each press In {New KeyValuePair(Of ctrlTextBoxShortKey, Keys)(page.tbSpeak, Keys.Alt Or Keys.Shift Or Keys.S),
                               New KeyValuePair(Of ctrlTextBoxShortKey, Keys)(page.tbMouseCap, Keys.Menu Or Keys.Alt),
                               New KeyValuePair(Of ctrlTextBoxShortKey, Keys)(page.tbMin, Keys.ControlKey Or Keys.Control)}
                ' The inner TextBox's KeyDown handler is invoked by reflection with that box as
                ' sender, just as a real key press would call it.
                UiDriver.Invoke(press.Key, "TextBox1_KeyDown", press.Key.TextBox1, New KeyEventArgs(press.Value))
            Next
            ' A press of a modifier key alone (Menu with Alt, ControlKey with Control) keeps only
            ' the modifier, and its text has no leading space.
            Assert.Equal({" Shift +  Alt + S", "Alt", "Control"}, {page.tbSpeak.KeyStr, page.tbMouseCap.KeyStr, page.tbMin.KeyStr})
            page.UnloadMe()
        End Using
        ' UnloadMe stores both the key values and their texts in config.
        Assert.Equal(Keys.Alt Or Keys.Shift Or Keys.S, config.ShortCut_Speak)
        Assert.Equal({Keys.Alt, Keys.Control}, {config.ShortCut_MouseCaptionOnOFF, config.ShortCut_MiniMainFrm})
        Assert.Equal({" Shift +  Alt + S", "Alt"}, {config.ShortCut_SpeakName, config.ShortCut_MouseCaptionOnOFFName})
    End Sub

    <Fact>
    Public Sub HotKeysRegisterOnceAndByEitherForm()
        Dim hook As New SystemKeyHookClass(4711)
        Dim first As Integer = hook.AddHotkey(Keys.Control Or Keys.Shift Or Keys.F, "hk.first")
        ' The id returned for a hot key must be at least &HC000.
        Assert.True(first >= &HC000)
        Assert.False(hook.RegKeyFail)
        ' The same combination, given as key code &H46 with modifier flags, fails to register and
        ' sets RegKeyFail, yet it is still added, so the list holds two entries.
        hook.AddHotkey(&H46, SystemKeyHookClass.HotkeyModifierFlags.MOD_CONTROL Or SystemKeyHookClass.HotkeyModifierFlags.MOD_SHIFT, "hk.same")
        Assert.True(hook.RegKeyFail)
        Assert.Equal(2, hook.HotKeyList.Count)
        ' Removing index 0 twice drops both entries, because the list shifts down after each
        ' removal.
        hook.RemoveHotKey(0)
        hook.RemoveHotKey(0)
        Dim other As New SystemKeyHookClass(4711)
        ' A second hook can take the same combination again, which shows that removing the first
        ' one released it.
        other.AddHotkey(Keys.Control Or Keys.Shift Or Keys.F, "hk.again")
        Assert.False(other.RegKeyFail)
        other.RemoveHotKey(0)
    End Sub

    <Fact>
    Public Sub ImageButtonShiftsOnHoverAndPress()
        Dim img As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(img)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Red, 4, 4, 8, 8)
        End Using
        ' The constructor's point becomes the button's Location.
        Dim btn As New TransBtn(New Point(3, 4)) With {.Image = img, .BackColor = Color.Blue}
        ' shot draws the button into a 17 by 17 bitmap and reports whether pixel (4,4) is red,
        ' that is, whether the red square of the image is drawn over that spot.
        Dim shot = Function()
                       Dim b As New Bitmap(17, 17)
                       btn.DrawToBitmap(b, New Rectangle(0, 0, 17, 17))
                       Return b.GetPixel(4, 4).ToArgb = Color.Red.ToArgb
                   End Function
        Using f As Form = Host(btn)
            Assert.Equal(New Point(3, 4), btn.Location)
            ' At rest the image is not drawn where the red square covers (4,4); hovering moves it
            ' there, pressing moves it away again, and releasing brings it back until the mouse
            ' leaves.
            Assert.False(shot())
            UiDriver.Invoke(btn, "TransBtn_MouseEnter", btn, EventArgs.Empty)
            Assert.True(shot())
            UiDriver.Invoke(btn, "TransBtn_MouseDown", btn, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Assert.False(shot())
            UiDriver.Invoke(btn, "TransBtn_MouseUp", btn, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Assert.True(shot())
            UiDriver.Invoke(btn, "TransBtn_MouseLeave", btn, EventArgs.Empty)
            Assert.False(shot())
        End Using
    End Sub

    <Fact>
    Public Sub LayeredFormTakesOnlyAlphaBitmapsAndHidesOnFocus()
        Using f As New PerPixelAlphaForm
            f.Show()
            ' SetBitmap takes a 32bpp ARGB bitmap with an opacity of 128; a 24bpp bitmap without
            ' alpha throws ApplicationException.
            f.SetBitmap(New Bitmap(20, 10, PixelFormat.Format32bppArgb), 128)
            Assert.Throws(Of ApplicationException)(Sub() f.SetBitmap(New Bitmap(20, 10, PixelFormat.Format24bppRgb)))
            ' CreateParams is protected, so it is read through reflection; &H80000 is the
            ' layered-window extended style, which must be set.
            Dim params As CreateParams = CType(GetType(Form).GetProperty("CreateParams", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), CreateParams)
            Assert.Equal(&H80000, params.ExStyle And &H80000)
            f.Visible = True
            ' Getting focus hides the form, even though it was just made visible.
            UiDriver.Invoke(f, "OnGotFocus", EventArgs.Empty)
            Assert.False(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsRoundTripAndBrokenFilesGiveDefaults()
        Dim file As String = FrDBConstants.myUserAppDataPath & "/Configuration.dat"
        ' Save and load go through Configuration.dat in the user data folder, and
        ' LoadConfiguration fills its ByRef argument.
        Configuration.SaveConfiguration(New Configuration With {.Sync_Token = "t", .ShortCut_Speak = Keys.F2})
        Dim loaded As Configuration = Nothing
        Configuration.LoadConfiguration(loaded)
        Assert.Equal({"t", CStr(Keys.F2)}, {loaded.Sync_Token, CStr(loaded.ShortCut_Speak)})
        ' An empty file and a three-byte file both load a default Configuration: Sync_Token stays
        ' Nothing and System_ShowToolTip is True.
        For Each content As Byte() In {New Byte() {}, New Byte() {1, 2, 3}}
            IO.File.WriteAllBytes(file, content)
            loaded = Nothing
            Configuration.LoadConfiguration(loaded)
            Assert.Null(loaded.Sync_Token)
            Assert.True(loaded.System_ShowToolTip)
        Next
        ' Deleting the file lets later tests start from the default settings.
        IO.File.Delete(file)
    End Sub
End Class

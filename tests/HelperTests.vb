Imports System.IO
Imports System.Windows.Forms
Imports GtaStandIn
Imports Xunit

Public Class IniFileTests
    <Fact>
    Public Sub WrittenValuesReadBackFromANewInstance()
        Using g As New StandInGame()
            Dim ini As New CustomIniFile(".\scripts\test.ini")
            ini.WriteINI("name", "general", "adder")
            ini.WriteINI("count", "general", 7)
            ini.WriteINI("key", "hotkeys", "LControlKey")
            ini.WriteINI("name", "general", "zentorno")
            ' A fresh instance can only see these values if each write has already reached the
            ' file on disk.
            Dim again As New CustomIniFile(".\scripts\test.ini")
            Assert.Equal("zentorno", again.settingsGetString("name", "general", "", True))
            Assert.Equal(7, again.settingsGetInt32("count", "general", 0, True))
            Assert.Equal(Keys.LControlKey, again.settingsGetKey("key", "hotkeys", Keys.None, True))
            Assert.Equal(1, File.ReadAllLines(g.ScriptFile("test.ini")).Count(Function(l) l.StartsWith("name=")))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingKeyGivesTheDefaultAndWritesIt()
        Using g As New StandInGame()
            Dim ini As New CustomIniFile(".\scripts\test.ini")
            Assert.Equal(10, ini.settingsGetInt32("timeFlowInterval", "timeFlowControl", 10, True))
            Assert.Equal(Keys.N, ini.settingsGetKey("hkShowMenu", "hotkeys", Keys.N, True))
            ini.WriteINI("timeFlowInterval", "timeFlowControl", "not a number")
            ' A value that doesn't parse as a number also falls back to the default rather than
            ' throwing.
            Assert.Equal(10, ini.settingsGetInt32("timeFlowInterval", "timeFlowControl", 10, True))
            Assert.Contains("hkShowMenu=N", File.ReadAllLines(g.ScriptFile("test.ini")))
        End Using
    End Sub

    <Fact>
    Public Sub BooleansReadAsEitherWriterWritesThem()
        Using g As New StandInGame()
            Dim ini As New CustomIniFile(".\scripts\test.ini")
            ini.WriteINIBool("bEnabled", "general", False)
            ini.WriteINI("EvsaLinIniCheck", "general", False)
            ini.WriteINIBool("bCheckPropValid", "general", True)
            Assert.Contains("bEnabled=0", File.ReadAllLines(g.ScriptFile("test.ini")))
            Assert.False(ini.settingsGetBoolean("bEnabled", "general", True, True))
            Assert.False(ini.settingsGetBoolean("EvsaLinIniCheck", "general", True, True))
            ' WriteINIBool writes True as "1", so a string read gets "1".
            Assert.Equal("1", ini.settingsGetString("bCheckPropValid", "general", "0", True))
        End Using
    End Sub
End Class

Public Class HelperTests
    <Fact>
    Public Sub ShowMessageWaitsForAcceptOrCancel()
        Using g As New StandInGame()
            g.KeysWhileWaiting.Enqueue(Keys.Return)
            Assert.True(THelper.showMessage("First line|Second line", "Title", True, "Ok", True))
            Assert.Contains("Second line", g.Seen)
            g.KeysWhileWaiting.Enqueue(Keys.Back)
            Assert.False(THelper.showMessage("Remove from list?", "Title", True, "Ok", True))
        End Using
    End Sub

    <Fact>
    Public Sub LogMsgAppendsToTheNamedFileInScripts()
        Using g As New StandInGame()
            THelper.logMsg("header", True, True, False, "log.txt", 0)
            THelper.logMsg("data", True, False, True, "log.txt", 0)
            Dim lines As String() = File.ReadAllLines(g.ScriptFile("log.txt"))
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d header$", lines(0))
            Assert.Equal("data", lines(1))
            Assert.Contains("data", Runtime.Notifications)
            ' With no file name, the message goes to Tests.log in scripts.
            THelper.logMsg("error", True, True, False, "", 0)
            Assert.True(File.Exists(g.ScriptFile("Tests.log")))
        End Using
    End Sub

    <Fact>
    Public Sub ControlsArePolledAsHeldJustPressedOrDisabled()
        Using g As New StandInGame()
            Runtime.HeldKeys.Add(Keys.Return)
            Runtime.HeldKeys.Add(Keys.ControlKey)
            ' Held keys count only after BeginFrame, and this first frame makes Return "just
            ' pressed".
            Runtime.BeginFrame()
            Assert.True(THelper._iskeyPressed(Keys.ControlKey))
            Assert.True(THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_ACCEPT, False))
            THelper.toggleControl(THelper.controls.INPUT_FRONTEND_ACCEPT, False)
            ' After toggleControl with False, the control still reports as just pressed through
            ' the disabled check.
            Assert.True(THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_FRONTEND_ACCEPT, False))
            Runtime.BeginFrame()
            Assert.True(THelper.isButtonPressed(THelper.controls.INPUT_FRONTEND_ACCEPT))
            ' In the second frame Return is still held, so it reads as pressed but no longer as
            ' just pressed.
            Assert.False(THelper.isButtonJustPressed(THelper.controls.INPUT_FRONTEND_ACCEPT, False))
        End Using
    End Sub
End Class

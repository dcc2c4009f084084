' Keys held down in Xvfb with xdotool, read through the user32 stand-in.
Public Class HotkeyTests
    <Fact>
    Public Sub KeyCheckF1ReadsF1()
        ' Finally releases every key the test may hold, so no key stays down for later tests.
        Try
            Assert.False(hotkey.KeyCheck_F1())
            Xdo("keydown a")
            Assert.False(hotkey.KeyCheck_F1())
            ' One xdotool call can chain commands: a is released and F1 pressed before the next
            ' read.
            Xdo("keyup a keydown F1")
            Assert.True(hotkey.KeyCheck_F1())
        Finally
            Xdo("keyup a F1")
        End Try
    End Sub

    <Fact>
    Public Sub KeyCheckCtrlLetterNeedsBothKeys()
        Try
            Xdo("keydown a f")
            ' Or, not OrElse, so both checks run even when the first is True.
            Assert.False(hotkey.KeyCheck_Ctrl_A() Or hotkey.KeyCheck_Ctrl_F())
            Xdo("keyup f keydown ctrl")
            ' With ctrl and a down, only Ctrl_A holds; after swapping a for f, only Ctrl_F does.
            Assert.True(hotkey.KeyCheck_Ctrl_A())
            Assert.False(hotkey.KeyCheck_Ctrl_F())
            Xdo("keyup a keydown f")
            Assert.True(hotkey.KeyCheck_Ctrl_F())
            Assert.False(hotkey.KeyCheck_Ctrl_A())
            Xdo("keyup f")
            ' Ctrl alone satisfies neither check: the letter is needed as well.
            Assert.False(hotkey.KeyCheck_Ctrl_A() Or hotkey.KeyCheck_Ctrl_F())
        Finally
            Xdo("keyup ctrl a f")
        End Try
    End Sub

    <Fact>
    Public Sub HotkeyORAReadsTheSameKeys()
        Try
            ' The ORA class must give the same answers for the same keys held.
            Assert.False(hotkeyORA.KeyCheck_F1() Or hotkeyORA.KeyCheck_Ctrl_A() Or hotkeyORA.KeyCheck_Ctrl_F())
            Xdo("keydown F1")
            Assert.True(hotkeyORA.KeyCheck_F1())
            Xdo("keyup F1 keydown a")
            Assert.False(hotkeyORA.KeyCheck_F1() Or hotkeyORA.KeyCheck_Ctrl_A())
            Xdo("keydown ctrl")
            Assert.True(hotkeyORA.KeyCheck_Ctrl_A())
            Assert.False(hotkeyORA.KeyCheck_Ctrl_F())
            Xdo("keyup a keydown f")
            Assert.True(hotkeyORA.KeyCheck_Ctrl_F())
        Finally
            Xdo("keyup ctrl a f F1")
        End Try
    End Sub
End Class

' msg: the Alert and Question dialogs, shown for real under Xvfb and answered through OnNextForm.
Public Class MsgTests
    Inherits WithSettings

    <Fact>
    Public Sub AlertShowsEachIconWithButtonByLanguage()
        ' The current language is saved and put back in Finally, whatever the loop leaves set.
        Dim cOld As Object = Reg.GetRegistryKey("Language")
        Try
            For Each cLanguage As String In {"V", "E"}
                Reg.SetRegistryKey("Language", cLanguage)
                ' Every listed icon code must show an image with the label placed clear of it.
                For Each nIcon As Byte In {1, 2, 3, 4, 11, 12, 13, 14, 15, 16, 17, 18, 19}
                    Dim cCaption As String = "", cButton As String = "", bPicture As Boolean, bClear As Boolean
                    ' Registered before Alert, which blocks until its button is clicked.
                    TestSetup.OnNextForm(Sub(f)
                                             cCaption = f.Text
                                             Dim oPicture As PictureBox = f.Controls.OfType(Of PictureBox).Single
                                             bPicture = oPicture.Image IsNot Nothing
                                             bClear = f.Controls.OfType(Of Label).Single.Left >= oPicture.Right
                                             Dim oButton As Button = f.Controls.OfType(Of Button).Single
                                             cButton = oButton.Text
                                             oButton.PerformClick()
                                         End Sub)
                    msg.Alert("Saved", nIcon)
                    Assert.Equal("nordanix", cCaption)
                    Assert.True(bPicture, "icon " & nIcon)
                    Assert.True(bClear, "text over icon " & nIcon)
                    ' Button text depends on the language: Vietnamese wording for V, "&Ok"
                    ' otherwise.
                    Assert.Equal(If(cLanguage = "V", "Đồng ý", "&Ok"), cButton)
                Next
            Next
        Finally
            Reg.SetRegistryKey("Language", cOld)
        End Try
    End Sub

    ' Asks once, answering with the action; returns Question's result.
    Private Function Ask(ByVal oAnswer As Action(Of Form)) As Object
        TestSetup.OnNextForm(oAnswer)
        Return msg.Question("Delete?")
    End Function

    Private Sub Press(ByVal f As Form, ByVal eResult As DialogResult)
        ' Single with a predicate throws unless exactly one button carries the wanted
        ' DialogResult.
        f.Controls.OfType(Of Button).Single(Function(b) b.DialogResult = eResult).PerformClick()
    End Sub

    <Fact>
    Public Sub QuestionGivesOneForYesOnly()
        ' Only Yes gives 1; No and closing without a button both give 0.
        Assert.Equal(1, Ask(Sub(f) Press(f, DialogResult.Yes)))
        Assert.Equal(0, Ask(Sub(f) Press(f, DialogResult.No)))
        Assert.Equal(0, Ask(Sub(f) f.Close()))
    End Sub
End Class

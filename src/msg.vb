''' <summary>
''' Builds each dialog in code, shows it modally and reads captions, texts and image paths from the
''' registry on every call.
''' </summary>
Public Class msg
    ''' <summary>
    ''' Hiển thị hộp thoại thông báo dạng Alert với thiết lập mặc định 
    ''' </summary>
    Public Shared Sub Alert(ByVal strAlert As String)
        ' Icon 0 shows no picture. The caption is the registry "version" value.
        Call Alert(strAlert, 0, CStr(Reg.GetRegistryKey("version")))
    End Sub
    ''' <summary>
    ''' Hiển thị hộp thoại thông báo dạng Alert với thiết lập ICON, caption mặc định
    ''' </summary>
    Public Shared Sub Alert(ByVal strAlert As String, ByVal nIcon As Byte)
        Call Alert(strAlert, nIcon, CStr(Reg.GetRegistryKey("version")))
    End Sub
    ''' <summary>
    ''' Hiển thị hộp thoại thông báo dạng Alert với thiết lập icon và caption
    ''' </summary>
    ''' <param name="strCaption">Tiêu đề hộp thoại</param>
    ''' <param name="nIcon">
    ''' Icon của hộp thoại(giá trị nguyên từ 1 đến 4 hoặc từ 11 đến 19)
    ''' 1-4: Đường dẫn tới tập tin được lưu trong file Registration\ImageDir\[msg01.ico,msg02.ico,...]
    ''' 11-19:Sử dụng hình ảnh của Windows
    ''' VD:   
    '''  11:SystemIcons.Application |
    '''  12:SystemIcons.Asterisk    |
    '''  13:SystemIcons.Error       |
    '''  14:SystemIcons.Exclamation |
    '''  15:SystemIcons.Hand        |
    '''  16:SystemIcons.Information |
    '''  17:SystemIcons.Question    |
    '''  18:SystemIcons.Warning     |
    '''  19:SystemIcons.WinLogo     |
    ''' </param>
    ''' <param name="strAlert">Thông báo hiển thị trong hộp thoại</param>
    Public Shared Sub Alert(ByVal strAlert As String, ByVal nIcon As Byte, ByVal strCaption As String)
        Dim frm As New Form
        Dim btn As New Button
        Dim lbl As New Label
        Dim pic As New PictureBox
        With pic
            ' The file name is appended straight to ImageDir, so ImageDir must end with a path
            ' separator. Image.FromFile throws if the file is missing. Values outside 1–4 and
            ' 11–19 leave the picture empty.
            Select Case nIcon
                Case 1 : .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "msg01.ico"))
                Case 2 : .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "msg02.ico"))
                Case 3 : .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "msg03.ico"))
                Case 4 : .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "msg04.ico"))
                Case 11 : .Image = System.Drawing.SystemIcons.Application.ToBitmap()
                Case 12 : .Image = System.Drawing.SystemIcons.Asterisk.ToBitmap()
                Case 13 : .Image = System.Drawing.SystemIcons.Error.ToBitmap()
                Case 14 : .Image = System.Drawing.SystemIcons.Exclamation.ToBitmap()
                Case 15 : .Image = System.Drawing.SystemIcons.Hand.ToBitmap()
                Case 16 : .Image = System.Drawing.SystemIcons.Information.ToBitmap()
                Case 17 : .Image = System.Drawing.SystemIcons.Question.ToBitmap()
                Case 18 : .Image = System.Drawing.SystemIcons.Warning.ToBitmap()
                Case 19 : .Image = System.Drawing.SystemIcons.WinLogo.ToBitmap()
            End Select
            .Top = 5
            .Left = 10
            .Height = 32
            .Width = 32
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Visible = True
        End With
        With lbl
            .Top = 10
            ' nIcon 1 to 19, which holds every icon that shows a picture (1 to 4, 11 to 19),
            ' moves the label to 50, clear of the 32-pixel picture at left 10. Other values put it at 20.
            If nIcon < 1 Or nIcon > 19 Then
                .Left = 20
            Else
                .Left = 50
            End If
            .Text = strAlert
            .AutoSize = True
            .Visible = True
        End With
        With frm
            .Text = strCaption
            .MinimizeBox = False
            .MaximizeBox = False
            .SizeGripStyle = Windows.Forms.SizeGripStyle.Hide
            .FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            .StartPosition = FormStartPosition.CenterScreen
            .Controls.Add(btn)
            .Controls.Add(lbl)
            .Controls.Add(pic)
        End With
        With btn
            .Top = lbl.Top + lbl.Height + 35
            .ImageAlign = ContentAlignment.MiddleLeft
            .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "mark.png"))
            ' With Language "V", button texts come from the comma-separated MsgText: word 1 is OK,
            ' word 2 is Yes, word 3 is No.
            If Reg.GetRegistryKey("Language") = "V" Then
                .Text = Trim(fox.GetWordNum(CStr(Reg.GetRegistryKey("MsgText")), 1, ","))
            Else
                .Text = "&Ok"
            End If
            .DialogResult = DialogResult.OK
            .Visible = True
        End With
        With frm
            ' The label's margin is mirrored on the right. Example: Left 50 and label width 200
            ' give 300, which is raised to the 400 minimum.
            .Width = 2 * lbl.Left + lbl.Width
            If .Width < 400 Then
                .Width = 400
            End If
            .Height = lbl.Top + lbl.Height + btn.Height + 75
        End With
        ' This centres the button. Example: a form 400 wide and a button 75 wide give 162.5, which
        ' is stored as 162.
        btn.Left = (frm.Width - btn.Width) / 2
        frm.ShowDialog()
        ' Once closed, the pictures loaded from files and the form are let go.
        btn.Image.Dispose()
        If pic.Image IsNot Nothing Then pic.Image.Dispose()
        frm.Dispose()
    End Sub
    ''' <summary>
    ''' Hiển thị hộp thoại thông báo dạng Question, với thiết lập mặc định.
    ''' </summary>
    Public Shared Function Question(ByVal strQuestion As String)
        ' By default Yes gets the initial focus.
        Return Question(strQuestion, 1, CStr(Reg.GetRegistryKey("version")))
    End Function
    ''' <summary>
    ''' Hiển thị hộp thoại thông báo dạng Question, với giá trị mặc định là[Có(1) | Không(0)]
    ''' </summary>
    ''' <returns>[Có->1 | Không->0]</returns>
    Public Shared Function Question(ByVal strQuestion As String, ByVal nDefault As Byte)
        Return Question(strQuestion, nDefault, CStr(Reg.GetRegistryKey("version")))
    End Function
    ''' <summary>
    ''' Hiển thị hộp thoại thông báo dạng Question, với giá trị mặc định là[Có(1) | Không(0)]
    ''' </summary>
    ''' <param name="nDefault">Giá trị mặc định[1->Có | 0->Không]</param>
    ''' <returns>[Có->1 | Không->0]</returns>
    Public Shared Function Question(ByVal strQuestion As String, ByVal nDefault As Byte, ByVal strCaption As String)
        Dim frm As New Form
        Dim btn0 As New Button
        Dim btn1 As New Button
        Dim lbl As New Label
        Dim pic As New PictureBox
        With pic
            ' Questions always use msg04.ico, whatever the caller passes.
            .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "msg04.ico"))
            .Top = 5
            .Left = 10
            .Height = 32
            .Width = 32
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Visible = True
        End With
        With lbl
            .Top = 10
            .Left = 50
            .Text = strQuestion
            .AutoSize = True
            .Visible = True
        End With
        With frm
            .Text = strCaption
            .MinimizeBox = False
            .MaximizeBox = False
            .SizeGripStyle = Windows.Forms.SizeGripStyle.Hide
            .FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            .StartPosition = FormStartPosition.CenterScreen
            ' The first button added gets the lower tab index and so takes focus when the dialog
            ' opens. nDefault = 1 focuses Yes, and any other value focuses No.
            If nDefault = 1 Then
                .Controls.Add(btn1)
                .Controls.Add(btn0)
            Else
                .Controls.Add(btn0)
                .Controls.Add(btn1)
            End If
            .Controls.Add(lbl)
            .Controls.Add(pic)
        End With
        With btn1
            .ImageAlign = ContentAlignment.MiddleLeft
            .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "mark.png"))
            .Top = lbl.Top + lbl.Height + 20
            If Reg.GetRegistryKey("Language") = "V" Then
                .Text = Trim(fox.GetWordNum(CStr(Reg.GetRegistryKey("MsgText")), 2, ","))
            Else
                .Text = "Có"
            End If
            .DialogResult = DialogResult.Yes
            .Visible = True
        End With
        With btn0
            .ImageAlign = ContentAlignment.MiddleLeft
            .Image = Image.FromFile(CStr(Reg.GetRegistryKey("ImageDir") + "Cancel.bmp"))
            .Top = lbl.Top + lbl.Height + 20
            If Reg.GetRegistryKey("Language") = "V" Then
                .Text = Trim(fox.GetWordNum(CStr(Reg.GetRegistryKey("MsgText")), 3, ","))
            Else
                .Text = "Không"
            End If
            .DialogResult = DialogResult.No
            .Visible = True
        End With
        With frm
            .Width = 2 * lbl.Left + lbl.Width
            If .Width < 250 Then .Width = 250
            .Height = lbl.Top + lbl.Height + btn1.Height + 55
        End With
        ' This centres both buttons with a 10-pixel gap. Example: a form 250 wide and buttons 75
        ' wide give 45 for Yes and 130 for No.
        btn1.Left = (frm.Width - 2 * btn1.Width - 10) / 2
        btn0.Left = btn1.Left + btn1.Width + 10
        ' Any other way of closing, including the title-bar close box, returns 0 just like No.
        ' Once closed, the pictures loaded from files and the form are let go.
        Dim eResult As DialogResult = frm.ShowDialog
        pic.Image.Dispose() : btn1.Image.Dispose() : btn0.Image.Dispose() : frm.Dispose()
        If eResult = Windows.Forms.DialogResult.Yes Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class

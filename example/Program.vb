' The example: opens the shipped system and application databases, loads the options and shows a
' form whose customer code box is bound to its name label through the DMKH lookup.
Module Program
    Sub Main()
        Dim sysConn = getcon.GetSyscon()
        Dim appConn = getcon.GetConn()
        Dim oOptions As New Collection
        sys.InitOptions(sysConn, oOptions)

        Dim frm As New Form With {.Text = "nordanix " & oOptions("m_WrkStation"), .Width = 360, .Height = 120}
        Dim txtCode As New TextBox With {.Name = "txtma_kh", .Left = 10, .Top = 10, .Width = 80}
        Dim lblName As New Label With {.Left = 100, .Top = 13, .Width = 230}
        Dim btnOk As New Button With {.Name = "btnOk", .Text = "OK", .Left = 10, .Top = 45}
        Dim btnClose As New Button With {.Name = "btnClose", .Text = "Close", .Left = 100, .Top = 45}
        AddHandler btnOk.Click, Sub() frm.Close()
        AddHandler btnClose.Click, Sub() frm.Close()
        frm.Controls.AddRange({txtCode, lblName, btnOk, btnClose})
        ' Leaving the box for OK takes the stored code and name, or opens the lookup (leaving it for
        ' Close skips the check); double-click opens the lookup.
        Dim oDir As New Dirlib.DirLib(txtCode, lblName, sysConn, appConn, "dmkh", "ma_kh", "ten_kh", "DMKH", "1=1", False, btnClose)
        Application.Run(frm)
    End Sub
End Module

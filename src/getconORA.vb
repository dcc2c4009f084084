' Opens an Oracle connection whose descriptor takes host, port, service name, user and password
' from the registry. The caller gets the connection open on success or closed after a failed
' attempt. A critical alert is always shown on failure.
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.OracleClient


Public Class getconORA
    '=================================================================
    '   > Nội dung:  	lấy kết nối dữ liệu đang chạy (của HDBANGTIEN)
    '=================================================================
    Public Shared Function Getcon(Optional ByVal type As Short = 1) As OracleConnection
        Dim uDB As New OracleConnection

        uDB.ConnectionString = _
            "Data Source=(DESCRIPTION=" _
            + "(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST= " + CStr(Reg.GetRegistryKey("Host")) + " )(PORT= " + CStr(Reg.GetRegistryKey("Port")) + " )))" _
            + "(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME= " + CStr(Reg.GetRegistryKey("Service")) + " )));" _
            + "User Id= " + CStr(Reg.GetRegistryKey("User")) + " ;" _
            + "Password= " + CStr(Reg.GetRegistryKey("Password")) + " ;"


        Try
            If uDB.State = ConnectionState.Open Then : uDB.Close() : End If
            uDB.Open()
            ' The default type 1 confirms a successful connection with a message, and any other
            ' value stays silent on success.
            If type = 1 Then
                msg.Alert("Kết nối dữ liệu thành công.", typeMSG.Information)
            End If
        Catch
            msg.Alert("Kết nối dữ liệu không thành công. Có thể file dữ liệu không đúng!", typeMSG.Critical)
            uDB.Close()
        End Try
        Return uDB
    End Function

End Class

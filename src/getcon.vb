' Opens SQLite connections to database files in the Database\Data folder under a path read from
' the XML setting "database". It also builds a SQL Server connection from registry values.
' GetSyscon and GetConn differ only in the file they open. Each returns the connection closed when
' the setting is missing, the file does not exist or opening fails, so callers should check State.
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SQLite


Public Class getcon
    '=================================================================
    '   > Nội dung:  	lấy kết nối dữ liệu đang chạy (của HDBANGTIEN)
    '=================================================================
    Public Shared Function GetSyscon(Optional ByVal strConn As String = "") As SQLiteConnection
        Dim appConn As New SQLiteConnection

        Try

            ' If reading the setting throws, the path becomes empty, File.Exists fails and nothing
            ' is opened.
            strConn = CStr(regXML.Get_XML_Element("database")).Trim + "\Database\Data\shivi2012.s3db"
        Catch
            strConn = ""
        End Try

        appConn.ConnectionString = "Data Source=" + strConn + ";"

        Try
            If appConn.State = ConnectionState.Open Then : appConn.Close() : End If
            ' Opening only an existing file keeps SQLite from creating a new empty database at
            ' that path.
            If System.IO.File.Exists(strConn) = True Then _
               appConn.Open()

        Catch
            appConn.Close()
        End Try

        Return appConn

    End Function

    '=================================================================
    '   > Nội dung:  	lấy kết nối dữ liệu đang chạy (của HDBANGTIEN)
    '=================================================================
    Public Shared Function GetConn(Optional ByVal strConn As String = "") As SQLiteConnection
        Dim appConn As New SQLiteConnection
        Try

            strConn = CStr(regXML.Get_XML_Element("database")).Trim + "\Database\Data\ahivi2012.s3db"
        Catch
            strConn = ""
        End Try
        appConn.ConnectionString = "Data Source=" + strConn + ";"

        Try
            If appConn.State = ConnectionState.Open Then : appConn.Close() : End If
            If System.IO.File.Exists(strConn) = True Then _
               appConn.Open()

        Catch
            appConn.Close()
        End Try

        Return appConn

    End Function


    ''' <summary>
    ''' servertype is appended to every registry key name, so "1" reads Server1, User1, Password1
    ''' and Database1. The resulting string goes to sql.SQLConnect.
    ''' </summary>
    Public Shared Function GetConn2(ByVal servertype As String) As System.Data.SqlClient.SqlConnection
        Dim str As String
        str = "server=" + Reg.GetRegistryKey("Server" & servertype.Trim) + _
        ";uid=" + Reg.GetRegistryKey("User" & servertype.Trim) + _
        ";pwd=" + Reg.GetRegistryKey("Password" & servertype.Trim) + _
        ";database=" + Reg.GetRegistryKey("Database" & servertype.Trim)
        Return sql.SQLConnect(str)
    End Function

End Class

' Three static classes read and write named settings in different stores. Reg uses a sysvar table
' reached through getcon and sqlite, and also offers a machine-wide registry subkey. regORA uses a
' per-user registry subkey. regXML keeps each setting as a child element of a lanvevel root in
' sysconfig.xml, resolved against the working directory. Most methods turn exceptions into a
' fallback result ("", False or "NULL"), and in regXML the file must exist, normally through
' CreateXML, before Set, Insert or Delete can succeed.
Imports System.Data.SQLite
Imports Microsoft.Win32
Imports System.Xml
Imports System.IO

Public Class Reg
    ''' <summary>
    ''' Matching ignores case and surrounding spaces: key " Tax " becomes 'TAX', compared with
    ''' UPPER(name). Quotes are doubled, so O'Brien becomes 'O''BRIEN'. Any exception, including a
    ''' failed connection, returns "".
    ''' </summary>
    Public Shared Function GetRegistryKey(ByVal cKey) As Object
        Try
            Dim cWhere As String

            Dim syscon As New SQLiteConnection
            syscon = getcon.GetSyscon("")
            cWhere = "UPPER(name) = '" & cKey.ToString.ToUpper.Trim.Replace("'", "''") & "'"
            Return sqlite.GetValue(syscon, "sysvar", "val", cWhere)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' An UPDATE only changes an existing sysvar row, so a key without a row is not created. The
    ''' value is trimmed and its quotes doubled, and every exception is swallowed.
    ''' </summary>
    Public Shared Sub SetRegistryKey(ByVal cKey, ByVal eValue)
        Try
            Dim cWhere As String
            Dim syscon As New SQLiteConnection
            syscon = getcon.GetSyscon("")
            cWhere = "UPPER(name) = '" & cKey.ToString.ToUpper.Trim.Replace("'", "''") & "'"
            sqlite.SQLExecute(syscon, "UPDATE sysvar SET val = '" & eValue.ToString.Trim.Replace("'", "''") & "' WHERE " & cWhere)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub CreateRegistryKey_Old()
        ' Registry key names ignore case, so this creates the same subkey the other methods open
        ' as "Hgsale2011".
        Dim registry As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\hgsale2011")
        registry.Close()
    End Sub
    ''' <summary>
    ''' The subkey is opened writable, so a missing subkey (OpenSubKey returns Nothing) or denied
    ''' write access ends in the catch and returns "". A missing value name returns Nothing from
    ''' GetValue.
    ''' </summary>
    Public Shared Function GetRegistryKey_Old(ByVal cKey)
        Try
            Dim registry As RegistryKey
            registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Hgsale2011", True)
            GetRegistryKey_Old = registry.GetValue(cKey)
            registry.Close()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' If the subkey is missing, SetValue on Nothing throws, so the catch creates the subkey and
    ''' retries once. A second failure propagates to the caller.
    ''' </summary>
    Public Shared Sub SetRegistryKey_Old(ByVal cKey, ByVal eValue)
        Dim registry As RegistryKey
        Try
            registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Hgsale2011", True)
            registry.SetValue(cKey, eValue)
        Catch ex As Exception
            Call CreateRegistryKey_Old()
            registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Hgsale2011", True)
            registry.SetValue(cKey, eValue)
        End Try
        registry.Close()
    End Sub
End Class
Public Class regORA
    Public Shared Sub CreateRegistryKey()
        Dim registry As RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\hg2010")
        registry.Close()
    End Sub
    ''' <summary>
    ''' Follows the same pattern as the machine-wide methods in Reg, but under the current user's
    ''' hive.
    ''' </summary>
    Public Shared Function GetRegistryKey(ByVal cKey)
        Try
            Dim registry As RegistryKey
            registry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Hg2010", True)
            GetRegistryKey = registry.GetValue(cKey)
            registry.Close()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Creates the subkey on first failure and retries once; a failure in the retry is not caught.
    ''' </summary>
    Public Shared Sub SetRegistryKey(ByVal cKey, ByVal eValue)
        Dim registry As RegistryKey
        Try
            registry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Hg2010", True)
            registry.SetValue(cKey, eValue)
        Catch ex As Exception
            Call CreateRegistryKey()
            registry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Hg2010", True)
            registry.SetValue(cKey, eValue)
        End Try
        registry.Close()
    End Sub
End Class
Public Class regXML
    Public Shared configfile As String = "sysconfig.xml"
    Public Shared Function CreateXML()
        Try
            ' A relative path resolves against the current directory, and any existing file is
            ' overwritten, which discards all stored elements.
            Dim writer As New System.Xml.XmlTextWriter(configfile, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented
            writer.Indentation = 6

            writer.WriteProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")

            writer.WriteComment("LanveVel Sale 2011| EditTime: " + DateTime.Now.ToString())
            ''创建根节点
            writer.WriteStartElement("lanvevel")

            ' The empty root gives Set and Delete their "lanvevel/key" parent and gives Insert its
            ' DocumentElement.
            writer.WriteEndElement()

            writer.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function Check_File_Exist()
        If File.Exists(configfile) = True Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Function Get_XML_Element(ByVal cKey)
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            If File.Exists(configfile) = True Then
                ''载入XML文档
                doc.Load(configfile)
            Else
                ' If that registry value is missing, Load gets "" or Nothing, throws, and the
                ' result is "NULL".
                doc.Load(Reg.GetRegistryKey_Old("configfile"))
            End If

            ' This matches elements at any depth and returns the first in document order, while
            ' Set and Delete only look at direct children of lanvevel.
            Dim node As XmlNodeList = doc.GetElementsByTagName(cKey)

            ''输出节点对应的值
            Return node(0).InnerText

        Catch ex As Exception
            ' The string "NULL" is distinct from "", which an existing but empty element returns.
            Return "NULL"
        End Try
    End Function
    Public Shared Function Set_XML_Element(ByVal cKey, ByVal eValue)
        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(configfile)

            ' cKey becomes an XPath step, so a name that is not valid XPath throws and the method
            ' returns False.
            Dim element As XmlNode = doc.SelectSingleNode("lanvevel/" & cKey)

            If Not element Is Nothing Then
                element.InnerText = eValue
                doc.Save(configfile)
            End If
            ' Returns True even when no element matched, so Set never adds a key; Insert does
            ' that.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Existing keys are not checked, so inserting a key twice creates duplicates. Set and Delete
    ''' then act only on the first one.
    ''' </summary>
    Public Shared Function Insert_XML_Element(ByVal cKey, ByVal eValue)
        Try
            Dim xmldoc As New XmlDocument
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(configfile)
            ' A name that is not a valid XML element name makes CreateElement throw, giving False.
            Dim elem As XmlElement = xmldoc.CreateElement(cKey)
            elem.InnerText = eValue
            xmldoc.DocumentElement.AppendChild(elem)
            xmldoc.Save(configfile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function Delete_XML_Element(ByVal cKey)
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            ''载入XML文档
            doc.Load(configfile)
            Dim element As XmlNode = doc.SelectSingleNode("lanvevel/" & cKey)
            If Not element Is Nothing Then
                ' RemoveChild on the root works because the XPath only matches direct children of
                ' lanvevel.
                doc.DocumentElement.RemoveChild(element)
                doc.Save(configfile)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function Check_Exist_XML_Element(ByVal cKey)
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            ''载入XML文档
            doc.Load(configfile)

            ' A missing or unreadable file gives False, the same result as a missing key.
            Dim node As XmlNodeList = doc.GetElementsByTagName(cKey)
            If node.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

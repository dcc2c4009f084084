' Stand-in for SQL Server: a small TDS 7.4 server on 127.0.0.1 that answers only what Mono's
' managed System.Data.SqlClient sends for sql.vb and getcon.GetConn2: PRELOGIN (no encryption),
' LOGIN7 and SQL batches. The login's database names the SQLite file <folder>/<database>.s3db
' (it must exist); each batch runs there after SQL Server's N'...' literals, "+ CHAR(39)+" joins
' and Convert(DateTime, NULL) are put in SQLite's words. Answers carry rows (NVARCHAR, INT, BIGINT,
' FLOAT, BIT, DATETIME), row counts and errors. Console: mono TdsServer.exe <port> <folder>
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Public Class TdsServer
    Private ReadOnly cFolder As String
    Private oListener As TcpListener
    Private ReadOnly aClients As New List(Of TcpClient)

    Public Sub New(ByVal tcFolder As String)
        cFolder = tcFolder
    End Sub

    ' The port listened on (the free one chosen when Start was given 0).
    Public ReadOnly Property Port() As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start(Optional ByVal nPort As Integer = 0)
        oListener = New TcpListener(IPAddress.Loopback, nPort)
        oListener.Start()
        Dim oThread As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        oListener.Stop()
        SyncLock aClients
            For Each oClient As TcpClient In aClients
                oClient.Close()
            Next
        End SyncLock
    End Sub

    ' mono TdsServer.exe <port> <folder>: serves until stopped (Ctrl+C).
    Public Shared Sub Main(ByVal args() As String)
        Dim oServer As New TdsServer(args(1))
        oServer.Start(CInt(args(0)))
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & oServer.Port & ", databases <name>.s3db in " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                SyncLock aClients
                    aClients.Add(oClient)
                End SyncLock
                Dim oThread As New Threading.Thread(Sub() Serve(oClient)) With {.IsBackground = True}
                oThread.Start()
            Loop
        Catch ex As Exception ' Stop closes the listener
        End Try
    End Sub

    ' One connection: messages in (type, payload), one answer (tabular result, type 4) each.
    Private Sub Serve(ByVal oClient As TcpClient)
        Dim oStream As NetworkStream = oClient.GetStream(), oDb As SQLiteConnection = Nothing
        Dim nType As Integer, aData() As Byte = Nothing
        Try
            Do While ReadMessage(oStream, nType, aData)
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case nType
                    Case &H12 ' PRELOGIN: VERSION 11.0, ENCRYPTION = NOT_SUP (offsets big-endian)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        oDb = Login(aData, w)
                    Case 1
                        Batch(oDb, aData, w)
                    Case 6 ' attention: DONE_ATTN
                        Done(w, &H20, 0, 0)
                    Case Else
                        Exit Do
                End Select
                Send(oStream, CType(w.BaseStream, MemoryStream).ToArray())
                If nType = &H10 AndAlso oDb Is Nothing Then Exit Do ' a refused login ends the connection
            Loop
        Catch ex As Exception ' the client went away
        Finally
            If oDb IsNot Nothing Then oDb.Close()
            oClient.Close()
        End Try
    End Sub

    Private Shared Function ReadMessage(ByVal s As Stream, ByRef nType As Integer, ByRef aData() As Byte) As Boolean
        Dim m As New MemoryStream, h(7) As Byte
        Do
            If Not ReadFull(s, h) Then Return False
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            If Not ReadFull(s, b) Then Return False
            m.Write(b, 0, b.Length)
            nType = h(0)
        Loop Until (h(1) And 1) = 1 ' EOM
        aData = m.ToArray()
        Return True
    End Function

    Private Shared Function ReadFull(ByVal s As Stream, ByVal b() As Byte) As Boolean
        Dim nGot As Integer = 0, n As Integer
        Do While nGot < b.Length
            n = s.Read(b, nGot, b.Length - nGot)
            If n <= 0 Then Return False
            nGot += n
        Loop
        Return True
    End Function

    ' Packets of at most 4096 bytes (below the client's packet size), the last one marked EOM.
    Private Shared Sub Send(ByVal s As Stream, ByVal a() As Byte)
        Dim nPos As Integer = 0, nId As Integer = 1
        Do
            Dim n As Integer = Math.Min(4088, a.Length - nPos)
            Dim h() As Byte = {4, If(nPos + n = a.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, nId Mod 256, 0}
            s.Write(h, 0, 8)
            s.Write(a, nPos, n)
            nPos += n
            nId += 1
        Loop Until nPos = a.Length
    End Sub

    ' LOGIN7: the database's offset and length (in characters) are at bytes 68 and 70.
    Private Function Login(ByVal a() As Byte, ByVal w As BinaryWriter) As SQLiteConnection
        Dim cDb As String = Encoding.Unicode.GetString(a, BitConverter.ToUInt16(a, 68), 2 * BitConverter.ToUInt16(a, 70))
        Dim cFile As String = Path.Combine(cFolder, cDb & ".s3db")
        If Not File.Exists(cFile) Then
            ErrorToken(w, 4060, "Cannot open database """ & cDb & """ requested by the login (no " & cFile & ").")
            Done(w, 2, 0, 0)
            Return Nothing
        End If
        Dim oDb As New SQLiteConnection("Data Source=" & cFile & ";")
        oDb.Open()
        Dim b As BinaryWriter = Body() ' ENVCHANGE: database
        b.Write(CByte(1))
        BVarChar(b, cDb)
        BVarChar(b, "master")
        Token(w, &HE3, b)
        b = Body() ' LOGINACK: SQL, TDS 7.4, server name and version 11.0
        b.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarChar(b, "TdsServer stand-in")
        b.Write(New Byte() {11, 0, 0, 0})
        Token(w, &HAD, b)
        Done(w, 0, 0, 0)
        Return oDb
    End Function

    ' SQL batch: ALL_HEADERS (its length first), then the text in UTF-16.
    Private Shared Sub Batch(ByVal oDb As SQLiteConnection, ByVal a() As Byte, ByVal w As BinaryWriter)
        Dim nSkip As Integer = BitConverter.ToInt32(a, 0)
        Dim cSQL As String = Translate(Encoding.Unicode.GetString(a, nSkip, a.Length - nSkip))
        Dim r As New BinaryWriter(New MemoryStream) ' rows apart, so that a failure sends only ERROR
        Try
            Using oCmd As New SQLiteCommand(cSQL, oDb), rd As SQLiteDataReader = oCmd.ExecuteReader()
                If rd.FieldCount = 0 Then
                    Done(r, &H10, 0, rd.RecordsAffected)
                Else
                    Dim aKind(rd.FieldCount - 1) As TypeCode, nRows As Long = 0, i As Integer
                    r.Write(CByte(&H81)) ' COLMETADATA
                    r.Write(CUShort(rd.FieldCount))
                    For i = 0 To rd.FieldCount - 1
                        aKind(i) = Kind(rd.GetFieldType(i))
                        r.Write(0I) ' user type
                        r.Write(CUShort(1)) ' nullable
                        Select Case aKind(i)
                            Case TypeCode.Int32, TypeCode.Int64 ' INTN
                                r.Write(New Byte() {&H26, If(aKind(i) = TypeCode.Int32, 4, 8)})
                            Case TypeCode.Double ' FLTN
                                r.Write(New Byte() {&H6D, 8})
                            Case TypeCode.Boolean ' BITN
                                r.Write(New Byte() {&H68, 1})
                            Case TypeCode.DateTime ' DATETIMN
                                r.Write(New Byte() {&H6F, 8})
                            Case Else ' NVARCHAR(4000), collation Latin1_General CI_AS
                                r.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                        End Select
                        BVarChar(r, rd.GetName(i))
                    Next
                    Do While rd.Read()
                        r.Write(CByte(&HD1)) ' ROW
                        For i = 0 To rd.FieldCount - 1
                            WriteValue(r, aKind(i), ReadValue(rd, i))
                        Next
                        nRows += 1
                    Loop
                    Done(r, &H10, &HC1, nRows)
                End If
            End Using
            w.Write(CType(r.BaseStream, MemoryStream).ToArray())
        Catch ex As Exception
            ErrorToken(w, 50000, ex.Message)
            Done(w, 2, 0, 0)
        End Try
    End Sub

    ' The SQL Server syntax sql.vb writes, outside string literals only.
    Public Shared Function Translate(ByVal cSQL As String) As String
        Dim aPart() As String = Regex.Split(cSQL, "('(?:[^']|'')*')") ' literals at odd places
        For i As Integer = 0 To aPart.Length - 1 Step 2
            If i < aPart.Length - 1 Then aPart(i) = Regex.Replace(aPart(i), "\bN$", "", RegexOptions.IgnoreCase)
            aPart(i) = Regex.Replace(aPart(i), "\+\s*CHAR\(39\)\s*\+", "|| CHAR(39) ||", RegexOptions.IgnoreCase)
            aPart(i) = Regex.Replace(aPart(i), "Convert\(\s*DateTime\s*,\s*NULL\s*\)", "NULL", RegexOptions.IgnoreCase)
        Next
        Return String.Join("", aPart)
    End Function

    Private Shared Function Kind(ByVal t As Type) As TypeCode
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                Return TypeCode.Int32
            Case TypeCode.UInt32, TypeCode.Int64
                Return TypeCode.Int64
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return TypeCode.Double
            Case TypeCode.Boolean, TypeCode.DateTime
                Return Type.GetTypeCode(t)
        End Select
        Return TypeCode.String
    End Function

    ' Dates that SQL Server's literals left as text ('yyyyMMdd HH:mm:ss') are read back as dates.
    Private Shared Function ReadValue(ByVal rd As SQLiteDataReader, ByVal i As Integer) As Object
        If rd.IsDBNull(i) Then Return Nothing
        Try
            Return rd.GetValue(i)
        Catch ex As FormatException
            Return DateTime.ParseExact(rd.GetString(i), New String() {"yyyyMMdd HH:mm:ss", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
        End Try
    End Function

    Private Shared Sub WriteValue(ByVal r As BinaryWriter, ByVal nKind As TypeCode, ByVal v As Object)
        If v Is Nothing Then
            r.Write(If(nKind = TypeCode.String, New Byte() {&HFF, &HFF}, New Byte() {0}))
            Return
        End If
        Select Case nKind
            Case TypeCode.Int32
                r.Write(CByte(4))
                r.Write(CInt(v))
            Case TypeCode.Int64
                r.Write(CByte(8))
                r.Write(CLng(v))
            Case TypeCode.Double
                r.Write(CByte(8))
                r.Write(CDbl(v))
            Case TypeCode.Boolean
                r.Write(New Byte() {1, If(CBool(v), 1, 0)})
            Case TypeCode.DateTime ' days since 1900-01-01 and 1/300 seconds
                Dim d As DateTime = CDate(v)
                r.Write(CByte(8))
                r.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                r.Write(CInt(d.TimeOfDay.Ticks * 3 \ 100000))
            Case Else
                Dim b() As Byte = Encoding.Unicode.GetBytes(Left(CStr(v), 4000))
                r.Write(CUShort(b.Length))
                r.Write(b)
        End Select
    End Sub

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal nStatus As Integer, ByVal nCmd As Integer, ByVal nRows As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(nStatus))
        w.Write(CUShort(nCmd))
        w.Write(Math.Max(nRows, 0))
    End Sub

    ' ERROR: number, state, class 16 (a user's error), message, server, procedure, line.
    Private Shared Sub ErrorToken(ByVal w As BinaryWriter, ByVal nNumber As Integer, ByVal cMessage As String)
        Dim b As BinaryWriter = Body()
        b.Write(nNumber)
        b.Write(New Byte() {1, 16})
        b.Write(CUShort(cMessage.Length))
        b.Write(Encoding.Unicode.GetBytes(cMessage))
        BVarChar(b, "TdsServer stand-in")
        BVarChar(b, "")
        b.Write(1I)
        Token(w, &HAA, b)
    End Sub

    Private Shared Function Body() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    ' A token with a USHORT length before its body.
    Private Shared Sub Token(ByVal w As BinaryWriter, ByVal nToken As Byte, ByVal b As BinaryWriter)
        Dim a() As Byte = CType(b.BaseStream, MemoryStream).ToArray()
        w.Write(nToken)
        w.Write(CUShort(a.Length))
        w.Write(a)
    End Sub

    Private Shared Sub BVarChar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Class

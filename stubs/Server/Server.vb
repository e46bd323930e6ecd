' Stand-ins for the vendor's servers, so that External can be tried and tested on this machine:
' - its SQL Server (example/App.config: db.example, port 1433): enough of TDS for Mono's
'   System.Data.SqlClient to run DeSoft_spGetApplicationLatestVersion(@ApplicationID) and
'   DeSoft_spGetApplicationDownloadsPageUrl(@ApplicationID, @Version) against the applications in
'   the data file named by the first argument (a line each: id,latest version,downloads page URL);
'   any other procedure gets an error.
' - its web site (Helpers.ConnectionAvailable and the downloads page: www.vendor.example, port 80):
'   every request gets 200 and a page naming the path asked for, and is written to the console.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Server

    Private ReadOnly Procedures() As String = {"DeSoft_spGetApplicationLatestVersion", "DeSoft_spGetApplicationDownloadsPageUrl"}
    ' Latin1_General_CI_AS
    Private ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Applications As New Dictionary(Of Integer, String())

    Sub Main(ByVal args() As String)
        For Each line As String In File.ReadAllLines(args(0))
            Dim fields() As String = line.Split(","c)
            If fields.Length = 3 Then Applications(CInt(fields(0))) = fields
        Next

        Dim web As New HttpListener()
        web.Prefixes.Add("http://www.vendor.example/")
        web.Start()
        Start(Sub() ServeWeb(web))

        Dim database As New TcpListener(IPAddress.Loopback, 1433)
        database.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, web site stand-in on http://www.vendor.example/")
        Do
            Dim client As TcpClient = database.AcceptTcpClient()
            Start(Sub() ServeDatabase(client))
        Loop
    End Sub

    Private Sub Start(ByVal work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub ServeWeb(ByVal web As HttpListener)
        Do
            Dim context As HttpListenerContext = web.GetContext()
            Console.WriteLine(context.Request.HttpMethod & " " & context.Request.RawUrl)
            Dim page() As Byte = Encoding.UTF8.GetBytes("<html><body><h1>" & WebUtility.HtmlEncode(context.Request.RawUrl) & "</h1></body></html>")
            context.Response.ContentType = "text/html"
            context.Response.ContentLength64 = page.Length
            context.Response.OutputStream.Write(page, 0, page.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Sub ServeDatabase(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim type As Byte
            Dim message() As Byte = ReadMessage(stream, type)
            Do Until message Is Nothing
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
                        Send(stream, New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                                 14, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                    Case &H10 ' LOGIN7
                        ' In this stub every LOGIN7 is acknowledged without reading the user,
                        ' password or database in it, so any login succeeds, unlike SQL Server,
                        ' which rejects a login it cannot authenticate.
                        Send(stream, LoginResponse())
                    Case &H3 ' RPC
                        Send(stream, RpcResponse(message))
                    Case Else
                        ' Any other message, a SQL batch for one, gets a bare DONE here and
                        ' nothing is run, whereas SQL Server would run the batch and return its
                        ' results.
                        Send(stream, Tokens(Sub(w) WriteDone(w, 0, 0)))
                End Select
                message = ReadMessage(stream, type)
            Loop
        End Using
    End Sub

    ' A message is one or more packets, each with an 8-byte header: type, status (1 = last),
    ' big-endian length, SPID, packet id, window.
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFull(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim count As Integer = 0
        Try
            Do While count < buffer.Length
                Dim read As Integer = stream.Read(buffer, count, buffer.Length - count)
                If read = 0 Then Return False
                count += read
            Loop
        Catch ex As IOException
            Return False
        End Try
        Return True
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim length As Integer = data.Length + 8
        ' In this stub each reply goes out as one packet marked last, whatever its size, while SQL
        ' Server splits a reply into packets of the negotiated packet size.
        stream.Write(New Byte() {4, 1, CByte(length >> 8), CByte(length And 255), 0, 0, 1, 0}, 0, 8)
        stream.Write(data, 0, data.Length)
    End Sub

    Private Function Tokens(ByVal write As Action(Of BinaryWriter)) As Byte()
        Dim data As New MemoryStream()
        write(New BinaryWriter(data, Encoding.Unicode))
        Return data.ToArray()
    End Function

    Private Function LoginResponse() As Byte()
        Return Tokens(Sub(w)
                          Dim name() As Byte = Encoding.Unicode.GetBytes("Stand-in")
                          Dim size() As Byte = Encoding.Unicode.GetBytes("4096")
                          ' LOGINACK: interface, TDS version, program name, program version
                          w.Write(CByte(&HAD)) : w.Write(CShort(10 + name.Length))
                          w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length / 2)}) : w.Write(name) : w.Write(New Byte() {1, 0, 0, 0})
                          ' ENVCHANGE: packet size, new and old
                          w.Write(CByte(&HE3)) : w.Write(CShort(3 + 2 * size.Length))
                          w.Write(New Byte() {4, 4}) : w.Write(size) : w.Write(CByte(4)) : w.Write(size)
                          ' ENVCHANGE: SQL collation, new and old
                          w.Write(CByte(&HE3)) : w.Write(CShort(8))
                          w.Write(New Byte() {7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                          WriteDone(w, 0, 0)
                      End Sub)
    End Function

    ' ALL_HEADERS, the procedure's name, option flags, then each parameter: name, status, type, value.
    Private Function RpcResponse(ByVal message() As Byte) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim procedure As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16()
        Dim parameters As New Dictionary(Of String, Object)
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Select Case r.ReadByte()
                Case &H26 ' INTN
                    r.ReadByte()
                    parameters(name) = If(r.ReadByte() = 4, CObj(r.ReadInt32()), Nothing)
                Case &HE7 ' NVARCHAR
                    r.ReadUInt16() : r.ReadBytes(5)
                    Dim length As Integer = r.ReadUInt16()
                    parameters(name) = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                ' A parameter of any type other than INTN or NVARCHAR ends the parse in this stub,
                ' dropping it and every parameter after it, whereas SQL Server accepts every RPC
                ' parameter type.
                Case Else
                    Exit Do
            End Select
        Loop

        Dim column As Integer = Array.IndexOf(Procedures, procedure) + 1
        Return Tokens(Sub(w)
                          If column = 0 OrElse Not parameters.ContainsKey("@ApplicationID") Then
                              WriteError(w, "Could not find stored procedure '" & procedure & "' taking @ApplicationID.")
                              WriteDone(w, 2, 0)
                              Return
                          End If
                          ' COLMETADATA: one NVARCHAR(4000) column
                          Dim title() As Byte = Encoding.Unicode.GetBytes("Value")
                          w.Write(New Byte() {&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F}) : w.Write(Collation)
                          w.Write(CByte(title.Length / 2)) : w.Write(title)
                          Dim fields() As String = Nothing
                          If Applications.TryGetValue(CInt(parameters("@ApplicationID")), fields) Then
                              Dim value() As Byte = Encoding.Unicode.GetBytes(fields(column))
                              w.Write(CByte(&HD1)) : w.Write(CUShort(value.Length)) : w.Write(value)
                          End If
                          WriteDone(w, &H10, If(fields Is Nothing, 0, 1))
                      End Sub)
    End Function

    Private Sub WriteError(ByVal w As BinaryWriter, ByVal text As String)
        Dim message() As Byte = Encoding.Unicode.GetBytes(text)
        w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + message.Length + 1 + 1 + 4))
        w.Write(2812) : w.Write(New Byte() {62, 16}) : w.Write(CShort(text.Length)) : w.Write(message)
        w.Write(New Byte() {0, 0}) : w.Write(1)
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As Short, ByVal rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CShort(0)) : w.Write(rows)
    End Sub

End Module

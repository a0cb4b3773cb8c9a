''' <summary>
''' Stands in for SQL Server, which can't be had here: a TDS listener on 127.0.0.1 that answers the
''' part of the protocol that Mono's System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7
''' with any login, SQL batches) and hands each batch on to a SQLite file. Every column goes back as
''' NVARCHAR. Started as: mono SqlServer.exe &lt;sqlite file&gt; &lt;port&gt;
''' </summary>
Public Class TdsListener
  Implements IDisposable

  Private ReadOnly _database As String
  Private ReadOnly _listener As TcpListener

  Public Shared Sub Main(ByVal args() As String)
    Using server As New TdsListener(args(0), CInt(args(1)))
      Console.WriteLine("Listening on 127.0.0.1," & server.Port)
      Thread.Sleep(Timeout.Infinite)
    End Using
  End Sub

  Public Sub New(ByVal database As String, ByVal port As Integer)
    _database = database
    _listener = New TcpListener(IPAddress.Loopback, port)
    _listener.Start()
    Dim accept As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
    accept.Start()
  End Sub

  Public ReadOnly Property Port As Integer
    Get
      Return CType(_listener.LocalEndpoint, IPEndPoint).Port
    End Get
  End Property

  Public Sub Dispose() Implements IDisposable.Dispose
    _listener.Stop()
  End Sub

  Private Sub AcceptClients()
    Try
      Do
        Dim client As TcpClient = _listener.AcceptTcpClient()
        Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
        worker.Start()
      Loop
    Catch ex As SocketException ' the listener was stopped
    End Try
  End Sub

  Private Sub Serve(ByVal client As TcpClient)
    Try
      Using stream As NetworkStream = client.GetStream(), db As New SqliteConnection("Data Source=" & _database)
        db.Open()
        Dim type As Byte
        Dim message() As Byte = ReadMessage(stream, type)
        Do While message IsNot Nothing
          Dim reply As New MemoryStream
          Dim w As New BinaryWriter(reply, Encoding.Unicode)
          Select Case type
            Case &H12 ' PRELOGIN: VERSION (6 bytes at 11), ENCRYPTION (1 byte at 17) = not supported
              w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 0, 0, 0, 0, 0, 0, 2})
            Case &H10 ' LOGIN7: any login is accepted
              w.Write(CByte(&HAD))
              w.Write(CShort(1 + 4 + 1 + 2 * "SqlServer".Length + 4))
              w.Write(New Byte() {1, &H74, 0, 0, 4})
              WriteBVarChar(w, "SqlServer")
              w.Write(New Byte() {1, 0, 0, 0})
              WriteDone(w, 0, 0)
            Case &H1 ' SQL batch: the SQL follows ALL_HEADERS, whose first u32 is their length
              Dim skip As Integer = BitConverter.ToInt32(message, 0)
              RunBatch(db, Encoding.Unicode.GetString(message, skip, message.Length - skip), w)
          End Select
          WritePackets(stream, reply.ToArray())
          message = ReadMessage(stream, type)
        Loop
      End Using
    Catch ex As IOException ' the client dropped the connection
    End Try
  End Sub

  Private Shared Sub RunBatch(ByVal db As SqliteConnection, ByVal sql As String, ByVal w As BinaryWriter)
    Try
      Using com As New SqliteCommand(sql, db), rs As SqliteDataReader = com.ExecuteReader()
        Dim count As Long = rs.RecordsAffected
        If rs.FieldCount > 0 Then
          count = 0
          w.Write(CByte(&H81))
          w.Write(CShort(rs.FieldCount))
          For i As Integer = 0 To rs.FieldCount - 1
            ' user type, flags (nullable), NVARCHAR of 8000 bytes, collation, name
            w.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            WriteBVarChar(w, rs.GetName(i))
          Next
          Do While rs.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To rs.FieldCount - 1
              If rs.IsDBNull(i) Then
                w.Write(UShort.MaxValue)
              Else
                Dim value As String = Convert.ToString(rs.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                w.Write(CShort(2 * value.Length))
                w.Write(value.ToCharArray())
              End If
            Next
            count += 1
          Loop
        End If
        WriteDone(w, &H10, count)
      End Using
    Catch ex As SqliteException
      w.Write(CByte(&HAA))
      w.Write(CShort(4 + 1 + 1 + 2 + 2 * ex.Message.Length + 1 + 2 * "SqlServer".Length + 1 + 4))
      w.Write(50000) ' number
      w.Write(New Byte() {1, 16}) ' state, class
      w.Write(CShort(ex.Message.Length))
      w.Write(ex.Message.ToCharArray())
      WriteBVarChar(w, "SqlServer")
      WriteBVarChar(w, "")
      w.Write(0) ' line
      WriteDone(w, 2, 0)
    End Try
  End Sub

  Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal s As String)
    w.Write(CByte(s.Length))
    w.Write(s.ToCharArray())
  End Sub

  Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal status As Short, ByVal count As Long)
    w.Write(CByte(&HFD))
    w.Write(status)
    w.Write(CShort(0))
    w.Write(count)
  End Sub

  ''' <summary>Reads the packets of one message and returns their bodies; Nothing at the end.</summary>
  Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
    Dim message As New MemoryStream
    Dim header(7) As Byte
    Do
      If Not ReadFully(stream, header) Then Return Nothing
      type = header(0)
      Dim body(header(2) * 256 + header(3) - 9) As Byte
      If Not ReadFully(stream, body) Then Return Nothing
      message.Write(body, 0, body.Length)
    Loop Until (header(1) And 1) = 1
    Return message.ToArray()
  End Function

  Private Shared Function ReadFully(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
    Dim read As Integer = 0
    Do While read < buffer.Length
      Dim n As Integer = stream.Read(buffer, read, buffer.Length - read)
      If n = 0 Then Return False
      read += n
    Loop
    Return True
  End Function

  ''' <summary>Sends data as a reply message (type 4) in packets of at most 4096 bytes.</summary>
  Private Shared Sub WritePackets(ByVal stream As Stream, ByVal data() As Byte)
    Dim offset As Integer = 0
    Dim id As Integer = 1
    Do
      Dim size As Integer = Math.Min(4088, data.Length - offset)
      Dim last As Byte = If(offset + size = data.Length, CByte(1), CByte(0))
      stream.Write(New Byte() {4, last, CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, CByte(id Mod 256), 0}, 0, 8)
      stream.Write(data, offset, size)
      offset += size
      id += 1
    Loop Until offset = data.Length
  End Sub
End Class

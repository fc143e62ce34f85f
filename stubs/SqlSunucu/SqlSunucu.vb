' SqlSunucu: a small stand-in for Microsoft SQL Server, for tests and tries only. It speaks the
' part of TDS 7.4 that System.Data.SqlClient needs for garriTec's calls, on a loopback port, and
' hands each batch to SQLite: every database name of a login is its own file in the given folder.
Public Class SqlSunucu
    Private ReadOnly klasor As String
    Private ReadOnly dinleyici As TcpListener

    Public Sub New(port As Integer, klasor As String)
        Me.klasor = klasor
        dinleyici = New TcpListener(IPAddress.Loopback, port)
        dinleyici.Start()
        Call New Threading.Thread(AddressOf Dinle) With {.IsBackground = True}.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(dinleyici.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ' Start: SqlSunucu.exe PORT FOLDER
    Shared Sub Main(args As String())
        Console.WriteLine("SqlSunucu 127.0.0.1," & New SqlSunucu(CInt(args(0)), args(1)).Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub Dinle()
        Do
            Dim ag = dinleyici.AcceptTcpClient().GetStream()
            Call New Threading.Thread(Sub() Baglanti(ag)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Baglanti(ag As Stream)
        Dim db As SqliteConnection = Nothing
        Try
            Do
                Dim tip As Integer, m = MesajOku(ag, tip)
                Dim ms As New MemoryStream, w As New BinaryWriter(ms)
                Select Case tip
                    Case &H12 ' PRELOGIN: VERSION, then ENCRYPTION 2 (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: the database name's offset and length stand at 68
                        Dim ad = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
                        db = New SqliteConnection("Data Source=" & Path.Combine(klasor, ad & ".db"))
                        db.Open()
                        w.Write(CByte(&HAD)) ' LOGINACK, TDS 7.4
                        w.Write(CShort(28))
                        w.Write(New Byte() {1, &H74, 0, 0, 4})
                        Metin(w, "SqlSunucu")
                        w.Write(&HF)
                        Done(w, 0, 0, 0)
                    Case 1 ' SQL_BATCH: ALL_HEADERS, then the text
                        Calistir(w, db, Encoding.Unicode.GetString(m, BitConverter.ToInt32(m, 0), m.Length - BitConverter.ToInt32(m, 0)))
                End Select
                Gonder(ag, ms.ToArray())
            Loop
        Catch
        Finally
            db?.Dispose()
            ag.Dispose()
        End Try
    End Sub

    Private Shared Sub Calistir(w As BinaryWriter, db As SqliteConnection, sql As String)
        sql = Regex.Replace(sql, "^\s*set\s+dateformat\s+\w+", "", RegexOptions.IgnoreCase)
        Try
            ' one statement at each semicolon that stands outside quotes
            For Each cumle In Regex.Split(sql, ";(?=(?:[^']*'[^']*')*[^']*$)").Where(Function(c) c.Trim() <> "")
                Using cmd As New SqliteCommand(cumle, db), r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Sonuc(w, r)
                    Else
                        ' the count, with INSERT's, DELETE's or UPDATE's own command code
                        Dim k = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, cumle.Trim().Split()(0).ToUpperInvariant())
                        Done(w, If(k < 0, 1, &H11), If(k < 0, 0, &HC3 + k), r.RecordsAffected)
                    End If
                End Using
            Next
            Done(w, 0, 0, 0)
        Catch ex As Exception
            w.Write(CByte(&HAA)) ' ERROR 50000, state 1, class 16
            w.Write(CShort(ex.Message.Length * 2 + 32))
            w.Write(50000)
            w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length))
            w.Write(Encoding.Unicode.GetBytes(ex.Message))
            Metin(w, "SqlSunucu")
            w.Write(New Byte() {0, 1, 0, 0, 0})
            Done(w, 2, 0, 0)
        End Try
    End Sub

    Private Shared Sub Sonuc(w As BinaryWriter, r As SqliteDataReader)
        Dim n = r.FieldCount, satirlar As New List(Of Object())
        While r.Read()
            Dim s(n - 1) As Object
            r.GetValues(s)
            satirlar.Add(s)
        End While
        ' COLMETADATA: a column's first value that is not NULL makes it INTN, FLTN or NVARCHAR
        Dim tur(n - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CShort(n))
        For i = 0 To n - 1
            Dim j = i, v = satirlar.Select(Function(s) s(j)).FirstOrDefault(Function(d) Not IsDBNull(d))
            Dim k = If(v Is Nothing, 0, Type.GetTypeCode(v.GetType()))
            tur(i) = If(k >= 5 And k <= 12, &H26, If(k >= 13 And k <= 15, &H6D, &HE7))
            ' user type, flags (nullable), type; INTN and FLTN of 8 bytes, NVARCHAR(4000) with its collation
            w.Write(New Byte() {0, 0, 0, 0, 1, 0, tur(i), If(tur(i) = &HE7, &H40, 8)})
            If tur(i) = &HE7 Then w.Write(New Byte() {&H1F, 9, 4, &HD0, 0, &H34})
            Metin(w, r.GetName(i))
        Next
        For Each s In satirlar
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                If tur(i) = &HE7 Then
                    Dim b = If(IsDBNull(s(i)), Nothing, Encoding.Unicode.GetBytes(s(i).ToString()))
                    w.Write(CShort(If(b Is Nothing, -1, b.Length)))
                    If b IsNot Nothing Then w.Write(b)
                ElseIf IsDBNull(s(i)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If tur(i) = &H26 Then w.Write(Convert.ToInt64(s(i))) Else w.Write(Convert.ToDouble(s(i)))
                End If
            Next
        Next
        Done(w, &H11, &HC1, satirlar.Count)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, durum As Short, komut As Short, sayi As Long)
        w.Write(CByte(&HFD))
        w.Write(durum)
        w.Write(komut)
        w.Write(sayi)
    End Sub

    Private Shared Sub Metin(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Function MesajOku(ag As Stream, ByRef tip As Integer) As Byte()
        Dim ms As New MemoryStream, b(7) As Byte
        Do
            Oku(ag, b)
            tip = b(0)
            Dim p(b(2) * 256 + b(3) - 9) As Byte
            Oku(ag, p)
            ms.Write(p, 0, p.Length)
        Loop Until (b(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Private Shared Sub Oku(ag As Stream, b As Byte())
        Dim i = 0
        While i < b.Length
            Dim k = ag.Read(b, i, b.Length - i)
            If k = 0 Then Throw New EndOfStreamException()
            i += k
        End While
    End Sub

    ' Packets of at most 4096 bytes, the last one marked end of message.
    Private Shared Sub Gonder(ag As Stream, veri As Byte())
        Dim i = 0, son = False
        Do
            Dim n = Math.Min(4088, veri.Length - i)
            son = i + n = veri.Length
            ag.Write(New Byte() {4, If(son, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            ag.Write(veri, i, n)
            i += n
        Loop Until son
    End Sub
End Class

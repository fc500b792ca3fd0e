''' <summary>
''' Stand-in for SQL Server, not the real one: it listens on 127.0.0.1:1433, speaks the part of
''' TDS 7.4 that System.Data.SqlClient uses here, and keeps the database in a SQLite file. It
''' turns the few T-SQL forms of the project's SQL into SQLite's; procedures are kept in the
''' table _Proceduri. Usage: SqlServer &lt;database file&gt; [script.sql ...]
''' </summary>
Public Module Server

    Private mvarFisier As String
    ' Colatia trimisa la login si cu fiecare coloana text.
    Private ReadOnly Colatie As Byte() = {9, 4, &HD0, 0, &H34}
    ''' <summary>
    ''' The same transaction descriptor goes out for every transaction on every connection, while
    ''' SQL Server gives each transaction its own.
    ''' </summary>
    Private ReadOnly Descriptor As Byte() = {8, 1, 0, 0, 0, 0, 0, 0, 0}

    Public Sub Main(ByVal args() As String)
        Start(args(0), args.Skip(1).ToArray)
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Creates the file from the scripts (batches split at GO lines) when it is new, then
    ''' returns once the server listens.
    ''' </summary>
    Public Sub Start(ByVal fisier As String, ByVal ParamArray scripturi() As String)
        Dim nou As Boolean = Not File.Exists(fisier)
        mvarFisier = fisier
        Using conn As SqliteConnection = Deschide()
            Executa(conn, "CREATE TABLE IF NOT EXISTS _Proceduri (Nume TEXT PRIMARY KEY, Corp TEXT)", Nothing, Nothing, 0)
            For Each script As String In If(nou, scripturi, {})
                For Each lot As String In Regex.Split(File.ReadAllText(script), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If lot.Trim <> "" AndAlso Not Executa(conn, lot, Nothing, Nothing, 0) Then Throw New InvalidDataException(script)
                Next
            Next
        End Using
        Dim ascultator As New TcpListener(IPAddress.Loopback, 1433)
        ascultator.Start()
        Dim fir As New Threading.Thread(Sub()
                                            Do
                                                Dim client As TcpClient = ascultator.AcceptTcpClient
                                                Dim t As New Threading.Thread(Sub() Serveste(client))
                                                t.IsBackground = True
                                                t.Start()
                                            Loop
                                        End Sub)
        fir.IsBackground = True
        fir.Start()
    End Sub

    Private Function Deschide() As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & mvarFisier)
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' One client connection: one request message in, one reply out, until it closes.
    ''' </summary>
    Private Sub Serveste(ByVal client As TcpClient)
        Try
            Using s As NetworkStream = client.GetStream, conn As SqliteConnection = Deschide()
                Do
                    Dim tip As Byte
                    Dim corp As Byte() = Citeste(s, tip)
                    Dim r As New BinaryReader(New MemoryStream(corp))
                    Dim w As New BinaryWriter(New MemoryStream)
                    Select Case tip
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (nu), INSTOPT, THREADID, MARS
                            w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                                15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            ' No user name or password is checked, and any database name is
                            ' accepted and echoed back; SQL Server would refuse a bad login or an
                            ' unknown database.
                            Dim baza As String = Encoding.Unicode.GetString(corp, BitConverter.ToUInt16(corp, 68), BitConverter.ToUInt16(corp, 70) * 2)
                            Dim ack As Byte() = New Byte() {1, &H74, 0, 0, 4}.Concat(BVarchar("SqlServer")).Concat({15, 0, 0, 0}).ToArray
                            w.Write(CByte(&HAD)) : w.Write(CUShort(ack.Length)) : w.Write(ack)
                            EnvChange(w, 1, BVarchar(baza), BVarchar(""))
                            EnvChange(w, 4, BVarchar("4096"), BVarchar("4096"))
                            EnvChange(w, 7, New Byte() {5}.Concat(Colatie).ToArray, {0})
                            Gata(w, &HFD, 0, 0)
                        Case &H1 ' SQL batch
                            r.ReadBytes(r.ReadInt32 - 4)
                            Executa(conn, Encoding.Unicode.GetString(r.ReadBytes(corp.Length)), Nothing, w, &HFD)
                        Case &H3 ' RPC sp_executesql
                            r.ReadBytes(r.ReadInt32 - 4)
                            r.ReadBytes(6)
                            Dim nume As New List(Of String), valori As New List(Of Object)
                            While r.BaseStream.Position < r.BaseStream.Length
                                nume.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte * 2)))
                                r.ReadByte()
                                valori.Add(Parametru(r))
                            End While
                            Dim parametri As New Dictionary(Of String, Object)
                            ' The procedure id and the parameter declarations are skipped, so any
                            ' RPC runs as sp_executesql and no output parameters are returned.
                            For i As Integer = 2 To nume.Count - 1
                                parametri(nume(i)) = valori(i)
                            Next
                            Executa(conn, CStr(valori(0)), parametri, w, &HFF)
                            w.Write(CByte(&H79)) : w.Write(0)
                            Gata(w, &HFE, 0, 0)
                        Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback
                            r.ReadBytes(r.ReadInt32 - 4)
                            Dim cerere As UShort = r.ReadUInt16
                            ' The transaction name and isolation level in the request are ignored,
                            ' unlike SQL Server, which keeps the name and applies the level.
                            If Executa(conn, If(cerere = 5, "BEGIN", If(cerere = 7, "COMMIT", "ROLLBACK")), Nothing, Nothing, 0) Then
                                If cerere = 5 Then EnvChange(w, 8, Descriptor, {0}) Else EnvChange(w, If(cerere = 7, 9, 10), {0}, Descriptor)
                                Gata(w, &HFD, 0, 0)
                            Else
                                Eroare(w, "The transaction request failed.", &HFD)
                            End If
                    End Select
                    Trimite(s, CType(w.BaseStream, MemoryStream).ToArray)
                Loop
            End Using
        Catch ex As Exception
            ' clientul a inchis conexiunea sau a trimis ceva ce nu stim citi
        End Try
    End Sub

    ''' <summary>
    ''' Reads one client message, whose body may span several packets.
    ''' </summary>
    Private Function Citeste(ByVal s As Stream, ByRef tip As Byte) As Byte()
        Dim corp As New MemoryStream
        Dim antet(7) As Byte
        Do
            s.ReadExactly(antet)
            tip = antet(0)
            Dim bucata(antet(2) * 256 + antet(3) - 9) As Byte
            s.ReadExactly(bucata)
            corp.Write(bucata)
        Loop Until (antet(1) And 1) = 1
        Return corp.ToArray
    End Function

    ''' <summary>
    ''' Sends a reply in packets of type 4 of at most 4096 bytes.
    ''' </summary>
    Private Sub Trimite(ByVal s As Stream, ByVal continut As Byte())
        Dim pozitie As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, continut.Length - pozitie)
            Dim ultimul As Boolean = pozitie + n = continut.Length
            s.Write({4, CByte(If(ultimul, 1, 0)), CByte((n + 8) \ 256), CByte((n + 8) Mod 256), 0, 0, 1, 0})
            s.Write(continut, pozitie, n)
            pozitie += n
            If ultimul Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' One RPC parameter value: INTN or NVARCHAR, the latter also as nvarchar(max).
    ''' </summary>
    Private Function Parametru(ByVal r As BinaryReader) As Object
        If r.ReadByte = &H26 Then
            r.ReadByte()
            Select Case r.ReadByte
                Case 0 : Return DBNull.Value
                Case 4 : Return r.ReadInt32
                Case Else : Return r.ReadInt64
            End Select
        End If
        Dim maxim As UShort = r.ReadUInt16
        r.ReadBytes(5)
        If maxim <> &HFFFF Then
            Dim lungime As UShort = r.ReadUInt16
            Return If(lungime = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(r.ReadBytes(lungime))))
        End If
        If r.ReadUInt64 = UInt64.MaxValue Then Return DBNull.Value
        Dim text As New MemoryStream
        Dim bucata As Integer
        Do
            bucata = r.ReadInt32
            text.Write(r.ReadBytes(bucata))
        Loop While bucata > 0
        Return Encoding.Unicode.GetString(text.ToArray)
    End Function

    ''' <summary>
    ''' Runs a statement on SQLite and writes its result sets and the closing DONE of kind
    ''' tipGata (nothing when w is Nothing); a failure becomes an ERROR token. Returns success.
    ''' </summary>
    Private Function Executa(ByVal conn As SqliteConnection, ByVal sql As String, ByVal parametri As Dictionary(Of String, Object), ByVal w As BinaryWriter, ByVal tipGata As Byte) As Boolean
        Try
            sql = Regex.Replace(sql, "INT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "INTEGER", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "SCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
            ' Only procedures without parameters are kept, and EXEC must name one alone, unlike
            ' SQL Server, which takes parameters in both.
            Dim m As Match = Regex.Match(sql, "\bCREATE\s+PROCEDURE\s+(\w+)\s+AS\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                sql = "INSERT OR REPLACE INTO _Proceduri (Nume, Corp) VALUES (@Nume, @Corp)"
                parametri = New Dictionary(Of String, Object) From {{"@Nume", m.Groups(1).Value.ToUpper}, {"@Corp", m.Groups(2).Value}}
            ElseIf Regex.IsMatch(sql, "^\s*EXEC(UTE)?\s+\w+\s*;?\s*$", RegexOptions.IgnoreCase) Then
                Using cmd As SqliteCommand = conn.CreateCommand
                    cmd.CommandText = "SELECT Corp FROM _Proceduri WHERE Nume = @Nume"
                    cmd.Parameters.AddWithValue("@Nume", Regex.Match(sql, "\w+\s*;?\s*$").Value.Trim(" "c, ";"c).ToUpper)
                    Dim corp As Object = cmd.ExecuteScalar
                    If corp Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure.")
                    sql = CStr(corp)
                End Using
            End If
            Using cmd As SqliteCommand = conn.CreateCommand
                cmd.CommandText = sql
                If parametri IsNot Nothing Then
                    For Each p As KeyValuePair(Of String, Object) In parametri
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Using r As SqliteDataReader = cmd.ExecuteReader
                    Do
                        If r.FieldCount > 0 Then Rezultat(r, w, tipGata)
                    Loop While r.NextResult
                    ' A statement that returns no rows gets no DONE of its own, and the batch
                    ' closes with one DONE; SQL Server sends one per statement.
                    If w IsNot Nothing Then Gata(w, tipGata, &H10, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
            Return True
        Catch ex As Exception
            If w IsNot Nothing Then Eroare(w, ex.Message, tipGata)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' COLMETADATA and the rows of one result set; a column is text if any value is text, else
    ''' a float if any value is one, else a 64-bit integer.
    ''' </summary>
    Private Sub Rezultat(ByVal r As SqliteDataReader, ByVal w As BinaryWriter, ByVal tipGata As Byte)
        Dim randuri As New List(Of Object())
        While r.Read
            Dim valori(r.FieldCount - 1) As Object
            r.GetValues(valori)
            randuri.Add(valori)
        End While
        If w Is Nothing Then Return
        ' Column types come from the values rather than declared types: an empty result set
        ' reports every column as bigint, where SQL Server sends the declared types.
        Dim tipuri(r.FieldCount - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For c As Integer = 0 To r.FieldCount - 1
            For Each rand As Object() In randuri
                If TypeOf rand(c) Is Double Then tipuri(c) = Math.Max(tipuri(c), 1)
                If TypeOf rand(c) Is String Then tipuri(c) = 2
            Next
            w.Write(0) : w.Write(CUShort(9))
            Select Case tipuri(c)
                Case 0 : w.Write(New Byte() {&H26, 8})
                Case 1 : w.Write(New Byte() {&H6D, 8})
                Case 2 : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Colatie)
            End Select
            w.Write(BVarchar(r.GetName(c)))
        Next
        For Each rand As Object() In randuri
            w.Write(CByte(&HD1))
            For c As Integer = 0 To r.FieldCount - 1
                If rand(c) Is DBNull.Value Then
                    If tipuri(c) = 2 Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
                ElseIf tipuri(c) = 2 Then
                    Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(rand(c)))
                    w.Write(CUShort(text.Length)) : w.Write(text)
                Else
                    w.Write(CByte(8))
                    If tipuri(c) = 1 Then w.Write(Convert.ToDouble(rand(c))) Else w.Write(Convert.ToInt64(rand(c)))
                End If
            Next
        Next
        Gata(w, tipGata, 1, 0)
    End Sub

    Private Sub Eroare(ByVal w As BinaryWriter, ByVal mesaj As String, ByVal tipGata As Byte)
        Dim e As New BinaryWriter(New MemoryStream)
        ' Every error goes out as number 50000, state 1, class 16, whatever failed, whereas SQL
        ' Server reports the specific error number.
        e.Write(50000) : e.Write(CByte(1)) : e.Write(CByte(16))
        e.Write(CUShort(mesaj.Length)) : e.Write(Encoding.Unicode.GetBytes(mesaj))
        e.Write(BVarchar("SqlServer")) : e.Write(BVarchar("")) : e.Write(0)
        Dim token As Byte() = CType(e.BaseStream, MemoryStream).ToArray
        w.Write(CByte(&HAA)) : w.Write(CUShort(token.Length)) : w.Write(token)
        Gata(w, tipGata, 2, 0)
    End Sub

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal tip As Byte, ByVal nou As Byte(), ByVal vechi As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + nou.Length + vechi.Length))
        w.Write(tip) : w.Write(nou) : w.Write(vechi)
    End Sub

    ''' <summary>
    ''' DONE, DONEPROC or DONEINPROC: status 0x10 count valid, 0x01 more, 0x02 error.
    ''' </summary>
    Private Sub Gata(ByVal w As BinaryWriter, ByVal tip As Byte, ByVal stare As UShort, ByVal numar As Long)
        w.Write(tip) : w.Write(stare) : w.Write(0US) : w.Write(numar)
    End Sub

    Private Function BVarchar(ByVal text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray
    End Function

End Module

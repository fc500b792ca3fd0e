''' <summary>
''' The program's jobs against the SQL Server stand-in, started once on a new temporary
''' database. The tests share it, so they stay in this one class and run one after another;
''' each imports its own copy of the data, with its own date in the headers.
''' </summary>
Public Class TesteImport

    Private Shared ReadOnly Dosar As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))

    Shared Sub New()
        Directory.CreateDirectory(Dosar)
        SqlServer.Server.Start(Path.Combine(Dosar, "VELLELOR.db"), Path.Combine(AppContext.BaseDirectory, "VELLELOR.sql"))
    End Sub

    <Fact>
    Public Sub ImportStocheazaMesajele()
        Dim ultim As Integer = CInt(Interogare("SELECT COALESCE(MAX(Id), 0) FROM Dictionar")(0))
        Dim xImport As New IHSReader(Copie("VISTAOTD1.ihs", "VISTAOTD1.ihs", "20261201", "20250101"))
        Assert.True(xImport.ReadIHS)
        Assert.True(xImport.Actualizat)
        ' Parintele numarat de la inceputul importului (0 = fara parinte), capitolul, descrierea.
        Assert.Equal({"0|1|", "1|2|Comanda 1", "2|3|Filtru ulei", "2|3|Bujie", "0|1|", "5|2|Comanda 2", "6|3|Stergator"},
                     Interogare("SELECT CASE WHEN IdDictionarParinte = 0 THEN 0 ELSE IdDictionarParinte - @p0 END, IdCapitol, Descriere FROM Dictionar WHERE Id > @p0 ORDER BY Id", ultim))
        ' OBSERVATII din linia D11 sta pe randul liniei D10 pe care o continua.
        Assert.Equal({"Livrare urgenta"}, Interogare("SELECT Valoare FROM DictionarProprietati WHERE IdDictionar = @p0 AND IdProprietate = 18", ultim + 3))
    End Sub

    <Fact>
    Public Sub AcelasiFisierNuAdaugaNimic()
        Dim cale As String = Copie("VISTAOTD1.ihs", "VISTAOTD1.ihs", "20261201", "20250202")
        Assert.True(New IHSReader(cale).ReadIHS)
        Dim randuri As String() = Interogare("SELECT COUNT(*) FROM Dictionar")
        Dim xImport As New IHSReader(cale)
        Assert.True(xImport.ReadIHS)
        Assert.False(xImport.Actualizat)
        Assert.Equal(randuri, Interogare("SELECT COUNT(*) FROM Dictionar"))
    End Sub

    <Fact>
    Public Sub IntrareaGresitaEsteRefuzata()
        Assert.Equal(0, LoadToDB.Main({}))
        Dim necunoscut As String = Copie("VISTAOTD1.ihs", "tip.ihs", "VISTAOTD1", "NECUNOSCU")
        ' Un cod de segment necunoscut dupa linia de continuare D11.
        Dim codGresit As String = Copie("VISTAOTD1.ihs", "cod.ihs", "20261201", "20250404", "D10B200", "D12B200")
        For Each cale As String In {"", Path.Combine(Dosar, "fisier.txt"), Path.Combine(Dosar, "lipsa.ihs"), necunoscut, codGresit}
            Assert.False(New IHSReader(cale).ReadIHS, cale)
        Next
    End Sub

    <Fact>
    Public Sub FisierulTaiatNuStocheazaNimic()
        Dim cale As String = Copie("VISTAOTD1.ihs", "VISTAOTD1.ihs", "20261201", "20250303")
        ' Fisierul se termina in al doilea mesaj, inainte de D99 si H99.
        File.WriteAllLines(cale, File.ReadAllLines(cale).SkipLast(2))
        Dim randuri As String() = Interogare("SELECT COUNT(*) FROM Dictionar")
        Assert.False(New IHSReader(cale).ReadIHS)
        Assert.Equal(randuri, Interogare("SELECT COUNT(*) FROM Dictionar"))
    End Sub

    <Fact>
    Public Sub PamdroActualizeazaPreturile()
        LoadToDB.Main({Copie("pamdro.ihs", "pamdro.ihs")})
        Assert.Equal({"A100|12.5", "B200|7"}, Interogare("SELECT CodPiesa, Pret FROM Piese ORDER BY CodPiesa"))
        LoadToDB.Main({Copie("pamdro.ihs", "pamdro.ihs", "20261201", "20261202", "12.50", "14.00")})
        Assert.Equal({"A100|14", "B200|7"}, Interogare("SELECT CodPiesa, Pret FROM Piese ORDER BY CodPiesa"))
        ' Jurnalul de langa program primeste fiecare rulare.
        Assert.EndsWith("Mesaj: Preturile pieselor au fost actualizate!" & Environment.NewLine, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "LoadFromVELLELOR.log")))
    End Sub

    <Fact>
    Public Sub GetPropertiesCitesteLiniaScurta()
        Dim tip As New clsTipFisier("VISTAOTD1")
        Dim xImport As New IHSReader("")
        Dim proprietati As New ArrayList
        Dim descriere As String = ""
        ' AFISARE, ultimul camp al lui D00, este taiat la cat a ramas din linie.
        xImport.GetProperties(xImport.GetSegment("D00", tip.Segmente), "D00CMD1      O'Brien", proprietati, descriere)
        ' Campurile lui D10 de dupa sfarsitul liniei lipsesc.
        xImport.GetProperties(xImport.GetSegment("D10", tip.Segmente), "D10A100", proprietati, descriere)
        Assert.Equal({"10, 'D00'", "11, 'CMD1'", "12, 'O''Brien'", "13, 'D10'", "14, 'A100'"}, proprietati.ToArray)
        Assert.Equal("O''Brien", descriere)
    End Sub

    <Fact>
    Public Sub GetSegmentCautaInToateRamurile()
        ' Doua ramuri cu copii: oricare e parcursa prima, copilul celeilalte este gasit.
        Dim segmente As New clsColSegmente
        For Each cod As String In {"A00", "B00"}
            Dim s As New clsSegment With {.Valoare = cod}
            s.Segmente.Add(cod, New clsSegment With {.Valoare = cod.Substring(0, 1) & "10"})
            segmente.Add(cod, s)
        Next
        Dim xImport As New IHSReader("")
        Assert.Equal("A10", xImport.GetSegment("A10", segmente).Valoare)
        Assert.Equal("B10", xImport.GetSegment("B10", segmente).Valoare)
    End Sub

    ''' <summary>
    ''' Copies a data file into a folder of its own, with each pair of strings replaced.
    ''' </summary>
    Private Shared Function Copie(ByVal sursa As String, ByVal nume As String, ByVal ParamArray inlocuiri() As String) As String
        Dim text As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, sursa))
        For i As Integer = 0 To inlocuiri.Length - 1 Step 2
            text = text.Replace(inlocuiri(i), inlocuiri(i + 1))
        Next
        Dim cale As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Dosar, Guid.NewGuid.ToString("N"))).FullName, nume)
        File.WriteAllText(cale, text)
        Return cale
    End Function

    ''' <summary>
    ''' Each row as its values joined by "|"; the values go in as @p0, @p1...
    ''' </summary>
    Private Shared Function Interogare(ByVal sql As String, ByVal ParamArray valori() As Object) As String()
        Dim randuri As New List(Of String)
        Using conn As New SqlClient.SqlConnection(strConnect)
            conn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, conn)
            For i As Integer = 0 To valori.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valori(i))
            Next
            Using r As SqlClient.SqlDataReader = cmd.ExecuteReader
                While r.Read
                    randuri.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(c) Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return randuri.ToArray
    End Function

End Class

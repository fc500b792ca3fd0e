''' <summary>
''' Stores one file's messages over a single connection, inside the transaction that StartTran
''' opens. A failed call logs its error and leaves StatusCode False.
''' </summary>
Public Class clsMain

    Private mvarConexiune As New SqlClient.SqlConnection(strConnect)
    Private mvarTranzactie As SqlClient.SqlTransaction

    ' Conditia pentru o proprietate a antetului, dupa numele ei; una lipsa conteaza ca ''.
    Private Const ProprietateAntet As String = " AND COALESCE((SELECT v.Valoare FROM DictionarProprietati v JOIN Proprietati p ON p.Id = v.IdProprietate WHERE v.IdDictionar = d.Id AND p.Denumire = '{0}'), '') = @{0}"

    Private mvarTranName As String
    Public Property TranName() As String
        Get
            Return mvarTranName
        End Get
        Set(ByVal value As String)
            mvarTranName = value
        End Set
    End Property

    Private mvarStatusCode As Boolean = True
    Public ReadOnly Property StatusCode() As Boolean
        Get
            Return mvarStatusCode
        End Get
    End Property

    Public ReadOnly Property InTran() As Boolean
        Get
            Return mvarTranzactie IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Setting True begins the transaction named TranName.
    ''' </summary>
    Public WriteOnly Property StartTran() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                Deschide()
                mvarTranzactie = mvarConexiune.BeginTransaction(TranName)
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the header chapter already holds a message with this date, time and dealer.
    ''' </summary>
    Public Function ExistaMesaj(ByVal data As String, ByVal ora As String, ByVal dealer As String, ByVal idCapitolT As Integer) As Boolean
        Try
            Dim cmd As SqlClient.SqlCommand = Comanda("SELECT COUNT(*) FROM Dictionar d WHERE d.IdCapitol = @IdCapitol" & String.Format(ProprietateAntet, "DATA") & String.Format(ProprietateAntet, "ORA") & String.Format(ProprietateAntet, "DEALER"))
            cmd.Parameters.AddWithValue("@IdCapitol", idCapitolT)
            cmd.Parameters.AddWithValue("@DATA", data)
            cmd.Parameters.AddWithValue("@ORA", ora)
            cmd.Parameters.AddWithValue("@DEALER", dealer)
            Return CInt(cmd.ExecuteScalar) > 0
        Catch ex As Exception
            Eroare(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores one record and its fields and returns its Dictionar Id. The description comes
    ''' escaped and each field as "id, 'value'", both ready for the statement.
    ''' </summary>
    Public Function InsertDictionar(ByVal descriere As String, ByVal proprietati As ArrayList, ByVal idParinte As Integer, ByVal idCapitol As Integer) As Integer
        Try
            Dim cmd As SqlClient.SqlCommand = Comanda("INSERT INTO Dictionar (IdDictionarParinte, IdCapitol, Descriere) VALUES (@IdParinte, @IdCapitol, '" & descriere & "'); SELECT SCOPE_IDENTITY()")
            cmd.Parameters.AddWithValue("@IdParinte", idParinte)
            cmd.Parameters.AddWithValue("@IdCapitol", idCapitol)
            Dim id As Integer = CInt(cmd.ExecuteScalar)

            For Each proprietate As String In proprietati
                cmd = Comanda("INSERT INTO DictionarProprietati (IdDictionar, IdProprietate, Valoare) VALUES (@IdDictionar, " & proprietate & ")")
                cmd.Parameters.AddWithValue("@IdDictionar", id)
                cmd.ExecuteNonQuery()
            Next

            Return id
        Catch ex As Exception
            Eroare(ex)
            Return 0
        End Try
    End Function

    Public Sub CommitTransaction()
        Try
            mvarTranzactie.Commit()
        Catch ex As Exception
            Eroare(ex)
        End Try
        Inchide()
    End Sub

    Public Sub RollbackTransaction()
        Try
            mvarTranzactie.Rollback()
        Catch ex As Exception
            Eroare(ex)
        End Try
        Inchide()
    End Sub

    Private Sub Deschide()
        If mvarConexiune.State <> ConnectionState.Open Then mvarConexiune.Open()
    End Sub

    ''' <summary>
    ''' Opens the connection on first use; inside a transaction the command joins it.
    ''' </summary>
    Private Function Comanda(ByVal sql As String) As SqlClient.SqlCommand
        Deschide()
        Return New SqlClient.SqlCommand(sql, mvarConexiune, mvarTranzactie)
    End Function

    Private Sub Inchide()
        mvarTranzactie = Nothing
        mvarConexiune.Close()
    End Sub

    Private Sub Eroare(ByVal ex As Exception)
        mvarStatusCode = False
        WriteLog(ex.Message)
    End Sub

End Class

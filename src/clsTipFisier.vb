''' <summary>
''' Loads one message type from the database: the chapter whose code is the type, and its
''' segment tree, each segment with its fields.
''' </summary>
Public Class clsTipFisier

    Private mvarIdCapitolT As Integer
    Public Property IdCapitolT() As Integer
        Get
            Return mvarIdCapitolT
        End Get
        Set(ByVal value As Integer)
            mvarIdCapitolT = value
        End Set
    End Property

    ' Segmentele de pe primul nivel, fiecare cu copiii lui.
    Private mvarSegmente As New clsColSegmente
    Public Property Segmente() As clsColSegmente
        Get
            Return mvarSegmente
        End Get
        Set(ByVal value As clsColSegmente)
            mvarSegmente = value
        End Set
    End Property

    ''' <summary>
    ''' An unknown code leaves IdCapitolT 0 and Segmente empty.
    ''' </summary>
    Public Sub New(ByVal cod As String)
        ' Segmentele dupa Id, ca sa le gasim parintii si proprietatile.
        Dim toate As New Hashtable

        Using conn As New SqlClient.SqlConnection(strConnect)
            conn.Open()

            Dim cmd As New SqlClient.SqlCommand("SELECT Id FROM Capitole WHERE Cod = @Cod", conn)
            cmd.Parameters.AddWithValue("@Cod", cod)
            IdCapitolT = CInt(cmd.ExecuteScalar)

            ' Ordonate dupa nivel, parintele vine inaintea copiilor.
            cmd = New SqlClient.SqlCommand("SELECT Id, IdSegmentParinte, Cod, NivelSegment, EProprietate, IdCapitol FROM Segmente WHERE IdCapitolT = @IdCapitolT ORDER BY NivelSegment", conn)
            cmd.Parameters.AddWithValue("@IdCapitolT", IdCapitolT)
            Using r As SqlClient.SqlDataReader = cmd.ExecuteReader
                While r.Read
                    Dim seg As New clsSegment
                    seg.Valoare = CStr(r("Cod"))
                    seg.NivelSegment = CInt(r("NivelSegment"))
                    seg.EProprietate = CInt(r("EProprietate"))
                    seg.IdCapitol = CInt(r("IdCapitol"))
                    toate.Add(CInt(r("Id")), seg)
                    If CInt(r("IdSegmentParinte")) = 0 Then
                        Segmente.Add(seg.Valoare, seg)
                    Else
                        toate(CInt(r("IdSegmentParinte"))).Segmente.Add(seg.Valoare, seg)
                    End If
                End While
            End Using

            cmd = New SqlClient.SqlCommand("SELECT p.Id, p.IdSegment, p.Ordine, p.Denumire, p.Dimensiune FROM Proprietati p JOIN Segmente s ON s.Id = p.IdSegment WHERE s.IdCapitolT = @IdCapitolT", conn)
            cmd.Parameters.AddWithValue("@IdCapitolT", IdCapitolT)
            Using r As SqlClient.SqlDataReader = cmd.ExecuteReader
                While r.Read
                    Dim prop As New clsProprietate
                    prop.Id = CInt(r("Id"))
                    prop.Valoare = CStr(r("Denumire"))
                    prop.Dimensiune = CInt(r("Dimensiune"))
                    ' IHSReader cauta proprietatile dupa cheie Long.
                    toate(CInt(r("IdSegment"))).Proprietati.Add(CLng(r("Ordine")), prop)
                End While
            End Using
        End Using
    End Sub

End Class

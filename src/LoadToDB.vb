' Console entry point. Given a file path, it runs IHSReader.ReadIHS and reports to the console and
' the log whether data was saved, was already present or failed; after a saved pamdro.ihs it
' refreshes part prices. Without arguments it prints usage.
Imports LoadFromVELLELOR.Modul

Module LoadToDB

    Public Function Main(ByVal args() As String) As Integer
        If args.Length <> 0 Then
            Console.Write("In lucru... ")
            Console.Write("{0:00.00}%", 0)
            Dim xImport As New IHSReader(args(0))
            WriteLog("Executie program : LoadFromVELLELOR '" & args(0) & "'")
            If xImport.ReadIHS Then
                If xImport.Actualizat Then
                    Console.Write(vbCrLf & "Datele au fost salvate!")
                    WriteLog("Datele au fost salvate")
                    ' Prices are refreshed only when new data was stored and the file name is
                    ' exactly "pamdro.ihs", compared with case.
                    If IO.Path.GetFileName(args(0)) = "pamdro.ihs" Then
                        UpdatePartsPrice()
                    End If
                Else
                    Console.Write(vbCrLf & "Baza de date contine deja toate datele din fisier!")
                    WriteLog("Baza de date contine deja toate datele din fisier!")
                End If
            Else
                Console.Write(vbCrLf & "A aparut o eroare la importul datelor!")
                WriteLog("Datele nu au fost salvate")
            End If

        Else
            Console.Write(vbCrLf & "Utilizare: LoadFromVELLELOR ""Cale fisier""")
        End If

        ' Every path waits one second and returns 0, so the exit code never tells success from
        ' failure.
        Threading.Thread.Sleep(1000)

        Return 0

    End Function

    ''' <summary>
    ''' Runs the VELLELOR_UpdatePartsPrice procedure with a 1000-second command timeout. Errors are
    ''' only logged, Main never sees them, and Finally closes the connection either way.
    ''' </summary>
    Public Sub UpdatePartsPrice()

        Dim conn As New SqlClient.SqlConnection(strConnect)

        Dim cmd As SqlClient.SqlCommand
        Dim SQLCommand As String = "exec VELLELOR_UpdatePartsPrice"

        Try
            conn.Open()

            cmd = New SqlClient.SqlCommand(SQLCommand, conn)
            cmd.CommandTimeout = 1000
            cmd.ExecuteNonQuery()

            WriteLog("Preturile pieselor au fost actualizate!")

        Catch ex As Exception
            WriteLog("Eroare la actualizarea preturilor : " & ex.Message)
        Finally
            conn.Close()
        End Try

    End Sub

End Module

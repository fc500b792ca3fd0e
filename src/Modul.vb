Imports System.IO
Imports System.Reflection

Module Modul

    ''' <summary>
    ''' Server and database names come from the appSettings keys IpServer and BazaDeDate.
    ''' </summary>
    Dim Server As String = Configuration.ConfigurationManager.AppSettings.Get("IpServer")
    Dim Database As String = Configuration.ConfigurationManager.AppSettings.Get("BazaDeDate")
    ''' <summary>
    ''' Connection Timeout = 0 makes opening a connection wait without a limit. SqlClient on Linux
    ''' keeps that wait only with MultiSubnetFailover; without it, it may close the new socket at once.
    ''' </summary>
    Public strConnect As String = "Data Source=" & Server & ";Initial Catalog= " & Database & ";User Id=sqlimport;Password=YOUR_PASSWORD; Connection Timeout = 0; MultiSubnetFailover = True;"

    ''' <summary>
    ''' Inside IHSReader, the class's own GetSegment takes precedence over this one.
    ''' </summary>
    Public Function GetSegment(ByVal start As String, ByVal segmente As clsColSegmente) As clsSegment

        Dim currentSeg As clsSegment = Nothing
        Dim itrSeg As clsSegment = Nothing

        For Each intrare As Object In segmente
            itrSeg = intrare.Value

            If itrSeg.Valoare = start Then
                currentSeg = itrSeg
                Exit For
            ElseIf itrSeg.Segmente.Count > 0 Then
                currentSeg = GetSegment(start, itrSeg.Segmente)

                If currentSeg IsNot Nothing AndAlso currentSeg.Valoare = start Then
                    Exit For
                End If

            End If
        Next

        Return currentSeg

    End Function

    ''' <summary>
    ''' Appends one timestamped line to LoadFromVELLELOR.log beside the executable and creates the
    ''' file if needed.
    ''' </summary>
    Public Sub WriteLog(ByVal msg As String)
        Dim LogFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetEntryAssembly.Location), "LoadFromVELLELOR.log")
        IO.File.AppendAllText(LogFile, String.Format("Log la data: {0:dd-MM-yyyy HH:mm:ss} -- Mesaj: {1}{2}", DateTime.Now, msg, Environment.NewLine))
    End Sub

End Module

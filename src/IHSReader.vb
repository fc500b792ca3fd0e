' Loads one fixed-width IHS text file into the database as a tree of dictionary rows, using a
' segment layout (clsTipFisier) chosen from the first line. ReadIHS walks the lines and identifies
' each one by its first three characters. A message header starts a message, and the message is
' skipped if xMain.ExistaMesaj already finds the same date, time, dealer code and
' Mesaj.IdCapitolT. GetProperties cuts a line into fields, LinieNoua advances the shared line
' index together with currentLine and start, and GetSegment finds the layout for a code. A failed
' insert or any exception rolls back and returns False; otherwise the transaction is committed
' once after the scan.
Imports LoadFromVELLELOR.Modul

Public Class IHSReader

    Private mvarActualizat As Boolean = False
    ''' <summary>
    ''' ReadIHS sets this to True as soon as it finds a new message. Callers read it afterwards to
    ''' tell "stored something" from "nothing new", and it also gates the commit and every rollback.
    ''' </summary>
    Public Property Actualizat() As Boolean
        Get
            Return mvarActualizat
        End Get
        Set(ByVal value As Boolean)
            mvarActualizat = value
        End Set
    End Property

    Private mvarDBUpdated As Boolean = False

    Private NrMesajeNoi As Integer = 0
    ''' <summary>
    ''' currentLine and start (its first three characters, the segment code) are shared by ReadIHS
    ''' and LinieNoua and always describe line i.
    ''' </summary>
    Private currentLine As String
    Private start As String
    ''' <summary>
    ''' Holds every line of the file, filled once by ReadIHS. LinieNoua indexes it directly, so
    ''' reading past the last line throws.
    ''' </summary>
    Private LiniiFisier() As Object
    Private Mesaj As clsTipFisier
    ''' <summary>
    ''' Running character offset into the line during GetProperties, reset to 0 at each call.
    ''' </summary>
    Private contor As Integer
    Private NrLiniiFisier As Long = 0
    Private nrInterfete As Integer = 0
    Private j As Long
    Private xMain As clsMain
    Private dataMesaj As String
    Private oraMesaj As String
    Private TipMesaj As String = ""
    ''' <summary>
    ''' Set only from headers of type VISTAOTD1 or VEHICBILL1. For other types the duplicate check
    ''' uses the value from the last such header, or "" if there was none.
    ''' </summary>
    Private dealerCode As String = ""
    Private ContorMesaje As Long

    Private procentFisier As Single
    Private progresPartial As Long = 0
    Private progresTotal As Long = 0

    Private ListaFisiere As Generic.Dictionary(Of String, String)

    Private Fisier As String

    ''' <summary>
    ''' Returns True when the scan finishes, whether or not new data was stored (see Actualizat).
    ''' Returns False on a failed check, a failed insert or any exception.
    ''' </summary>
    Public Function ReadIHS() As Boolean
        If Fisier = "" Then
            WriteLog("Fisierul nu exista!")
            Return False
        End If

        ' Compares the text after the last dot, lower-cased. "data.IHS" gives "ihs" and passes; a
        ' name with no dot gives LastIndexOf -1, so the whole name is compared.
        If Fisier.Substring(Fisier.LastIndexOf(".") + 1, Fisier.Length - Fisier.LastIndexOf(".") - 1).ToLower <> "ihs" Then
            WriteLog("Fisierul nu este in formatul corect!")
            Return False
        End If

        If Not IO.File.Exists(Fisier) Then
            WriteLog("Eroare deschidere fisier! - Fisierul nu exista!")
            Return False
        End If

        Dim strAux As String = String.Empty
        Dim strPropAux As String = String.Empty
        Dim i As Long

        xMain = New clsMain
        ' A fresh 32-hex-digit name ("N" format) for this run.
        xMain.TranName = Guid.NewGuid.ToString("N")
        ContorMesaje = 0

        Try
            ' Everything below is inside one Try, so an index past the end, a short line or an
            ' unknown code (GetSegment returning Nothing) all end in the Catch with a rollback.
            LiniiFisier = FileUtility.Read(Fisier).ToArray

            ' The 14 characters starting at offset 29 of the first line select the layout; a first
            ' line shorter than 43 characters throws.
            Dim s As String = LiniiFisier(0).Substring(29, 14).Trim

            NrLiniiFisier = LiniiFisier.Length

            Mesaj = New clsTipFisier(s)

            ' Keys are sorted as strings. The first two top-level segments are the message header
            ' and the message end, and the first two children of the header are the group start
            ' and the group end. Each level needs at least two keys.
            Dim seg1 As clsSegment = Mesaj.Segmente.Item(ListaSegmente(Mesaj.Segmente)(0))
            Dim segEnd As clsSegment = Mesaj.Segmente.Item(ListaSegmente(Mesaj.Segmente)(1))

            Dim seg2 As clsSegment = seg1.Segmente.Item(ListaSegmente(seg1.Segmente)(0))
            Dim seg2End As clsSegment = seg1.Segmente.Item(ListaSegmente(seg1.Segmente)(1))

            Dim currentSeg As clsSegment = Nothing
            Dim nextSeg As clsSegment = Nothing

            ' LinieNoua also advances i inside the body, so lines consumed by a message are not
            ' revisited. Only header lines are acted on at this level, so the body of a skipped
            ' duplicate is passed over line by line.
            For i = 0 To LiniiFisier.Count - 1

                If i Mod 100 = 0 Then
                    UpdateStatus(i)
                End If

                currentLine = CStr(LiniiFisier(i))

                ' A line shorter than three characters, such as a blank trailing line, ends the
                ' scan as if it were the end of the file.
                If currentLine.Length < 3 Then
                    Exit For
                End If
                start = currentLine.Substring(0, 3)

                If seg1.Valoare = start Then
                    Dim proprietatiSeg01 As Collections.ArrayList = New Collections.ArrayList
                    GetProperties(seg1, currentLine, proprietatiSeg01, strAux)
                    ' Entries have the form "Id, 'value'", and the Substring keeps what lies
                    ' between the first quote and the last character. For "5, 'ABC'" the quote is
                    ' at 3, giving Substring(4, 8-3-2) = "ABC". A header too short to reach list
                    ' positions 3, 4, 5 or 8 throws.
                    dataMesaj = proprietatiSeg01(4)
                    dataMesaj = dataMesaj.Substring(dataMesaj.IndexOf("'") + 1, dataMesaj.Length - dataMesaj.IndexOf("'") - 2).Trim
                    oraMesaj = proprietatiSeg01(5)
                    oraMesaj = oraMesaj.Substring(oraMesaj.IndexOf("'") + 1, oraMesaj.Length - oraMesaj.IndexOf("'") - 2).Trim
                    TipMesaj = proprietatiSeg01(3)
                    TipMesaj = TipMesaj.Substring(TipMesaj.IndexOf("'") + 1, TipMesaj.Length - TipMesaj.IndexOf("'") - 2).Trim
                    If TipMesaj = "VISTAOTD1" Or TipMesaj = "VEHICBILL1" Then
                        dealerCode = proprietatiSeg01(8)
                        dealerCode = dealerCode.Substring(dealerCode.IndexOf("'") + 1, dealerCode.Length - dealerCode.IndexOf("'") - 2).Trim
                    End If

                    If xMain.ExistaMesaj(dataMesaj, oraMesaj, dealerCode, Mesaj.IdCapitolT) Then
                        Continue For
                    End If

                    NrMesajeNoi += 1
                    Actualizat = True
                    ContorMesaje += 1
                    ' StartTran is set only before the first new message's insert; a single
                    ' CommitTransaction after the scan closes the run.
                    If NrMesajeNoi = 1 Then
                        xMain.StartTran = True
                    End If

                    seg1.IdDictionar = xMain.InsertDictionar(strAux, proprietatiSeg01, 0, seg1.IdCapitol)
                    ' A false StatusCode means the insert failed; every InsertDictionar call below
                    ' repeats this rollback-and-return pattern.
                    If Not xMain.StatusCode Then
                        If Actualizat And xMain.InTran Then
                            xMain.RollbackTransaction()
                        End If
                        Return False
                    End If

                    seg2.IdDictionarParinte = seg1.IdDictionar

                    proprietatiSeg01 = Nothing
                    strAux = String.Empty

                    ' Moves i to the line after the header; the loop below then consumes lines
                    ' until the message end code.
                    LinieNoua(i)

                    currentSeg = GetSegment(start, Mesaj.Segmente)

                    Do While segEnd.Valoare <> start

                        If seg2.Valoare = start Then

                            Dim proprietatiSeg02 As Collections.ArrayList = New Collections.ArrayList
                            GetProperties(seg2, currentLine, proprietatiSeg02, strAux)

                            LinieNoua(i)

                            nextSeg = GetSegment(start, Mesaj.Segmente)

                            ' EProprietate 0 means the next line starts a record of its own, so
                            ' the group start row is inserted at once. 1 means the next line
                            ' continues the group start's fields, which the ElseIf below handles.
                            If nextSeg.EProprietate = 0 Then

                                seg2.IdDictionar = xMain.InsertDictionar(strAux, proprietatiSeg02, seg2.IdDictionarParinte, seg2.IdCapitol)

                                If Not xMain.StatusCode Then
                                    If Actualizat And xMain.InTran Then
                                        xMain.RollbackTransaction()
                                    End If
                                    Return False
                                End If

                                strAux = ""
                                currentSeg = nextSeg

                                currentSeg.IdDictionarParinte = seg2.IdDictionar

                                ' Each pass reads one record line. It then either gathers
                                ' continuation lines into the same property list, or inserts the
                                ' record and sets the next record's parent from the level
                                ' difference.
                                While seg2End.Valoare <> start

                                    Dim proprietati As Collections.ArrayList = New Collections.ArrayList

                                    GetProperties(currentSeg, currentLine, proprietati, strPropAux)

                                    LinieNoua(i)

                                    ' At the group end line nextSeg is set to currentSeg instead
                                    ' of being looked up. The record is then inserted by the
                                    ' EProprietate = 0 path, and the While condition ends the
                                    ' loop.
                                    If start <> seg2End.Valoare Then
                                        nextSeg = GetSegment(start, Mesaj.Segmente)
                                    Else
                                        nextSeg = currentSeg
                                    End If

                                    If nextSeg.EProprietate = 1 Then

                                        ' Continuation lines share the parent of the record they
                                        ' extend, and their fields are appended to proprietati, so
                                        ' a single row holds all of them.
                                        nextSeg.IdDictionarParinte = currentSeg.IdDictionarParinte

                                        currentSeg = nextSeg

                                        Do While currentSeg.EProprietate <> 0

                                            GetProperties(currentSeg, currentLine, proprietati, strPropAux)

                                            LinieNoua(i)

                                            If start = seg2End.Valoare Then
                                                Exit Do
                                            End If

                                            Try
                                                nextSeg = GetSegment(start, Mesaj.Segmente)
                                            Catch ex As Exception
                                                WriteLog(ex.Message & " " & currentLine & " - " & i)
                                                Throw
                                            End Try

                                            ' A new record ends the continuation, and currentSeg
                                            ' stays on the segment whose row is inserted below.
                                            If nextSeg.Valoare = seg2End.Valoare Or nextSeg.EProprietate = 0 Then
                                                Exit Do
                                            End If

                                            currentSeg = nextSeg

                                        Loop

                                        currentSeg.IdDictionar = xMain.InsertDictionar(strPropAux, proprietati, currentSeg.IdDictionarParinte, currentSeg.IdCapitol)

                                        If Not xMain.StatusCode Then
                                            If Actualizat And xMain.InTran Then
                                                xMain.RollbackTransaction()
                                            End If
                                            Return False
                                        End If

                                        ' The next line's segment, read by the next pass.
                                        currentSeg = nextSeg

                                        strPropAux = ""
                                        proprietati = Nothing

                                    ElseIf nextSeg.EProprietate = 0 Then

                                        currentSeg.IdDictionar = xMain.InsertDictionar(strPropAux, proprietati, currentSeg.IdDictionarParinte, currentSeg.IdCapitol)

                                        If Not xMain.StatusCode Then
                                            If Actualizat And xMain.InTran Then
                                                xMain.RollbackTransaction()
                                            End If
                                            Return False
                                        End If

                                        ' A level-2 record followed by level 3 or deeper becomes
                                        ' that record's parent. Followed by another level 2, the
                                        ' next record shares the same parent. A shallower next
                                        ' record keeps the parent id it already holds.
                                        If nextSeg.NivelSegment > currentSeg.NivelSegment Then
                                            If nextSeg.NivelSegment = currentSeg.NivelSegment + 1 Then
                                                nextSeg.IdDictionarParinte = currentSeg.IdDictionar
                                            Else
                                                nextSeg.IdDictionarParinte = currentSeg.IdDictionar
                                            End If
                                        ElseIf nextSeg.NivelSegment = currentSeg.NivelSegment Then
                                            nextSeg.IdDictionarParinte = currentSeg.IdDictionarParinte
                                        ElseIf nextSeg.NivelSegment < currentSeg.NivelSegment Then

                                        End If

                                        If nextSeg.Valoare = seg2End.Valoare Then
                                            Exit While
                                        End If

                                        currentSeg = nextSeg

                                        strPropAux = ""
                                        proprietati = Nothing

                                    End If

                                End While
                            ElseIf nextSeg.EProprietate = 1 Then
                                ' The continuation fields are added to proprietatiSeg02 along with
                                ' the group start's own, and one row is inserted under the header
                                ' once the group end is reached.
                                currentSeg = nextSeg
                                currentSeg.IdDictionarParinte = seg1.IdDictionar

                                Do While seg2End.Valoare <> start
                                    GetProperties(currentSeg, currentLine, proprietatiSeg02, strAux)
                                    LinieNoua(i)
                                    If start = seg2End.Valoare Then
                                        Exit Do
                                    End If
                                    currentSeg = GetSegment(start, Mesaj.Segmente)
                                Loop

                                seg2.IdDictionar = xMain.InsertDictionar(strAux, proprietatiSeg02, seg2.IdDictionarParinte, seg2.IdCapitol)

                                If Not xMain.StatusCode Then
                                    If Actualizat And xMain.InTran Then
                                        xMain.RollbackTransaction()
                                    End If
                                    Return False
                                End If

                                strAux = ""
                                proprietatiSeg02 = Nothing

                            End If

                        End If
                        ' Steps past the group end line, or past a line that is not a group start,
                        ' before the loop checks for the message end.
                        LinieNoua(i)

                    Loop

                End If
            Next

            ' After a complete For, i equals the line count, so this prints 100%.
            UpdateStatus(i)

            ' With no new message nothing was inserted and no transaction was started, so nothing
            ' is committed and True is still returned.
            If Actualizat Then
                xMain.CommitTransaction()
            End If

            Return True

        Catch ex As Exception

            If Actualizat And xMain.InTran Then
                xMain.RollbackTransaction()
            End If

            WriteLog(ex.Message & " - " & i & " - " & currentLine)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' i is passed ByRef, so the caller's loop index moves too, with progress reported every 100
    ''' lines. Past the last line LiniiFisier(i) throws, so a message that lacks its end codes fails
    ''' the import.
    ''' </summary>
    Private Sub LinieNoua(ByRef i As Long)
        i += 1
        If i Mod 100 = 0 Then
            UpdateStatus(i)
        End If
        currentLine = CStr(LiniiFisier(i))
        start = currentLine.Substring(0, 3)
    End Sub

    ''' <summary>
    ''' Cuts a fixed-width line into the segment's properties in key order 1..Count. For a line of
    ''' length 10 with widths 4, 4 and 4, it reads 0–3 and 4–7, clamps the third width to 2 for 8–9,
    ''' and stops when the offset reaches 10. Entries are appended, so reusing one list across
    ''' continuation lines gathers them all. The value of the "AFISARE" property is also returned in
    ''' descriere.
    ''' </summary>
    Public Sub GetProperties(ByRef segment As clsSegment, ByVal linieCurenta As String, ByRef proprietati As Collections.ArrayList, ByRef descriere As String)

        Dim size As Long
        contor = 0

        Dim prop As clsProprietate

        For i As Integer = 1 To segment.Proprietati.Count

            ' A key missing from 1..Count gives Nothing, and reading Dimensiune then throws.
            prop = GetValueByKey(i, segment.Proprietati)

            size = prop.Dimensiune

            If size + contor > linieCurenta.Length Then
                size = linieCurenta.Length - contor
            End If

            proprietati.Add(prop.Id & ", '" & Escape(linieCurenta.Substring(contor, CInt(size)).Trim) & "'")

            If prop.Valoare = "AFISARE" Then
                descriere = Escape(linieCurenta.Substring(contor, CInt(size)).Trim)
                If descriere Is Nothing Then
                    descriere = ""
                End If
            End If

            contor += CInt(size)

            If contor >= linieCurenta.Length Then Exit For

        Next

    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside the quoted literal built by GetProperties.
    ''' </summary>
    Private Function Escape(ByVal str As String) As String
        Return Replace(str, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the keys sorted as strings, so "10" comes before "2"; ReadIHS relies on this order
    ''' to pick its boundary segments.
    ''' </summary>
    Private Function ListaSegmente(ByVal Segmente As clsColSegmente) As Collections.ArrayList
        Dim sgm As New ArrayList

        Dim keys As Collections.ICollection = Segmente.Keys
        Dim strKeys(Segmente.Count - 1) As String
        keys.CopyTo(strKeys, 0)

        Array.Sort(strKeys)

        For Each st As String In strKeys
            sgm.Add(st)
        Next

        Return sgm
    End Function

    Private Sub UpdateStatus(ByVal i As Long)
        procentFisier = (i * 100) / NrLiniiFisier
        ' Only exactly 100 gets seven extra backspaces before the usual six; "100.00%" is the only
        ' seven-character output.
        If procentFisier = 100 Then Console.Write(StrDup(7, ControlChars.Back))
        Console.Write(StrDup(6, ControlChars.Back))
        Console.Write("{0:00.00}%", procentFisier)

    End Sub

    ''' <summary>
    ''' Depth-first search by code, and the first match in key order wins, so codes should be unique
    ''' across the tree; an unknown code gives Nothing.
    ''' </summary>
    Public Function GetSegment(ByVal start As String, ByVal segmente As clsColSegmente) As clsSegment

        Dim currentSeg As clsSegment = Nothing
        Dim itrSeg As clsSegment = Nothing

        For Each key As String In segmente.Keys
            itrSeg = segmente.Item(key)
            If itrSeg.Valoare = start Then
                currentSeg = itrSeg
                Exit For
            ElseIf itrSeg.Segmente.Count > 0 Then
                currentSeg = GetSegment(start, itrSeg.Segmente)

                ' A miss in a subtree returns Nothing or a non-matching segment, so the search
                ' moves on to the next sibling.
                If currentSeg IsNot Nothing AndAlso currentSeg.Valoare = start Then
                    Exit For
                End If

            End If
        Next

        Return currentSeg

    End Function

    ''' <summary>
    ''' Only stores the path; all checks happen in ReadIHS.
    ''' </summary>
    Public Sub New(ByVal cale As String)
        Me.Fisier = cale
    End Sub

    ''' <summary>
    ''' Scans every key, converting each to Long. The last equal key wins, and no match gives
    ''' Nothing.
    ''' </summary>
    Private Function GetValueByKey(ByVal key As Long, ByRef ht As Hashtable) As Object
        Dim obj As Object = Nothing

        For Each k As Long In ht.Keys
            If k = key Then
                obj = ht(k)
            End If
        Next

        Return obj
    End Function

    ''' <summary>
    ''' The same linear scan, for string keys.
    ''' </summary>
    Private Function GetValueByString(ByVal key As String, ByRef ht As Hashtable) As Object
        Dim obj As Object = Nothing
        For Each k As String In ht.Keys
            If k = key Then
                obj = ht(k)
            End If
        Next
        Return obj
    End Function

End Class

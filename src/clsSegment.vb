''' <summary>
''' One segment of a message type: its code, its fields and its child segments, plus the ids of
''' the record last stored for it while a file is read.
''' </summary>
Public Class clsSegment

    ' Codul segmentului, de exemplu H00.
    Private mvarValoare As String
    Public Property Valoare() As String
        Get
            Return mvarValoare
        End Get
        Set(ByVal value As String)
            mvarValoare = value
        End Set
    End Property

    Private mvarSegmente As New clsColSegmente
    Public Property Segmente() As clsColSegmente
        Get
            Return mvarSegmente
        End Get
        Set(ByVal value As clsColSegmente)
            mvarSegmente = value
        End Set
    End Property

    ' Cheia este ordinea (1..N, Long), valoarea un clsProprietate.
    Private mvarProprietati As New Hashtable
    Public Property Proprietati() As Hashtable
        Get
            Return mvarProprietati
        End Get
        Set(ByVal value As Hashtable)
            mvarProprietati = value
        End Set
    End Property

    ' 0 = incepe o inregistrare, 1 = continua inregistrarea anterioara.
    Private mvarEProprietate As Integer
    Public Property EProprietate() As Integer
        Get
            Return mvarEProprietate
        End Get
        Set(ByVal value As Integer)
            mvarEProprietate = value
        End Set
    End Property

    Private mvarNivelSegment As Integer
    Public Property NivelSegment() As Integer
        Get
            Return mvarNivelSegment
        End Get
        Set(ByVal value As Integer)
            mvarNivelSegment = value
        End Set
    End Property

    Private mvarIdCapitol As Integer
    Public Property IdCapitol() As Integer
        Get
            Return mvarIdCapitol
        End Get
        Set(ByVal value As Integer)
            mvarIdCapitol = value
        End Set
    End Property

    Private mvarIdDictionar As Integer
    Public Property IdDictionar() As Integer
        Get
            Return mvarIdDictionar
        End Get
        Set(ByVal value As Integer)
            mvarIdDictionar = value
        End Set
    End Property

    Private mvarIdDictionarParinte As Integer
    Public Property IdDictionarParinte() As Integer
        Get
            Return mvarIdDictionarParinte
        End Get
        Set(ByVal value As Integer)
            mvarIdDictionarParinte = value
        End Set
    End Property

End Class

''' <summary>
''' One fixed-width field of a segment, as stored in the Proprietati table.
''' </summary>
Public Class clsProprietate

    Private mvarId As Integer
    Public Property Id() As Integer
        Get
            Return mvarId
        End Get
        Set(ByVal value As Integer)
            mvarId = value
        End Set
    End Property

    Private mvarDimensiune As Integer
    Public Property Dimensiune() As Integer
        Get
            Return mvarDimensiune
        End Get
        Set(ByVal value As Integer)
            mvarDimensiune = value
        End Set
    End Property

    ' Numele proprietatii, de exemplu AFISARE.
    Private mvarValoare As String
    Public Property Valoare() As String
        Get
            Return mvarValoare
        End Get
        Set(ByVal value As String)
            mvarValoare = value
        End Set
    End Property

End Class

''' <summary>
''' Segments keyed by their code; For Each gives entries with .Key and .Value.
''' </summary>
Public Class clsColSegmente
    Inherits Hashtable

End Class

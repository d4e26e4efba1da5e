''' <summary>
''' Holds one name/value pair that clsDSElement keeps in its sorted field list.
''' </summary>
Public Class cDocField

    Public sFieldName As String
    Public sFieldValue As String

End Class

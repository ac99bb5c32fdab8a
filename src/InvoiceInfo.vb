''' <summary>
''' Holds three invoice text fields, each defaulting to an empty string.
''' </summary>
Public Class InvoiceInfo
    Public Property Numero As String = ""
    Public Property Data As String = ""
    Public Property Cedente As String = ""
End Class

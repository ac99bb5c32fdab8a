' Carries one attachment's name, content type, size, raw bytes and icon path, and turns the byte
' count into a short readable size.
Imports System.ComponentModel

Public Class AttachmentInfo
    Public Property Name As String
    Public Property ContentType As String
    Public Property Size As Long
    Public Property Data As Byte()
    Public Property IconPath As String

    Public ReadOnly Property SizeDisplay As String
        Get
            If Size <= 0 Then Return String.Empty
            If Size < 1024 Then Return Size & " B"
            ' Sizes from 1024 up to 1048576 bytes are shown in KB rounded to one decimal, so 1536
            ' bytes gives 1.5 KB.
            If Size < 1048576 Then Return Math.Round(Size / 1024, 1) & " KB"
            Return Math.Round(Size / 1048576, 2) & " MB"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

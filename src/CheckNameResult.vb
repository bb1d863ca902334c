' Pairs a list of hits with a PDF document's raw bytes.
Imports System.Collections.Generic

Public Class CheckNameResult
    Public Property Hits() As List(Of Hit)
    Public Property PdfDocument() As Byte()
End Class

' Groups name-check hits with negative articles; both lists start as Nothing.
Imports System.Collections.Generic

Public Class NamecheckInformation
    Public Hits As List(Of Hit)
    Public NegativeArticles As List(Of Article)
End Class

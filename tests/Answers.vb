Imports System.Runtime.CompilerServices

Public Module Answers
    ''' <summary>
    ''' The values of every element of that name below the root, in document order.
    ''' </summary>
    <Extension>
    Public Function Values(root As XElement, name As String) As List(Of String)
        Return root.Descendants().Where(Function(e) e.Name.LocalName = name).Select(Function(e) e.Value).ToList()
    End Function

    ''' <summary>
    ''' The fault's reason, or Nothing when the answer is not a fault.
    ''' </summary>
    <Extension>
    Public Function FaultReason(root As XElement) As String
        If root.Name.LocalName <> "Fault" Then Return Nothing
        Return root.Values("Text").Single()
    End Function
End Module

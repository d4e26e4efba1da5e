' Wraps a dtSearch WordListBuilder. OpenIndex comes first, ListMatchingWords then fills the
' builder's list, and WordCount and GetNthWord read that list by position.
Imports dtSearch.Engine
Public Class cWordListBuilder

    Private moWLB As New WordListBuilder

    ''' <summary>
    ''' An exception gives False.
    ''' </summary>
    Public Function OpenIndex(ByVal sIndex As String) As Boolean
        Try
            Return moWLB.OpenIndex(sIndex)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Sub ListMatchingWords(ByVal sToMatch As String, ByVal nLimit As Integer)
        ' The last two arguments are fixed at 0, so only sToMatch and nLimit vary.
        moWLB.ListMatchingWords(sToMatch, nLimit, 0, 0)
    End Sub

    Public Function WordCount() As Integer
        Return moWLB.Count
    End Function

    Public Function GetNthWord(ByVal nWordNumber As Integer) As String
        Try
            ' Any exception gives "" in place of a word.
            Return moWLB.GetNthWord(nWordNumber)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class

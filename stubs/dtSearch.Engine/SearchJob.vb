' Stand-in for the dtSearch Engine's SearchJob, SearchResults and WordListBuilder, over the
' index file that IndexJob writes.
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Namespace dtSearch.Engine

    Public Class SearchJob
        Implements IDisposable

        Public Property IndexesToSearch As New StringCollection
        Public Property Request As String
        Public Property SearchFlags As SearchFlags
        Public Property AutoStopLimit As Integer
        Public Property Errors As New JobErrorInfo
        Public Property Results As New SearchResults

        ''' <summary>
        ''' A document matches when each word of the request matches one of its words. False when
        ''' the search cannot run: no request, or an index that is not there.
        ''' </summary>
        Public Function Execute() As Boolean
            Errors = New JobErrorInfo
            Results = New SearchResults
            Dim oTerms As New List(Of Regex)
            For Each oMatch As Match In Regex.Matches(If(Request, ""), "[\w*?]+")
                oTerms.Add(IndexFile.Pattern(oMatch.Value))
            Next
            If oTerms.Count = 0 Then Errors.Add(4, "No search request")
            For Each sIndex As String In IndexesToSearch
                Dim oIndex As IndexFile = IndexFile.Load(sIndex)
                If oIndex Is Nothing Then
                    Errors.Add(2, "No index in " & sIndex)
                ElseIf oTerms.Count > 0 AndAlso Not Search(oIndex, sIndex, oTerms) Then
                    Exit For
                End If
            Next
            Server.Log("SearchJob " & Request, Errors)
            Return Errors.Count = 0 OrElse Errors.Code(0) = 120
        End Function

        ''' <summary>
        ''' False, with error 120, when one more document matches after AutoStopLimit were found.
        ''' </summary>
        Private Function Search(ByVal oIndex As IndexFile, ByVal sIndex As String, ByVal oTerms As List(Of Regex)) As Boolean
            For Each oDoc As IndexedDoc In oIndex.Docs
                Dim oHits As New SortedSet(Of Integer)
                Dim bMatch As Boolean = True
                For Each oTerm As Regex In oTerms
                    Dim bFound As Boolean = False
                    For n As Integer = 0 To oDoc.Words.Length - 1
                        If oTerm.IsMatch(oDoc.Words(n)) Then
                            oHits.Add(n)
                            bFound = True
                        End If
                    Next
                    If Not bFound Then
                        bMatch = False
                        Exit For
                    End If
                Next
                If Not bMatch Then Continue For
                If AutoStopLimit > 0 AndAlso Results.Items.Count >= AutoStopLimit Then
                    Errors.Add(120, "Search stopped at " & AutoStopLimit & " documents")
                    Return False
                End If
                Results.Items.Add(New SearchResults.Item With {.Doc = oDoc, .IndexPath = sIndex, .StoredFields = oIndex.StoredFields, .Hits = oHits.ToList()})
            Next
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Results = Nothing
        End Sub

    End Class

    Public Class SearchResults

        Friend Class Item
            Public Doc As IndexedDoc
            Public IndexPath As String
            Public StoredFields As List(Of String)
            Public Hits As List(Of Integer)
        End Class

        Friend Items As New List(Of Item)

        ''' <summary>
        ''' SortByHits puts the most hits first; otherwise documents go by name.
        ''' </summary>
        Public Sub Sort(ByVal nFlags As SortFlags, ByVal sField As String)
            If (nFlags And SortFlags.SortByHits) <> 0 Then
                Items = Items.OrderByDescending(Function(i) i.Hits.Count).ToList()
            Else
                Items = Items.OrderBy(Function(i) i.Doc.Name).ToList()
            End If
        End Sub

        ''' <summary>
        ''' Per document: name, display name, index, hit count, hit word offsets (space-separated,
        ''' counted from 0), dates and the values of the index's stored fields.
        ''' </summary>
        Public Function SerializeAsXml() As String
            Return <SearchResults Count=<%= Items.Count %>>
                       <%= From i In Items Select
                           <Item>
                               <DocName><%= i.Doc.Name %></DocName>
                               <DisplayName><%= i.Doc.DisplayName %></DisplayName>
                               <IndexPath><%= i.IndexPath %></IndexPath>
                               <HitCount><%= i.Hits.Count %></HitCount>
                               <Hits><%= String.Join(" ", i.Hits) %></Hits>
                               <Created><%= i.Doc.Created.ToString("s") %></Created>
                               <Modified><%= i.Doc.Modified.ToString("s") %></Modified>
                               <Fields><%= From f In i.Doc.FieldPairs() Where i.StoredFields.Contains(f.Key) Select <Field Name=<%= f.Key %>><%= f.Value %></Field> %></Fields>
                           </Item> %>
                   </SearchResults>.ToString()
        End Function

    End Class

    Public Class WordListBuilder

        Private moIndexWords As New List(Of String)
        Private moWords As New List(Of String)

        ''' <summary>
        ''' False where the folder holds no index.
        ''' </summary>
        Public Function OpenIndex(ByVal sIndexPath As String) As Boolean
            Dim oIndex As IndexFile = IndexFile.Load(sIndexPath)
            If oIndex Is Nothing Then Return False
            moIndexWords = oIndex.Docs.SelectMany(Function(d) d.Words).Distinct().OrderBy(Function(w) w, StringComparer.Ordinal).ToList()
            Return True
        End Function

        ''' <summary>
        ''' Keeps up to nMax of the index's words that match the pattern, in alphabetical order.
        ''' </summary>
        Public Sub ListMatchingWords(ByVal sPattern As String, ByVal nMax As Integer, ByVal nFlags As Integer, ByVal nFuzziness As Integer)
            Dim oPattern As Regex = IndexFile.Pattern(sPattern)
            moWords = moIndexWords.Where(Function(w) oPattern.IsMatch(w)).Take(nMax).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moWords.Count
            End Get
        End Property

        ''' <summary>
        ''' Counted from 0; throws past the end.
        ''' </summary>
        Public Function GetNthWord(ByVal nWord As Integer) As String
            Return moWords(nWord)
        End Function

    End Class

End Namespace

Imports System.IO
Imports Xunit

Public Class IndexTests

    ''' <summary>
    ''' xUnit creates a new class instance for each test, so every test gets its own empty index
    ''' folder and document folder, and no test sees documents stored by another.
    ''' </summary>
    Private ReadOnly msIndex As String = NewFolder()
    Private ReadOnly msDocs As String = NewFolder()

    ''' <summary>
    ''' Creates the index and stores two file documents, a message and a text document.
    ''' </summary>
    Private Function Build() As Boolean
        ' CheckIndex creates the index when the folder holds none. A False result stops Build
        ' before any document is written or stored.
        Dim oServer As New cServer(msIndex)
        If Not oServer.CheckIndex(msIndex) Then Return False
        ' The word "budget" appears here three times in mixed case, at word positions 1, 6 and 7
        ' when "The" is position 0. That gives this file more hits than b.html, so
        ' SearchReturnsEveryWordsDocumentsBestFirst expects it first.
        File.WriteAllText(Path.Combine(msDocs, "a.txt"), "The budget meeting moved to Friday. Budget budget.")
        ' "Buddy" is a second word that starts with "bud", so the wildcard tests match two
        ' distinct words.
        File.WriteAllText(Path.Combine(msDocs, "b.html"), "<html><body><p>Buddy, the budget is final.</p></body></html>")
        WriteMsg(Path.Combine(msDocs, "memo.msg"), "Lunch", "Lunch plans for Friday", {"bob@example.com", "Bob"})
        Dim oDS As New clsDS
        ' "memo-1" names no file on disk, so it is stored as a text document whose content comes
        ' only from DocText.
        For Each sName As String In {"a.txt", "b.html", "memo.msg", "memo-1"}
            Dim oElement As New clsDSElement
            oElement.DocName = Path.Combine(msDocs, sName)
            oElement.DocDisplayName = sName
            oElement.DocModifiedDate = New Date(2026, 1, 2)
            ' DocIsFile is read after DocName is set. A .msg is converted to text on that
            ' assignment, so both memo.msg and memo-1 are tagged "text" and only a.txt and b.html
            ' are tagged "file".
            oElement.AddDocField("Kind", If(oElement.DocIsFile, "file", "text"))
            If sName = "memo-1" Then oElement.DocText = "Quarterly numbers"
            oDS.AddElement(oElement)
        Next
        Return oServer.StoreDS(msIndex, oDS)
    End Function

    ''' <summary>
    ''' nMax 0 returns every match, as the two-document results of Names show. Search returns an
    ''' empty string when it cannot run, which XElement.Parse would reject, so Find is only called
    ''' where a result is expected.
    ''' </summary>
    Private Function Find(ByVal sRequest As String, Optional ByVal nMax As Integer = 0) As XElement
        Dim oSearch As New DocumentSearch
        oSearch.AddIndex(msIndex)
        Return XElement.Parse(oSearch.Search(sRequest, nMax))
    End Function

    Private Function Names(ByVal sRequest As String) As String()
        ' The display names keep the result order, so comparing arrays also checks the ranking.
        Return Find(sRequest).<Item>.<DisplayName>.Select(Function(x) x.Value).ToArray()
    End Function

    <Fact>
    Public Sub CheckIndexCreatesTheIndexAndLeavesAnExistingOne()
        ' The first call has no index to find and must create both the index file and HomeDir.
        Assert.True(New cServer(msIndex).CheckIndex(msIndex))
        Assert.True(File.Exists(Path.Combine(msIndex, "index_a.ix")))
        Assert.True(Directory.Exists(Path.Combine(msIndex, "HomeDir")))
        Assert.True(Build())
        ' A second call runs no job, so the stored documents stay.
        Assert.True(New cServer(msIndex).CheckIndex(msIndex))
        Assert.Equal({"memo-1"}, Names("quarterly"))
    End Sub

    <Fact>
    Public Sub StoreDSMakesFileTextAndMessageDocumentsSearchable()
        Assert.True(Build())
        Assert.Equal({"b.html"}, Names("final"))
        Assert.Equal({"memo.msg"}, Names("lunch"))
        Dim oItem As XElement = Find("quarterly").<Item>.Single()
        Assert.Equal("text", oItem.<Fields>.<Field>.Single(Function(f) f.@Name = "Kind").Value)
        Assert.Equal("2026-01-02T00:00:00", oItem.<Modified>.Value)
    End Sub

    <Fact>
    Public Sub SearchReturnsEveryWordsDocumentsBestFirst()
        Build()
        Dim oFirst As XElement = Find("budget").<Item>.First()
        ' Both documents contain "budget". a.txt has three hits against one in b.html, so it ranks
        ' first.
        Assert.Equal({"a.txt", "b.html"}, Names("budget"))
        Assert.Equal("3", oFirst.<HitCount>.Value)
        Assert.Equal("1 6 7", oFirst.<Hits>.Value)
        ' The match ignores case and accepts a trailing wildcard. b.html matches both "buddy" and
        ' "budget" but appears only once.
        Assert.Equal({"a.txt", "b.html"}, Names("BUD*"))
        ' Every word must occur. "friday" is in a.txt and memo.msg, "budget" in a.txt and b.html,
        ' so only a.txt holds both.
        Assert.Equal({"a.txt"}, Names("friday budget"))
        Assert.Empty(Names("friday nothing"))
    End Sub

    <Fact>
    Public Sub SearchFlagsALimitAndGivesNothingWhenItCannotRun()
        Build()
        Dim oSearch As New DocumentSearch
        oSearch.AddIndex(msIndex)
        ' With a limit of 1 and two matches, one item comes back and the flag is set. A limit of 2
        ' equals the match count, so the flag clears.
        Assert.Single(XElement.Parse(oSearch.Search("budget", 1)).<Item>)
        Assert.True(oSearch.MaxResultsExceeded)
        oSearch.Search("budget", 2)
        Assert.False(oSearch.MaxResultsExceeded)
        ' An empty request, or a folder with no index, gives an empty string rather than XML.
        Assert.Equal("", oSearch.Search("", 0))
        Dim oNoIndex As New DocumentSearch
        oNoIndex.AddIndex(NewFolder())
        Assert.Equal("", oNoIndex.Search("budget", 0))
    End Sub

    <Fact>
    Public Sub DeleteListRemovesListedDocumentsAndSkipsUnknownNames()
        Build()
        Dim sList As String = Path.Combine(msDocs, "remove.lst")
        ' The list holds one full DocName path per line. The unknown path must not make DeleteList
        ' fail.
        File.WriteAllLines(sList, {Path.Combine(msDocs, "a.txt"), Path.Combine(msDocs, "unknown.txt")})
        Assert.True(New cServer(msIndex).DeleteList(msIndex, sList))
        Assert.Equal({"b.html"}, Names("budget"))
    End Sub

    <Fact>
    Public Sub CompressIndexDropsFileDocumentsWhoseFileIsGone()
        Build()
        ' Deleting b.html leaves its document stale. memo-1 has no file at all and still survives
        ' compression.
        File.Delete(Path.Combine(msDocs, "b.html"))
        Assert.True(New cServer(msIndex).CompressIndex(msIndex))
        Assert.Equal({"a.txt"}, Names("budget"))
        Assert.Equal({"memo-1"}, Names("quarterly"))
        Assert.False(New cServer(msIndex).CompressIndex(NewFolder()))
    End Sub

    <Fact>
    Public Sub WordListBuilderListsMatchingWords()
        Build()
        Dim oWords As New cWordListBuilder
        Assert.True(oWords.OpenIndex(msIndex))
        ' Matching words come back lower case and in alphabetical order. GetNthWord is zero-based
        ' and gives "" past the end.
        oWords.ListMatchingWords("bud*", 10)
        Assert.Equal(2, oWords.WordCount)
        Assert.Equal("buddy", oWords.GetNthWord(0))
        Assert.Equal("budget", oWords.GetNthWord(1))
        Assert.Equal("", oWords.GetNthWord(2))
        Assert.False(New cWordListBuilder().OpenIndex(NewFolder()))
    End Sub

    <Fact>
    Public Sub AddDocFieldKeepsFieldsSortedTrimmedAndTabFree()
        Dim oElement As New clsDSElement
        ' Names are trimmed and tabs become spaces, so " Date\tSent " is stored as "Date Sent".
        ' Its empty value is stored as a single space. "TITLE" replaces the value of "title" but
        ' keeps the first spelling, an empty name is dropped, and the order ignores case: author,
        ' Date Sent, title.
        oElement.AddDocField("title", "Q3")
        oElement.AddDocField("author", "Ann")
        oElement.AddDocField(" Date" & vbTab & "Sent ", "")
        oElement.AddDocField("TITLE", "a" & vbTab & "b")
        oElement.AddDocField("", "dropped")
        Assert.Equal("author" & vbTab & "Ann" & vbTab & "Date Sent" & vbTab & " " & vbTab & "title" & vbTab & "a b", oElement.DocFields())
        Assert.Equal("author" & vbTab & "Date Sent" & vbTab & "title", oElement.DocFieldList())
    End Sub

End Class

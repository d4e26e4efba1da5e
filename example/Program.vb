Imports System.IO

''' <summary>
''' Example &lt;index folder&gt; &lt;documents folder&gt; &lt;request&gt;: indexes every file of the
''' documents folder, then prints the request's results as XML.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 when fewer than three arguments are given, 1 when the index check fails or StoreDS
    ''' returns False, and 0 once the search result has been printed.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Example <index folder> <documents folder> <request>")
            Return 2
        End If
        Dim oServer As New cServer(args(0))
        If Not oServer.CheckIndex(args(0)) Then
            Console.Error.WriteLine("The index could not be created in " & args(0))
            Return 1
        End If
        Dim oDS As New clsDS
        ' GetFiles is called without a search option, so only the folder's top-level files are
        ' indexed. Each one becomes an element named by its full path, shown by its bare file
        ' name, and given a FileName field.
        For Each sFile As String In Directory.GetFiles(args(1))
            Dim oElement As New clsDSElement
            oElement.DocName = sFile
            oElement.DocDisplayName = Path.GetFileName(sFile)
            oElement.DocCreatedDate = File.GetCreationTime(sFile)
            oElement.DocModifiedDate = File.GetLastWriteTime(sFile)
            oElement.AddDocField("FileName", Path.GetFileName(sFile))
            oDS.AddElement(oElement)
        Next
        ' A failed store exits with code 1 and writes no message.
        If Not oServer.StoreDS(args(0), oDS) Then Return 1
        Dim oSearch As New DocumentSearch
        oSearch.AddIndex(args(0))
        Console.WriteLine(oSearch.Search(args(2), 0))
        Return 0
    End Function

End Module

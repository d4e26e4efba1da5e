' Runs dtSearch queries over a list of index folders and returns the results as XML. AddIndex
' builds the list that each Search passes to a new SearchJob; Search then sorts the results,
' serializes them and sets MaxResultsExceeded, which is reset at the start of every call.
Imports dtSearch.Engine
Public Class DocumentSearch

    Private msIndices() As String = New String() {}

    Private mbMaxResultsExceeded As Boolean
    Public ReadOnly Property MaxResultsExceeded As Boolean
        Get
            Return mbMaxResultsExceeded
        End Get
    End Property

    Public Sub New()
        Dim strDebugLocation As String
        strDebugLocation = System.IO.Path.GetTempPath()
        ' Both debug logs go to the temp folder; a trailing backslash is added when missing so the
        ' file names join correctly.
        If (Right(strDebugLocation, 1) <> "\") Then strDebugLocation &= "\"
        dtSearch.Engine.Server.SetDebugLogging(strDebugLocation & "dtLocationCreateCrash.log", CType(4096, DebugLogFlags))
        dtSearch.Engine.Server.SetDebugLogging(strDebugLocation & "dtLocationDebug.log", CType(2, DebugLogFlags))

        mbMaxResultsExceeded = False
    End Sub


    Public Sub AddIndex(ByVal sPath As String)
        ' Grows the array by one per call, keeping paths in call order, duplicates included.
        Array.Resize(msIndices, msIndices.Length + 1)
        msIndices(msIndices.Length - 1) = sPath
    End Sub

    Public Function Search(ByVal sSearch As String, _
                           ByVal lngMaxResult As Integer) As String

        mbMaxResultsExceeded = False
        Dim oSearchJob As New SearchJob
        ' A limit of zero or less leaves AutoStopLimit unset, so no result cap is applied.
        If lngMaxResult > 0 Then
            oSearchJob.AutoStopLimit = lngMaxResult
        End If
        Dim Results As dtSearch.Engine.SearchResults
        Dim Index As String
        For Each Index In msIndices
            oSearchJob.IndexesToSearch.Add(Index)
        Next
        oSearchJob.Request = sSearch
        oSearchJob.SearchFlags = CType(39168, dtSearch.Engine.SearchFlags)

        ' A failed Execute returns "" with MaxResultsExceeded still False.
        If Not oSearchJob.Execute() Then
            oSearchJob.Dispose()
            oSearchJob = Nothing
            Return ""
        Else
            If oSearchJob.Errors.Count > 0 Then
                ' Only the first error is checked for code 120.
                If oSearchJob.Errors.Code(0) = 120 Then
                    mbMaxResultsExceeded = True
                End If
            End If
        End If

        Results = oSearchJob.Results()
        Results.Sort(CType(4194304, SortFlags), "")

        Dim sXML As String
        sXML = Results.SerializeAsXml()
        oSearchJob.Dispose()

        Return sXML
    End Function


End Class

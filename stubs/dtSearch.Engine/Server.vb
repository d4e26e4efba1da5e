' Stand-in for the dtSearch Engine (no package serves it): the debug log, the error list, the
' data source that the library feeds and the enums that the library casts numbers to.
Imports System.IO

Namespace dtSearch.Engine

    Public Enum DebugLogFlags
        None = 0
    End Enum

    Public Enum SearchFlags
        None = 0
    End Enum

    Public Enum SortFlags
        SortByHits = 4194304
    End Enum

    Public Class Server

        Private Shared msLogFile As String

        ''' <summary>
        ''' Later jobs append a line to the file last set here.
        ''' </summary>
        Public Shared Sub SetDebugLogging(ByVal sLogFile As String, ByVal nFlags As DebugLogFlags)
            msLogFile = sLogFile
        End Sub

        Friend Shared Sub Log(ByVal sJob As String, ByVal oErrors As JobErrorInfo)
            If String.IsNullOrEmpty(msLogFile) Then Exit Sub
            Dim sLine As String = Date.Now.ToString("s") & " " & sJob & ": " & oErrors.Count & " error(s)"
            For i As Integer = 0 To oErrors.Count - 1
                sLine &= "; " & oErrors.Code(i) & " - " & oErrors.Message(i)
            Next
            File.AppendAllText(msLogFile, sLine & Environment.NewLine)
        End Sub

    End Class

    ''' <summary>
    ''' The errors of one job. Codes read by the library: 120 (search stopped at AutoStopLimit),
    ''' 16 (a listed name is not in the index), 10 (conversion timed out). Other faults: 1 (the job
    ''' failed), 2 (no index), 3 (no input file), 4 (no search request).
    ''' </summary>
    Public Class JobErrorInfo

        Private ReadOnly moCodes As New List(Of Integer)
        Private ReadOnly moMessages As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return moCodes.Count
            End Get
        End Property

        Public Function Code(ByVal nIndex As Integer) As Integer
            Return moCodes(nIndex)
        End Function

        Public Function Message(ByVal nIndex As Integer) As String
            Return moMessages(nIndex)
        End Function

        Friend Sub Add(ByVal nCode As Integer, ByVal sMessage As String)
            moCodes.Add(nCode)
            moMessages.Add(sMessage)
        End Sub

    End Class

    ''' <summary>
    ''' Documents for IndexJob.DataSourceToIndex. DocFields holds name/value pairs, tab-separated.
    ''' </summary>
    Public MustInherit Class DataSource
        Public Property DocName As String
        Public Property DocDisplayName As String
        Public Property DocText As String
        Public Property DocFields As String
        Public Property DocIsFile As Boolean
        Public Property DocCreatedDate As Date
        Public Property DocModifiedDate As Date

        Public MustOverride Function GetNextDoc() As Boolean
        Public MustOverride Function Rewind() As Boolean
    End Class

End Namespace

' Stand-in for the dtSearch Engine's IndexJob and its index: a plain file, index_a.ix, in the
' index folder. Its first line lists the stored field names; each further line is one document.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Text.RegularExpressions

Namespace dtSearch.Engine

    Friend Class IndexedDoc
        Public Name As String
        Public DisplayName As String
        Public IsFile As Boolean
        Public Created As Date
        Public Modified As Date
        ''' <summary>Name/value pairs, tab-separated.</summary>
        Public Fields As String
        ''' <summary>The text's words, then the field values' words, lower-cased.</summary>
        Public Words As String()

        ''' <summary>Fields as name/value pairs.</summary>
        Public Function FieldPairs() As List(Of KeyValuePair(Of String, String))
            Dim sPairs() As String = If(Fields, "").Split(ControlChars.Tab)
            Dim oFields As New List(Of KeyValuePair(Of String, String))
            For i As Integer = 0 To sPairs.Length - 2 Step 2
                oFields.Add(New KeyValuePair(Of String, String)(sPairs(i), sPairs(i + 1)))
            Next
            Return oFields
        End Function
    End Class

    Friend Class IndexFile

        Public StoredFields As New List(Of String)
        Public Docs As New List(Of IndexedDoc)

        Private Shared Function FileOf(ByVal sIndexPath As String) As String
            Return Path.Combine(sIndexPath, "index_a.ix")
        End Function

        ''' <summary>
        ''' Nothing where the folder holds no index.
        ''' </summary>
        Public Shared Function Load(ByVal sIndexPath As String) As IndexFile
            If Not File.Exists(FileOf(sIndexPath)) Then Return Nothing
            Dim oIndex As New IndexFile
            Dim sLines() As String = File.ReadAllLines(FileOf(sIndexPath))
            oIndex.StoredFields.AddRange(Unescape(sLines(0)).Split(New Char() {ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
            For i As Integer = 1 To sLines.Length - 1
                Dim sCols() As String = sLines(i).Split(ControlChars.Tab)
                oIndex.Docs.Add(New IndexedDoc With {.Name = Unescape(sCols(0)), .DisplayName = Unescape(sCols(1)),
                    .IsFile = sCols(2) = "1", .Created = New Date(CLng(sCols(3))), .Modified = New Date(CLng(sCols(4))),
                    .Fields = Unescape(sCols(5)), .Words = sCols(6).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)})
            Next
            Return oIndex
        End Function

        Public Sub Save(ByVal sIndexPath As String)
            Dim oLines As New List(Of String) From {Escape(String.Join(ControlChars.Tab, StoredFields))}
            For Each oDoc As IndexedDoc In Docs
                oLines.Add(String.Join(ControlChars.Tab, Escape(oDoc.Name), Escape(oDoc.DisplayName), If(oDoc.IsFile, "1", "0"),
                    oDoc.Created.Ticks, oDoc.Modified.Ticks, Escape(oDoc.Fields), String.Join(" ", oDoc.Words)))
            Next
            File.WriteAllLines(FileOf(sIndexPath), oLines)
        End Sub

        Public Function Remove(ByVal sName As String) As Integer
            Return Docs.RemoveAll(Function(d) String.Equals(d.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Escape(ByVal sValue As String) As String
            Return If(sValue, "").Replace("\", "\\").Replace(ControlChars.Tab, "\t").Replace(ControlChars.Cr, "\r").Replace(ControlChars.Lf, "\n")
        End Function

        Private Shared Function Unescape(ByVal sValue As String) As String
            Return Regex.Replace(sValue, "\\(.)", Function(m) If(m.Groups(1).Value = "t", ControlChars.Tab,
                If(m.Groups(1).Value = "r", ControlChars.Cr, If(m.Groups(1).Value = "n", ControlChars.Lf, m.Groups(1).Value))))
        End Function

        ''' <summary>
        ''' A request word or word-list pattern, with * and ? as wildcards, matched case-insensitively.
        ''' </summary>
        Public Shared Function Pattern(ByVal sWord As String) As Regex
            Return New Regex("^" & Regex.Escape(sWord).Replace("\*", "\w*").Replace("\?", "\w") & "$", RegexOptions.IgnoreCase)
        End Function

    End Class

    Public Class IndexJob

        Public Property IndexPath As String
        Public Property ActionCreate As Boolean
        Public Property ActionAdd As Boolean
        ''' <summary>
        ''' ActionCompress, CreateRelativePaths, CreateCaseSensitive, CreateAccentSensitive and
        ''' MaxMemToUseMB are set but never read, so they change nothing in this stub, whereas the
        ''' dtSearch Engine applies them when it indexes. Words are always lower-cased and matched
        ''' ignoring case.
        ''' </summary>
        Public Property ActionCompress As Boolean
        Public Property ActionRemoveDeleted As Boolean
        Public Property ActionRemoveListed As Boolean
        Public Property CreateRelativePaths As Boolean
        Public Property CreateCaseSensitive As Boolean
        Public Property CreateAccentSensitive As Boolean
        Public Property ToRemoveListName As String
        Public Property DataSourceToIndex As DataSource
        Public Property StoredFields As New StringCollection
        Public Property MaxMemToUseMB As Integer
        Public Property Errors As New JobErrorInfo

        ''' <summary>
        ''' Creates, then removes listed and deleted documents, then adds the data source's
        ''' documents, replacing those of the same name, and writes the index anew.
        ''' </summary>
        Public Function Execute() As Boolean
            Errors = New JobErrorInfo
            Try
                Dim oIndex As IndexFile = If(ActionCreate, New IndexFile, IndexFile.Load(IndexPath))
                If oIndex Is Nothing Then
                    Errors.Add(2, "No index in " & IndexPath)
                Else
                    Run(oIndex)
                    oIndex.Save(IndexPath)
                End If
            Catch ex As Exception
                Errors.Add(1, ex.Message)
            End Try
            Server.Log("IndexJob " & IndexPath, Errors)
            Return Errors.Count = 0
        End Function

        Private Sub Run(ByVal oIndex As IndexFile)
            For Each sList As String In StoredFields
                For Each sField As String In sList.Split(ControlChars.Tab)
                    If sField <> "" AndAlso Not oIndex.StoredFields.Contains(sField) Then oIndex.StoredFields.Add(sField)
                Next
            Next
            If ActionRemoveListed Then
                For Each sName As String In File.ReadAllLines(ToRemoveListName)
                    If sName.Trim = "" Then Continue For
                    If oIndex.Remove(sName.Trim) = 0 Then Errors.Add(16, sName.Trim & " is not in the index")
                Next
            End If
            If ActionRemoveDeleted Then
                oIndex.Docs.RemoveAll(Function(d) d.IsFile AndAlso Not File.Exists(d.Name))
            End If
            If ActionAdd AndAlso DataSourceToIndex IsNot Nothing Then
                Dim oSource As DataSource = DataSourceToIndex
                oSource.Rewind()
                Do While oSource.GetNextDoc()
                    Dim oDoc As New IndexedDoc With {.Name = oSource.DocName, .DisplayName = oSource.DocDisplayName,
                        .IsFile = oSource.DocIsFile, .Created = oSource.DocCreatedDate, .Modified = oSource.DocModifiedDate,
                        .Fields = oSource.DocFields}
                    Dim oWords As List(Of String) = FileConverter.WordsOf(If(oDoc.IsFile, FileConverter.ReadFile(oDoc.Name), oSource.DocText))
                    For Each oField As KeyValuePair(Of String, String) In oDoc.FieldPairs()
                        oWords.AddRange(FileConverter.WordsOf(oField.Value))
                    Next
                    oDoc.Words = oWords.ToArray()
                    oIndex.Remove(oDoc.Name)
                    oIndex.Docs.Add(oDoc)
                Loop
            End If
        End Sub

    End Class

End Namespace

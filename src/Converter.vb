' Wraps a dtSearch FileConverter so its settings and output can be handled as strings, integers
' and booleans, and adds a size cap on HTML output. Most properties pass straight through to the
' one converter in moDTConverter. The caller sets input, hit markers, format and MaxSize, then
' calls Execute, then reads OutputString or the output file, and then Errors. When MaxSize is
' positive, Execute and the OutputString getter send the text through CorrectTruncatedHTML, which
' cuts it to MaxSize characters and closes a cut-off HTML body.
Imports dtSearch.Engine

Public Class Converter

    Private moDTConverter As New FileConverter

    Public WriteOnly Property BeforeHit() As String
        Set(ByVal value As String)
            moDTConverter.BeforeHit = value
        End Set
    End Property

    Public WriteOnly Property AfterHit() As String
        Set(ByVal value As String)
            moDTConverter.AfterHit = value
        End Set
    End Property

    Public Property InputFile() As String
        Get
            Return moDTConverter.InputFile
        End Get
        Set(ByVal value As String)
            moDTConverter.InputFile = value
        End Set
    End Property

    Public Property InputFields() As String
        Get
            Return moDTConverter.InputFields
        End Get
        Set(ByVal value As String)
            moDTConverter.InputFields = value
        End Set
    End Property

    Public Property InputText() As String
        Get
            Return moDTConverter.InputText
        End Get
        Set(ByVal value As String)
            moDTConverter.InputText = value
        End Set
    End Property

    Public Property Hits() As String
        Get
            ' Joins the hit positions with single spaces, giving "" for none; {3, 12, 7} becomes
            ' "3 12 7", the form the setter parses.
            Dim laHitList() As Integer = moDTConverter.Hits()
            Dim lnHit As Integer
            Dim lsOutput As String = ""
            For lnHit = 0 To laHitList.Length - 1
                If lsOutput <> "" Then
                    lsOutput &= " "
                End If
                lsOutput &= laHitList(lnHit).ToString
            Next

            Return lsOutput
        End Get
        Set(ByVal value As String)

            Dim laOutput() As Integer = New Integer() {}
            ' Splitting on single spaces yields empty tokens where spaces repeat; those are
            ' skipped rather than treated as errors.
            Dim laValues() As String = value.Split(New Char() {" "c})
            Dim lnHit As Integer
            For lnHit = 0 To laValues.Length - 1
                If Not String.IsNullOrEmpty(laValues(lnHit)) Then
                    If laValues(lnHit) <> "" Then
                        ' -1 marks a token that failed to parse, so text, overflowing numbers and
                        ' a literal "-1" are all dropped; "3  12 x 7" sets {3, 12, 7}.
                        Dim lnVal As Integer = -1
                        Try
                            lnVal = Convert.ToInt32(laValues(lnHit))
                        Catch ex As Exception

                        End Try
                        If lnVal <> -1 Then
                            Array.Resize(laOutput, laOutput.Length + 1)
                            laOutput(laOutput.Length - 1) = lnVal
                        End If
                    End If
                End If
            Next

            moDTConverter.Hits = laOutput

        End Set
    End Property

    Public Property AlphabetLocation() As String
        Get
            Return moDTConverter.AlphabetLocation
        End Get
        Set(ByVal value As String)
            moDTConverter.AlphabetLocation = value
        End Set
    End Property

    Public Property OutputToString() As Boolean
        Get
            Return moDTConverter.OutputToString
        End Get
        Set(ByVal value As Boolean)
            moDTConverter.OutputToString = value
        End Set
    End Property

    Public Property OutputFile() As String
        Get
            Return moDTConverter.OutputFile
        End Get
        Set(ByVal value As String)
            moDTConverter.OutputFile = value
        End Set
    End Property

    Public Property OutputString() As String
        Get
            Dim lsOutput As String = moDTConverter.OutputString
            If String.IsNullOrEmpty(lsOutput) Then
                lsOutput = ""
            End If

            ' Repair runs only when a cap is set and the format is HTML or format 256; other
            ' formats are returned uncut.
            If (moDTConverter.OutputStringMaxSize > 0) Then
                Select Case moDTConverter.OutputFormat
                    Case OutputType.html, CType(256, OutputFormats)
                        lsOutput = CorrectTruncatedHTML(lsOutput)
                End Select
            End If

            Return lsOutput
        End Get
        Set(ByVal value As String)
            moDTConverter.OutputString = value
        End Set
    End Property

    Public Property OutputFormat() As Integer
        Get
            Return moDTConverter.OutputFormat
        End Get
        Set(ByVal value As Integer)
            moDTConverter.OutputFormat = value
        End Set
    End Property

    Public Property TimeoutSeconds() As Integer
        Get
            Return moDTConverter.TimeoutSeconds
        End Get
        Set(ByVal value As Integer)
            moDTConverter.TimeoutSeconds = value
        End Set
    End Property

    Public Property MaxSize() As Integer
        Get
            Return moDTConverter.OutputStringMaxSize
        End Get
        Set(ByVal value As Integer)
            moDTConverter.OutputStringMaxSize = value
        End Set
    End Property

    Public Sub Execute()
        ' The post-processing below covers only file output with a positive MaxSize; string output
        ' is capped later by the OutputString getter.
        moDTConverter.Execute()
        If moDTConverter.OutputToString = False Then
            If moDTConverter.OutputStringMaxSize > 0 Then
                Dim lbTimeout As Boolean = False
                ' Every error is scanned, so code 10 anywhere in the list, not only first, selects
                ' the string-output rerun.
                If moDTConverter.Errors.Count > 0 Then
                    Dim lnErr As Integer
                    For lnErr = 0 To moDTConverter.Errors.Count - 1

                        If moDTConverter.Errors.Code(lnErr) = 10 Then
                            lbTimeout = True
                        End If

                    Next
                End If
                If lbTimeout Then
                    ' The rerun writes to a string with TimeoutSeconds 0, then repairs the text
                    ' and writes it to OutputFile here; both settings stay changed on the
                    ' converter, so a later Execute skips this post-processing.
                    moDTConverter.OutputToString = True
                    moDTConverter.TimeoutSeconds = 0
                    moDTConverter.Execute()
                    Dim lsString As String = moDTConverter.OutputString
                    lsString = CorrectTruncatedHTML(lsString)

                    System.IO.File.WriteAllText(moDTConverter.OutputFile, lsString)
                Else
                    ' Otherwise, an existing file longer than MaxSize is read back, cut, repaired
                    ' and rewritten in place; the check uses byte length while the cut counts
                    ' characters, and non-HTML text is cut too.
                    If System.IO.File.Exists(moDTConverter.OutputFile) = True Then
                        Dim loFInfo As System.IO.FileInfo = FileIO.FileSystem.GetFileInfo(moDTConverter.OutputFile)
                        If loFInfo.Length > moDTConverter.OutputStringMaxSize Then
                            Dim lsString As String = System.IO.File.ReadAllText(moDTConverter.OutputFile)
                            lsString = CorrectTruncatedHTML(lsString)
                            System.IO.File.WriteAllText(moDTConverter.OutputFile, lsString)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Public ReadOnly Property ErrorCount() As Integer
        Get
            Try
                Return moDTConverter.Errors.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Errors() As String
        Get
            Try
                Dim lnErr As Integer
                Dim lsOutput As String = ""
                ' Each error becomes "code - message", with entries joined by CRLF; any exception
                ' gives "".
                For lnErr = 0 To moDTConverter.Errors.Count - 1
                    If lsOutput <> "" Then
                        lsOutput &= vbCrLf
                    End If
                    lsOutput &= moDTConverter.Errors.Code(lnErr).ToString & " - " & moDTConverter.Errors.Message(lnErr)
                Next

                Return lsOutput
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Cuts to MaxSize characters, then, for HTML that opens a body but never closes it, drops a
    ''' trailing partial tag and any unclosed table and appends closing tags. With MaxSize 40,
    ''' "&lt;html&gt;&lt;body&gt;&lt;p&gt;a&lt;/p&gt;&lt;table&gt;&lt;tr&gt;&lt;td&gt;xyz&lt;/td&gt;..."
    ''' is cut to "...&lt;td&gt;xyz&lt;/"; the partial "&lt;/" goes, then everything from the
    ''' unclosed "&lt;table", giving
    ''' "&lt;html&gt;&lt;body&gt;&lt;p&gt;a&lt;/p&gt;&lt;/body&gt;&lt;/html&gt;".
    ''' </summary>
    Private Function CorrectTruncatedHTML(ByVal sOriginal As String) As String

        If (moDTConverter.OutputStringMaxSize > 0) Then
            If sOriginal.Length > moDTConverter.OutputStringMaxSize Then
                sOriginal = sOriginal.Substring(0, moDTConverter.OutputStringMaxSize)
            End If
        End If

        Dim lsOutput As String = sOriginal

        Dim lnPos As Integer

        ' Matching is case-insensitive in the current culture, so "</BODY>" also counts.
        lnPos = lsOutput.LastIndexOf("</body>", StringComparison.CurrentCultureIgnoreCase)
        If (lnPos >= 0) Then
            ' Already valid enough for the body
            Return lsOutput
        End If

        lnPos = lsOutput.IndexOf("<body", StringComparison.CurrentCultureIgnoreCase)
        If (lnPos < 0) Then
            ' No body to edit
            Return lsOutput
        End If

        ' A final "<" with no ">" after it is a tag cut midway; removing it keeps the appended
        ' tags from landing inside it.
        lnPos = lsOutput.LastIndexOf("<")
        If (lnPos < 0) Then
            ' No opening of tag
            Return lsOutput
        End If

        Dim lnEnd As Integer = lsOutput.IndexOf(">", lnPos)
        If lnEnd < 0 Then
            ' No end to tag
            lsOutput = lsOutput.Substring(0, lnPos)
        End If

        ' Check for table start
        lnPos = lsOutput.IndexOf("<table", StringComparison.CurrentCultureIgnoreCase)
        ' A table with no "</table>" after its start is cut off along with everything after it.
        While lnPos >= 0
            Dim lbPass As Boolean = False
            'Check for table end
            lnEnd = lsOutput.IndexOf("</table>", lnPos, StringComparison.CurrentCultureIgnoreCase)
            If lnEnd < 0 Then
                ' No table end
                lsOutput = lsOutput.Substring(0, lnPos)
                Exit While
            End If
            Dim lnNextTable As Integer = lsOutput.IndexOf("<table", lnPos + 1, StringComparison.CurrentCultureIgnoreCase)
            If lnNextTable < 0 Then
                ' Only one table, have found a valid end already
                ' Exit loop
                Exit While
            End If
            ' A next table that opens after this close is a sibling and the scan moves on;
            ' otherwise it is nested, and the inner loop pairs each later close with each later
            ' open.
            If lnNextTable > lnEnd Then
                ' Don't need to worry about nested tables
                lnPos = lnNextTable
            Else
                ' Add loop to handle checking nested tables
                lbPass = True
                While lbPass
                    ' With no further close, the cut is made at lnPos, the start of the outermost
                    ' table, dropping the whole nest.
                    Dim lnNextEnd As Integer = lsOutput.IndexOf("</table>", lnEnd + 1, StringComparison.CurrentCultureIgnoreCase)
                    If lnNextEnd < 0 Then
                        ' Nested table does not have an end, Truncate to lnPos, exit loop
                        lsOutput = lsOutput.Substring(0, lnPos)
                        lbPass = False
                        ' Exit While leaves only the inner loop, so setting lnPos to -1 is what
                        ' also ends the outer loop.
                        lnPos = -1
                        Exit While
                    End If
                    ' Nested table ended, reset variables
                    lbPass = False
                    lnEnd = lnNextEnd

                    ' For "<table>A<table>B</table>C</table>", the first close pairs with the
                    ' nested open, lnEnd moves to the outer close, no further "<table" exists, and
                    ' the text is kept whole.
                    lnNextTable = lsOutput.IndexOf("<table", lnNextTable + 1, StringComparison.CurrentCultureIgnoreCase)
                    If lnNextTable < 0 Then
                        ' No nested child table. Parent closed. File constructed properly, exiting outer loops
                        lnPos = -1
                        Exit While
                    End If
                    If lnNextTable > lnEnd Then
                        ' First table closed before next table set. Fine, exit inner loop
                        lnPos = lnNextTable
                    Else
                        ' Check depth of nested table, set lbPass to true
                        lbPass = True
                    End If
                End While
            End If
        End While
        ' On this path the closing tags are added even when no table was cut.
        lsOutput &= "</body></html>"

        Return lsOutput
    End Function

End Class

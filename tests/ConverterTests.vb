Imports System.IO
Imports Xunit

Public Class ConverterTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test calls NewFolder again and writes to
    ''' its own folder.
    ''' </summary>
    Private ReadOnly msFolder As String = NewFolder()

    <Fact>
    Public Sub ConvertsAFileToHtmlOrTextWithHitsMarked()
        Dim sFile As String = Path.Combine(msFolder, "a.txt")
        File.WriteAllText(sFile, "alpha beta gamma" & vbCrLf & "delta")
        Dim oConverter As New Converter
        oConverter.InputFile = sFile
        oConverter.OutputFormat = OutputType.html
        oConverter.OutputToString = True
        ' Hits are word numbers counted from 0, so "0 2" marks the first and third words, alpha
        ' and gamma.
        oConverter.Hits = "0 2"
        oConverter.BeforeHit = "<b>"
        oConverter.AfterHit = "</b>"
        oConverter.Execute()
        Assert.Equal(0, oConverter.ErrorCount)
        ' The input is plain text, not markup. The expected HTML therefore keeps the CR of the
        ' CRLF and puts "<br>" in front of the LF.
        Assert.Equal("<html><body><b>alpha</b> beta <b>gamma</b>" & vbCr & "<br>" & vbLf & "delta</body></html>", oConverter.OutputString)
        ' The same converter is run again with plain output to a file. The hits stay marked, there
        ' is no html or body wrapper, and the CRLF comes through unchanged.
        oConverter.OutputFormat = dtSearch.Engine.OutputFormats.itAnsi
        oConverter.OutputToString = False
        oConverter.OutputFile = Path.Combine(msFolder, "a.out")
        oConverter.Execute()
        Assert.Equal("<b>alpha</b> beta <b>gamma</b>" & vbCrLf & "delta", File.ReadAllText(oConverter.OutputFile))
    End Sub

    <Fact>
    Public Sub HitsKeepOnlyTheNumbersThatParse()
        Dim oConverter As New Converter
        oConverter.Hits = "5  x 12 -1 7"
        ' Empty entries between the double space, the non-number x and the negative -1 are all
        ' dropped.
        Assert.Equal("5 12 7", oConverter.Hits)
    End Sub

    ''' <summary>
    ''' Each case cuts the output at MaxSize and closes body and html. In the second case, 31
    ''' characters end inside "&lt;td c", and that partial tag is dropped. Where a table is left
    ''' unclosed, the table and its text are removed, as with "tail" and "b". A nested table that is
    ''' fully closed is kept, along with the text after it.
    ''' </summary>
    <Theory>
    <InlineData("<html><body><p>one two</p></body></html>", 100, "<html><body><p>one two</p></body></html>")>
    <InlineData("<html><body><p>one two</p><td class=""x"">", 31, "<html><body><p>one two</p></body></html>")>
    <InlineData("<html><body><p>keep</p><table><tr><td><table><tr><td>in</td></tr></table>tail", 100, "<html><body><p>keep</p></body></html>")>
    <InlineData("<html><body><table><tr><td><table><tr><td>in</td></tr></table></td></tr></table>end", 100, "<html><body><table><tr><td><table><tr><td>in</td></tr></table></td></tr></table>end</body></html>")>
    <InlineData("<html><body><table><tr><td>a</td></tr></table><table><tr><td>b", 100, "<html><body><table><tr><td>a</td></tr></table></body></html>")>
    Public Sub TruncatedHtmlIsCutAndClosed(ByVal sInput As String, ByVal nMaxSize As Integer, ByVal sExpected As String)
        Dim oConverter As New Converter
        oConverter.InputText = sInput
        oConverter.OutputFormat = OutputType.html
        oConverter.OutputToString = True
        oConverter.MaxSize = nMaxSize
        oConverter.Execute()
        Assert.Equal(sExpected, oConverter.OutputString)
    End Sub

    <Fact>
    Public Sub AFileOverMaxSizeIsCutAndClosed()
        Dim oConverter As New Converter
        oConverter.InputText = "<html><body><p>one two three four</p></body></html>"
        oConverter.OutputFormat = OutputType.html
        oConverter.OutputFile = Path.Combine(msFolder, "cut.html")
        oConverter.MaxSize = 22
        oConverter.Execute()
        ' "<html><body><p>one two" is exactly 22 characters, so the file output is cut after
        ' "two". Body and html are closed after the cut, but p is left open.
        Assert.Equal("<html><body><p>one two</body></html>", File.ReadAllText(oConverter.OutputFile))
    End Sub

    <Fact>
    Public Sub AMissingFileIsAnError()
        Dim oConverter As New Converter
        oConverter.InputFile = Path.Combine(msFolder, "none.txt")
        oConverter.OutputToString = True
        oConverter.Execute()
        Assert.Equal(1, oConverter.ErrorCount)
        ' The single error is expected to name the missing file.
        Assert.Contains("none.txt", oConverter.Errors)
    End Sub

End Class

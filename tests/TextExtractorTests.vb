Imports System.IO
Imports Xunit

Public Class TextExtractorTests

    Private ReadOnly msFolder As String = NewFolder()

    ''' <summary>
    ''' A new extractor is made on every call, so nErrors reports the errors of that one file only
    ''' and does not accumulate across calls.
    ''' </summary>
    Private Function Extract(ByVal sFile As String, Optional ByRef nErrors As Integer = 0) As String
        Dim oExtractor As New TextExtractor
        oExtractor.InputFile = sFile
        oExtractor.Execute()
        nErrors = oExtractor.ErrorCount
        Return oExtractor.OutputString
    End Function

    Private Function WriteFile(ByVal sName As String, ByVal sText As String) As String
        File.WriteAllText(Path.Combine(msFolder, sName), sText)
        Return Path.Combine(msFolder, sName)
    End Function

    <Fact>
    Public Sub ExtractsTheTextOfTextHtmlAndRtfFiles()
        Assert.Equal("plain words", Extract(WriteFile("a.txt", "plain words")))
        ' The extension is matched regardless of case. The title and body come out on separate
        ' lines with "&amp;" decoded. Trim removes surrounding whitespace.
        Assert.Equal("Title" & vbCrLf & "Hello & welcome", Extract(WriteFile("a.HTML", "<html><head><title>Title</title></head><body>Hello &amp; welcome</body></html>")).Trim())
        ' Control words and groups are dropped, and the \'e9 escape is decoded to "é".
        Assert.Equal("Rich bold café", Extract(WriteFile("a.rtf", "{\rtf1\ansi Rich {\b bold} caf\'e9}")).Trim())
    End Sub

    <Fact>
    Public Sub ExtractsAMessageWithItsAttachments()
        Dim sInner As String = WriteMsg(Path.Combine(msFolder, "inner.msg"), "Inner", "Nested body", {"cy@example.com", "Cy"})
        Dim sFile As String = WriteMsg(Path.Combine(msFolder, "m.msg"), "Plan", "Body text", {"bob@example.com", "Bob", "dee@example.com", "Dee"},
                                       WriteFile("notes.txt", "Attached notes"), sInner)
        ' The number of *notes.txt files in the temp folder must be the same after extraction, so
        ' the attachment leaves no file behind there.
        Dim nLeft As Integer = Directory.GetFiles(Path.GetTempPath(), "*notes.txt").Length
        Dim sText As String = Extract(sFile)
        Assert.Equal(nLeft, Directory.GetFiles(Path.GetTempPath(), "*notes.txt").Length)
        ' The expected header is "From" with the sender address, then "To:" with two spaces and
        ' comma-joined addresses, then the send time as dd MMM yyyy HH:mm:ss, then the subject and
        ' the body.
        Assert.StartsWith("From: ann@example.com" & vbCrLf & "To:  bob@example.com, dee@example.com" & vbCrLf &
                          "Sent: 04 Mar 2026 05:06:07" & vbCrLf & "Plan" & vbCrLf & "Body text", sText)
        ' The attachment's text follows a blank line. The nested message adds its own subject and
        ' body.
        Assert.Contains(vbCrLf & vbCrLf & "Attached notes", sText)
        Assert.Contains(vbCrLf & "Inner" & vbCrLf & "Nested body", sText)
    End Sub

    <Fact>
    Public Sub RecipientsFallBackToTheirNameAndImagesAreSkipped()
        ' A recipient with an empty address is listed by name. The .png holds plain text, yet its
        ' content must not appear in the output.
        Dim sFile As String = WriteMsg(Path.Combine(msFolder, "m.msg"), "Plan", "Body", {"", "Bob Only", "dee@example.com", "Dee"},
                                       WriteFile("photo.png", "secret pixels"), WriteFile("notes.txt", "Attached notes"))
        Dim sText As String = Extract(sFile)
        Assert.Contains("To:  Bob Only, dee@example.com" & vbCrLf, sText)
        Assert.DoesNotContain("secret", sText)
        Assert.Contains("Attached notes", sText)
    End Sub

    <Fact>
    Public Sub AMissingFileIsAnError()
        Dim nErrors As Integer
        ' A missing text file gives empty output and one error, while a missing message counts two
        ' errors for a single extraction.
        Assert.Equal("", Extract(Path.Combine(msFolder, "none.txt"), nErrors))
        Assert.Equal(1, nErrors)
        Extract(Path.Combine(msFolder, "none.msg"), nErrors)
        Assert.Equal(2, nErrors)
    End Sub

End Class

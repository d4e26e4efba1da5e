Imports System.IO
Imports Xunit

Public Class MessageTests

    Private ReadOnly msFolder As String = NewFolder()

    <Fact>
    Public Sub AMessageBecomesHtmlWithAHeaderAndAMirror()
        Dim sFile As String = WriteMsg(Path.Combine(msFolder, "x.msg"), "Plan", "The budget is ready.", {"bob@example.com", "Bob"})
        Dim oElement As New clsDSElement
        ' Assigning DocName to a .msg converts it to HTML text, so the element no longer counts as
        ' a file.
        oElement.DocName = sFile
        Assert.False(oElement.DocIsFile)
        Dim nBody As Integer = oElement.DocText.IndexOf("<body>")
        ' 6 is the length of "<body>", so the field header must start right after the opening body
        ' tag.
        Assert.Equal(nBody + 6, oElement.DocText.IndexOf("<!-- [[ Fields-->"))
        For Each sLabel As String In {"Sender: ", "Subject: ", "Recipient: ", "Sent Date: ", "Type: "}
            Assert.Contains(">" & sLabel & "<", oElement.DocText)
        Next
        Assert.Contains("The budget is ready.", oElement.DocText)
        ' The mirror is written next to the message as <name>_mirror.mir and holds exactly the
        ' generated text.
        Dim sMirror As String = Path.Combine(msFolder, "x_mirror.mir")
        Assert.Equal(oElement.DocText, File.ReadAllText(sMirror))

        ' A current mirror is read back; one older than the message is written anew.
        File.WriteAllText(sMirror, "from the mirror", Text.Encoding.Unicode)
        ' The mirror is now newer than the message, so reassigning DocName returns its content
        ' unchanged.
        oElement.DocName = sFile
        Assert.Equal("from the mirror", oElement.DocText)
        ' Backdating the mirror to a minute before the message makes it stale, so the message is
        ' converted again.
        File.SetLastWriteTimeUtc(sMirror, File.GetLastWriteTimeUtc(sFile).AddMinutes(-1))
        oElement.DocName = sFile
        Assert.Contains("The budget is ready.", oElement.DocText)
    End Sub

    <Fact>
    Public Sub HeaderValuesAreEscapedAndRecipientsJoined()
        Dim sFile As String = WriteMsg(Path.Combine(msFolder, "y.msg"), "Budget & plan Ω", "Body", {"bob@example.com", "Bob", "cy@example.com", "Cy <Ops>"})
        Dim oElement As New clsDSElement
        oElement.DocName = sFile
        Assert.Contains(">Ann Lee<!-- field: -->", oElement.DocText)
        ' "&" and "Ω" become decimal character references, Ω being code point 937. Each header
        ' value ends with the field comment.
        Assert.Contains(">Budget &#38; plan &#937;<!-- field: -->", oElement.DocText)
        ' Recipients show their names rather than their addresses, joined by <br>. The angle
        ' brackets are escaped as well.
        Assert.Contains(">Bob<br>Cy &#60;Ops&#62;" & vbCrLf, oElement.DocText)
    End Sub

End Class

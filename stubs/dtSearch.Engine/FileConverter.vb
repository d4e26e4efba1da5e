' Stand-in for the dtSearch Engine's FileConverter: text, HTML/XML and RTF (RTF through the NuGet
' package RtfPipe) to plain text or HTML, with hits marked; other binary input gives its runs of
' printable characters. IndexJob counts a document's words the same way.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace dtSearch.Engine

    Public Enum OutputFormats
        itAnsi = 1
        itHTML = 226
    End Enum

    Public Class FileConverter
        Implements IDisposable

        Private Shared ReadOnly moTag As New Regex("(<!--.*?-->|<script.*?</script>|<style.*?</style>|<[^>]*>)", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Private Shared ReadOnly moBlockTag As New Regex("^</?(br|p|div|tr|li|h\d|table|title)\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly moWord As New Regex("\w+")

        Public Property InputFile As String
        Public Property InputText As String
        Public Property InputFields As String
        Public Property AlphabetLocation As String
        Public Property BeforeHit As String = ""
        Public Property AfterHit As String = ""
        ''' <summary>Word numbers in the text, counted from 0.</summary>
        Public Property Hits As Integer() = New Integer() {}
        Public Property OutputFormat As OutputFormats
        Public Property OutputToString As Boolean
        Public Property OutputFile As String
        Public Property OutputString As String
        ''' <summary>Cuts string output only.</summary>
        Public Property OutputStringMaxSize As Integer
        Public Property TimeoutSeconds As Integer
        Public Property Errors As New JobErrorInfo

        ''' <summary>
        ''' Reads InputText or else InputFile, and writes OutputString or OutputFile.
        ''' </summary>
        Public Sub Execute()
            Errors = New JobErrorInfo
            Dim sSource As String = InputText
            If String.IsNullOrEmpty(sSource) Then
                If File.Exists(InputFile) Then
                    sSource = ReadFile(InputFile)
                Else
                    Errors.Add(3, "Cannot open the input file " & InputFile)
                End If
            End If
            If sSource IsNot Nothing Then
                Dim sOutput As String = Render(sSource, New List(Of String))
                If Not OutputToString Then
                    File.WriteAllText(OutputFile, sOutput)
                ElseIf OutputStringMaxSize > 0 AndAlso sOutput.Length > OutputStringMaxSize Then
                    OutputString = sOutput.Substring(0, OutputStringMaxSize)
                Else
                    OutputString = sOutput
                End If
            End If
            Server.Log("FileConverter " & InputFile, Errors)
        End Sub

        ''' <summary>
        ''' A file's text; for binary data, its runs of four or more printable characters, a line each.
        ''' </summary>
        Friend Shared Function ReadFile(ByVal sFile As String) As String
            Dim bData() As Byte = File.ReadAllBytes(sFile)
            Dim sText As String
            Using oReader As New StreamReader(New MemoryStream(bData), Encoding.UTF8, True)
                sText = oReader.ReadToEnd()
            End Using
            If sText.IndexOf(ControlChars.NullChar) < 0 Then Return sText
            Dim oRuns As MatchCollection = Regex.Matches(Encoding.GetEncoding("iso-8859-1").GetString(bData), "[\x20-\x7E]{4,}")
            Return String.Join(vbCrLf, oRuns.Cast(Of Match)().Select(Function(m) m.Value))
        End Function

        ''' <summary>
        ''' The lower-cased words of a text, counted as Execute counts them for Hits.
        ''' </summary>
        Friend Shared Function WordsOf(ByVal sText As String) As List(Of String)
            Dim oWords As New List(Of String)
            Call New FileConverter With {.OutputFormat = OutputFormats.itAnsi}.Render(If(sText, ""), oWords)
            Return oWords
        End Function

        ''' <summary>
        ''' Words are counted in the text between tags; tags, comments, scripts and styles are kept
        ''' for HTML output. Text that is not HTML gets an html and body tag around it.
        ''' </summary>
        Private Function Render(ByVal sSource As String, ByVal oWords As List(Of String)) As String
            If sSource.StartsWith("{\rtf") Then sSource = RtfPipe.Rtf.ToHtml(sSource)
            Dim bMarkup As Boolean = sSource.TrimStart().StartsWith("<")
            Dim bHtml As Boolean = OutputFormat = OutputFormats.itHTML
            Dim oHits As New HashSet(Of Integer)(Hits)
            Dim dDeadline As Date = If(TimeoutSeconds > 0, Date.Now.AddSeconds(TimeoutSeconds), Date.MaxValue)
            Dim oOut As New StringBuilder
            Dim sParts() As String = If(bMarkup, moTag.Split(sSource), New String() {sSource})
            For i As Integer = 0 To sParts.Length - 1
                If Errors.Count > 0 Then Exit For
                If i Mod 2 = 1 Then
                    If bHtml Then
                        oOut.Append(sParts(i))
                    ElseIf moBlockTag.IsMatch(sParts(i)) Then
                        oOut.Append(vbCrLf)
                    End If
                    Continue For
                End If
                Dim sText As String = If(bMarkup, WebUtility.HtmlDecode(sParts(i)), sParts(i))
                Dim nLast As Integer = 0
                For Each oMatch As Match In moWord.Matches(sText)
                    If Date.Now > dDeadline Then
                        Errors.Add(10, "The conversion timed out")
                        Exit For
                    End If
                    oOut.Append(Encode(sText.Substring(nLast, oMatch.Index - nLast), bHtml, bMarkup))
                    Dim sWord As String = Encode(oMatch.Value, bHtml, bMarkup)
                    oOut.Append(If(oHits.Contains(oWords.Count), BeforeHit & sWord & AfterHit, sWord))
                    oWords.Add(oMatch.Value.ToLower())
                    nLast = oMatch.Index + oMatch.Length
                Next
                oOut.Append(Encode(sText.Substring(nLast), bHtml, bMarkup))
            Next
            If bHtml AndAlso sSource.IndexOf("<body", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return "<html><body>" & oOut.ToString() & "</body></html>"
            End If
            Return oOut.ToString()
        End Function

        Private Shared Function Encode(ByVal sText As String, ByVal bHtml As Boolean, ByVal bMarkup As Boolean) As String
            If Not bHtml Then Return sText
            sText = WebUtility.HtmlEncode(sText)
            Return If(bMarkup, sText, sText.Replace(vbLf, "<br>" & vbLf))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

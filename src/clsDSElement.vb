' Describes one document for the search index: its path, display name, dates, text and a sorted
' set of named fields. Setting DocName classifies the file by extension, and for .msg files it
' builds the text as HTML at once. It either reads a cached "_mirror.mir" file beside the message
' or parses the message, converts its body to HTML and writes that cache. The HTML path runs
' GetMSGDocText, then SetHTMLBody, then SetHTMLHeader, which inserts a table of sender, subject,
' recipients, sent date and type. AddDocField keeps fields ordered by case-insensitive name, and
' DocFields and DocFieldList serialize them as tab-separated text.
Imports System.IO
Imports iwantedue.OutlookStorage

Public Class clsDSElement

    Private mstrDocName As String
    Private mstrDocDisplayName As String
    Private mstrDocText As String
    Private mstrDocType As String
    ''' <summary>
    ''' Holds cDocField items kept in ascending lower-case name order by AddDocField; names are
    ''' unique ignoring case.
    ''' </summary>
    Private mcolDocFields As New Collection
    Private mdDocCreatedDate As Date
    Private mdDocModifiedDate As Date
    ''' <summary>
    ''' True only for extensions in the document list of the DocName setter; clsDS passes it to the
    ''' engine as DocIsFile.
    ''' </summary>
    Private mblnDocIsFile As Boolean

    ''' <summary>
    ''' Message metadata filled by GetMSGDocText and read by SetHTMLHeader when it builds the header
    ''' table.
    ''' </summary>
    Private mstrSubject As String = ""
    Private mstrFrom As String = ""
    Private msSent As String = ""
    ''' <summary>
    ''' Nothing until a message is parsed; SetHTMLHeader reads its Length, and it only runs after
    ''' the parse has filled it.
    ''' </summary>
    Private mstrRecipientNames() As String = Nothing


    Public Property DocCreatedDate() As Date
        Get
            DocCreatedDate = mdDocCreatedDate
        End Get
        Set(ByVal Value As Date)
            mdDocCreatedDate = Value
        End Set
    End Property

    Public Property DocModifiedDate() As Date
        Get
            DocModifiedDate = mdDocModifiedDate
        End Get
        Set(ByVal Value As Date)
            mdDocModifiedDate = Value
        End Set
    End Property

    Public Property DocName() As String
        Get
            DocName = mstrDocName
        End Get
        Set(ByVal Value As String)
            Dim i As Long

            ' Stored before the type check because GetMSGDocText reads mstrDocName.
            mstrDocName = Value
            mstrSubject = ""

            ' The extension is the text after the last dot, upper-cased; "C:\Mail\a.b.msg" gives
            ' "MSG". A name with no dot leaves the type empty and falls to Case Else.
            i = Value.LastIndexOf(".")
            mstrDocType = ""
            If i >= 0 Then
                mstrDocType = Value.Substring(i + 1).ToUpper
            End If

            ' Only the document-type list sets the flag True; every other branch, including
            ' unknown extensions, sets it False.
            Select Case mstrDocType
                Case "JPG", "JPEG", "GIF", "TIF", "TIFF", "BMP", "G3N", "PNG", "ZIP", "XSD", "ZAP", "RAR"
                    mblnDocIsFile = False
                Case "WAV", "MP3", "TXD", "TXR", "TPS", "WMV"
                    mblnDocIsFile = False
                ' For a message the text is built right here, so setting DocName on a .msg path
                ' reads and may write files and can throw if the message cannot be opened.
                Case "MSG"
                    mblnDocIsFile = False

                    'get subject, html body and recipient names
                    GetMSGDocText()

                Case "DOC", "DOCX", "XLS", "XLSX", "PPT", "PPTX", "PDF", "PUB", "D", "LOG", "XML", "HTM", "HTML", "TXT", "RTF", "WPD"
                    mblnDocIsFile = True
                Case "EXE", "DLL", "OCX", "APP", "RPT", "OFT", "MAI", "JP", "DO", "SQL"
                    mblnDocIsFile = False
                Case Else
                    mblnDocIsFile = False
            End Select

        End Set
    End Property

    Public Property DocDisplayName() As String
        Get
            DocDisplayName = mstrDocDisplayName
        End Get
        Set(ByVal Value As String)
            mstrDocDisplayName = Value
        End Set
    End Property

    Public Property DocText() As String
        Get
            ' Returns "" instead of Nothing when no text was set.
            If String.IsNullOrEmpty(mstrDocText) Then Return ""

            DocText = mstrDocText
        End Get
        Set(ByVal Value As String)
            mstrDocText = Value
        End Set
    End Property

    Public Function DocIsFile() As Boolean

        Try
            If mblnDocIsFile = True Then
                DocIsFile = True
            Else
                DocIsFile = False
            End If
        Catch ex As Exception
            DocIsFile = False
        End Try

    End Function

    Public Sub AddDocField(ByVal strField As String, ByVal strValue As String)

        Dim oDocField As New cDocField
        Dim oDocFieldInColl As cDocField
        Dim i As Integer

        ' A missing value becomes empty, while a missing name ignores the call.
        If String.IsNullOrEmpty(strValue) Then strValue = ""
        If String.IsNullOrEmpty(strField) Then Exit Sub

        ' Tabs become spaces because DocFields and DocFieldList use tabs as separators.
        strField = strField.Replace(Chr(9), Chr(32)).Trim
        strValue = strValue.Replace(Chr(9), Chr(32)).Trim
        If strField = "" Then Exit Sub
        ' A blank value is stored as one space so DocFields, which skips empty values, still emits
        ' the field.
        If strValue = "" Then strValue = " "

        oDocField.sFieldName = strField
        oDocField.sFieldValue = strValue

        ' In one pass, a case-insensitive name match updates the value in place, and the first
        ' name that sorts after the new one marks the insert point. With "Author" and "Title"
        ' stored, adding "date" inserts before "Title" at index 2.
        For i = 1 To mcolDocFields.Count
            oDocFieldInColl = mcolDocFields.Item(i)

            If oDocFieldInColl.sFieldName.ToLower = oDocField.sFieldName.ToLower Then
                If oDocFieldInColl.sFieldValue = oDocField.sFieldValue Then
                    Exit Sub
                Else
                    ' The stored name keeps its original casing; only the value is replaced.
                    oDocFieldInColl.sFieldValue = oDocField.sFieldValue
                    Exit Sub
                End If
            End If

            If oDocFieldInColl.sFieldName.ToLower > oDocField.sFieldName.ToLower Then
                mcolDocFields.Add(oDocField, , i)
                Exit Sub
            End If
        Next

        ' Reached when the list is empty or no stored name sorts after the new one, so the field
        ' goes at the end.
        mcolDocFields.Add(oDocField)

    End Sub


    ''' <summary>
    ''' Produces name, tab, value, tab, name and so on; Author/Ann and Title/Q1 give
    ''' "Author&lt;TAB&gt;Ann&lt;TAB&gt;Title&lt;TAB&gt;Q1". Fields with an empty value are left
    ''' out.
    ''' </summary>
    Public Function DocFields() As String

        Dim i As Integer
        Dim strFields As String = ""
        Dim oDocField As cDocField

        For i = 1 To mcolDocFields.Count
            oDocField = mcolDocFields.Item(i)

            If oDocField.sFieldValue <> "" Then
                If strFields <> "" Then
                    strFields = strFields & vbTab
                End If
                strFields = strFields & oDocField.sFieldName & vbTab & oDocField.sFieldValue
            End If
        Next

        Return strFields

    End Function

    ''' <summary>
    ''' Same order and skip rule as DocFields, but only the names, tab-separated.
    ''' </summary>
    Public Function DocFieldList()

        Dim i As Long
        Dim strFields As String = ""
        Dim oDocField As cDocField

        For i = 1 To mcolDocFields.Count
            oDocField = mcolDocFields.Item(i)

            If oDocField.sFieldValue <> "" Then
                If strFields <> "" Then
                    strFields = strFields & vbTab
                End If
                strFields = strFields & oDocField.sFieldName
            End If
        Next

        Return strFields

    End Function

    Public Sub New()
        MyBase.New()

    End Sub

    Private Sub GetMSGDocText()

        ' Cache path is the message path cut before its last ".msg" (any case) plus "_mirror.mir",
        ' so "C:\m\a.msg" gives "C:\m\a_mirror.mir". Only called when the extension is MSG, so the
        ' search finds it.
        Dim strDocNameSummary As String = mstrDocName.Substring(0, mstrDocName.LastIndexOf(".msg", StringComparison.CurrentCultureIgnoreCase)) & "_mirror.mir"

        'use HTML Body mirror file if exists and is newer than the msg file.
        If File.Exists(strDocNameSummary) Then
            ' The cache is used when it is at least as new as the message; the write below copies
            ' the message's time onto it, so an unchanged message hits the cache. On this path
            ' subject, sender and recipients are not read.
            If File.GetLastWriteTimeUtc(strDocNameSummary) >= File.GetLastWriteTimeUtc(mstrDocName) Then
                'read html body from file
                mstrDocText = File.ReadAllText(strDocNameSummary, System.Text.Encoding.Unicode)
                Exit Sub
            End If
        End If

        'clear last values
        mstrSubject = ""
        mstrFrom = ""
        mstrRecipientNames = Nothing

        'open msg file
        Dim msgStream As Stream = File.Open(mstrDocName, FileMode.Open, FileAccess.Read)
        Dim msg As iwantedue.OutlookStorage.Message
        Try
            msg = New iwantedue.OutlookStorage.Message(msgStream)

            'get subject, etc
            mstrSubject = msg.Subject
            mstrFrom = msg.From
            msSent = msg.ReceivedOrSentTime.ToString

            'get recipients
            ReDim mstrRecipientNames(msg.Recipients.Count - 1)
            For intLoop As Integer = 0 To msg.Recipients.Count - 1
                Dim oRecipient As Recipient = msg.Recipients(intLoop)
                mstrRecipientNames(intLoop) = oRecipient.DisplayName
            Next
        Finally
            'close msg file
            msgStream.Dispose()
        End Try

        'get HTML body
        mstrDocText = msg.BodyHTML

        'ensure not null
        If String.IsNullOrEmpty(mstrDocText) Then mstrDocText = ""

        'if not html then use formatted body
        If InStr(mstrDocText, "<html ", vbTextCompare) = 0 Then
            mstrDocText = ""
        End If

        'convert body to HTML and add header to set
        SetHTMLBody(msg)

        msg.Dispose()

        msgStream = Nothing
        msg = Nothing

        'write html body to file
        System.IO.File.WriteAllText(strDocNameSummary, mstrDocText, System.Text.Encoding.Unicode)
        System.IO.File.SetCreationTimeUtc(strDocNameSummary, File.GetCreationTimeUtc(mstrDocName))
        System.IO.File.SetLastAccessTimeUtc(strDocNameSummary, File.GetLastAccessTimeUtc(mstrDocName))
        System.IO.File.SetLastWriteTimeUtc(strDocNameSummary, File.GetLastWriteTimeUtc(mstrDocName))

    End Sub

    Private Sub SetHTMLBody(ByVal oMsg As iwantedue.OutlookStorage.Message)

        'exit if has HTML
        If mstrDocText <> "" Then
            Exit Sub
        End If

        'get body
        Dim strBody As String = oMsg.BodyRTF
        Dim intPos1 As Integer
        Dim intPos2 As Integer

        'convert body to HTML
        Dim oConverter As New Converter

        'if rich text then (ONLY PROCESSING RICH TEXT)
        If strBody <> "" Then
            'output rich text to a temporary file so that the converter component can read it
            Dim rtfText As New Text.StringBuilder(strBody)
            ' GetTempFileName creates an empty file at tempBase; the extended name holds the body,
            ' and both files are deleted in Finally.
            Dim tempBase As String = IO.Path.GetTempFileName
            Dim tempFile As String = tempBase & ".rtf"
            Dim oWriter As New StreamWriter(tempFile)
            oWriter.Write(rtfText.ToString)
            oWriter.Dispose()

            'release string builder
            rtfText = Nothing

            'use converter component to extract the html from the temp file
            oConverter.InputFile = tempFile
            oConverter.OutputFormat = OutputType.html
            oConverter.OutputToString = True
            Try
                oConverter.Execute()

                'get string
                mstrDocText = oConverter.OutputString

                'release instance
                oConverter = Nothing
            Finally
                'delete the temp file now we don't need it anymore
                System.IO.File.Delete(tempFile)
                System.IO.File.Delete(tempBase)
            End Try

            'release temp file stream
            System.GC.Collect()
        Else
            'get body
            strBody = oMsg.BodyText

            'output text to a temporary file so that the converter component can read it
            Dim rtfText As New Text.StringBuilder(strBody)
            ' Same steps as the RTF branch, but the temp file gets a ".txt" extension and holds
            ' BodyText.
            Dim tempBase As String = IO.Path.GetTempFileName
            Dim tempFile As String = tempBase & ".txt"
            Dim oWriter As New StreamWriter(tempFile)
            oWriter.Write(rtfText.ToString)
            oWriter.Dispose()

            'release string builder
            rtfText = Nothing

            'use converter component to extract the html from the temp file
            oConverter.InputFile = tempFile
            oConverter.OutputFormat = OutputType.html
            oConverter.OutputToString = True
            Try
                oConverter.Execute()

                mstrDocText = oConverter.OutputString

                'release instance
                oConverter = Nothing
            Finally
                'delete the temp file now we don't need it anymore
                System.IO.File.Delete(tempFile)
                System.IO.File.Delete(tempBase)
            End Try

            'release temp file stream
            System.GC.Collect()
        End If

        'remove attachment list if exists
        ' Removes only the first table holding the attachment marker. It searches back from the
        ' marker to "<table", then forward to "</table", and skips 8 more characters to pass
        ' "</table>".
        intPos1 = mstrDocText.IndexOf("<!-- field: Filename -->", StringComparison.CurrentCultureIgnoreCase)
        If intPos1 >= 0 Then
            intPos1 = mstrDocText.LastIndexOf("<table", intPos1, StringComparison.CurrentCultureIgnoreCase)
            If intPos1 >= 0 Then
                intPos2 = mstrDocText.IndexOf("</table", intPos1, StringComparison.CurrentCultureIgnoreCase)
                If intPos2 >= 0 Then
                    ' Cuts from the start of "<table" to just past "</table>"; "a<table><!--
                    ' field: Filename -->x</table>b" becomes "ab".
                    mstrDocText = mstrDocText.Substring(0, intPos1) & mstrDocText.Substring(intPos2 + 8)
                End If
            End If
        End If

        'replace body with header and body
        SetHTMLHeader(oMsg)

    End Sub

    Private Sub SetHTMLHeader(ByVal oMsg As iwantedue.OutlookStorage.Message)

        Dim i As Integer
        Dim intPos As Integer
        Dim strHTML As String = ""

        'exit if no html
        If mstrDocText = "" Then
            Exit Sub
        End If

        ' The table is wrapped in "[[ Fields" and "]] Fields" comments, and each value sits after
        ' a "<!-- field: Name -->" marker, the same marker style the attachment cut searches for.
        strHTML = "<!-- [[ Fields-->"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "<TABLE border=1 cellspacing=0 cellpadding=2 bgcolor=" & Chr(34) & "#ffffcc" & Chr(34) & " bordercolor=" & Chr(34) & "#eeeecc" & Chr(34) & " style=" & Chr(34) & "{margin-top: 2.53mm; margin-bottom: 2.53mm; }" & Chr(34) & ">"

        'sender
        strHTML = strHTML & vbCrLf & "    <TR>"
        strHTML = strHTML & vbCrLf & "        <TD align=" & Chr(34) & "right" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "20%" & Chr(34) & "><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & Chr(34) & ">Sender: </span></TD>"
        ' Every inserted value passes through ConvertPlaintextToHTML so it cannot break the
        ' markup.
        strHTML = strHTML & vbCrLf & "        <TD><!-- field: Sender --><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; " & Chr(34) & ">" & ConvertPlaintextToHTML(mstrFrom) & "<!-- field: --></span></TD>"
        strHTML = strHTML & vbCrLf & "    </TR>"

        'subject
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "    <TR>"
        strHTML = strHTML & vbCrLf & "        <TD align=" & Chr(34) & "right" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "20%" & Chr(34) & "><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & Chr(34) & ">Subject: </span></TD>"
        strHTML = strHTML & vbCrLf & "        <TD><!-- field: Subject --><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; " & Chr(34) & ">" & ConvertPlaintextToHTML(mstrSubject) & "<!-- field: --></span></TD>"
        strHTML = strHTML & vbCrLf & "    </TR>"

        'recipients
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "    <TR>"
        strHTML = strHTML & vbCrLf & "        <TD align=" & Chr(34) & "right" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "20%" & Chr(34) & "><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & Chr(34) & ">Recipient: </span></TD>"
        strHTML = strHTML & vbCrLf & "        <TD><!-- field: Recipient --><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; " & Chr(34) & ">"
        ' Names are joined with "<br>" and none follows the last; two names give "A<br>B".
        For i = 0 To mstrRecipientNames.Length - 1
            strHTML = strHTML & ConvertPlaintextToHTML(mstrRecipientNames(i))
            If i < mstrRecipientNames.Length - 1 Then strHTML = strHTML & "<br>"
        Next
        strHTML = strHTML & vbCrLf & "        </TD>"
        strHTML = strHTML & vbCrLf & "    </TR>"

        'sent
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "    <TR>"
        strHTML = strHTML & vbCrLf & "        <TD align=" & Chr(34) & "right" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "20%" & Chr(34) & "><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & Chr(34) & ">Sent Date: </span></TD>"
        strHTML = strHTML & vbCrLf & "        <TD><!-- field: Sent Date --><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; " & Chr(34) & ">" & ConvertPlaintextToHTML(msSent) & "<!-- field: --></span></TD>"
        strHTML = strHTML & vbCrLf & "    </TR>"

        'type
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "    <TR>"
        strHTML = strHTML & vbCrLf & "        <TD align=" & Chr(34) & "right" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "20%" & Chr(34) & "><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; font-weight: bold; " & Chr(34) & ">Type: </span></TD>"
        ' The type shown is always the fixed text "IPM.Note".
        strHTML = strHTML & vbCrLf & "        <TD><!-- field: Type --><span style=" & Chr(34) & "font-size: 8pt; font-family: Tahoma; " & Chr(34) & ">" & ConvertPlaintextToHTML("IPM.Note") & "<!-- field: --></span></TD>"
        strHTML = strHTML & vbCrLf & "    </TR>"

        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "</TABLE>"
        strHTML = strHTML & vbCrLf
        strHTML = strHTML & vbCrLf & "<!-- ]] Fields-->"

        ' The header goes right after the ">" of the first "<BODY" tag in any case; without such a
        ' tag the text is left without the header.
        intPos = mstrDocText.IndexOf("<BODY", StringComparison.CurrentCultureIgnoreCase)
        If intPos >= 0 Then
            intPos = mstrDocText.IndexOf(">", intPos)
            If intPos >= 0 Then
                mstrDocText = mstrDocText.Insert(intPos + 1, strHTML)
            End If
        End If

    End Sub

    Private Function ConvertPlaintextToHTML(ByVal strOrg As String) As String

        Dim lngPos As Long
        Dim strChar As String
        Dim strNew As String = ""

        'replace plaintext chacters that could be within HTML codes
        For lngPos = 1 To Len(strOrg)
            strChar = Mid(strOrg, lngPos, 1)
            If strChar = " " Then
                strNew = strNew & strChar
            ElseIf strChar = vbLf Then
                strNew = strNew & strChar
            ElseIf strChar = vbCr Then
                strNew = strNew & strChar
            ElseIf strChar >= "a" And strChar <= "z" Then
                strNew = strNew & strChar
            ElseIf strChar >= "A" And strChar <= "Z" Then
                strNew = strNew & strChar
            ElseIf strChar >= "0" And strChar <= "9" Then
                strNew = strNew & strChar
            Else
                strNew = strNew & "&#" & AscW(strChar) & ";"
            End If
        Next

        ' CRLF is replaced first so it yields one "<br>" rather than two; lone CR or LF are
        ' replaced after.
        strNew = Replace(strNew, Chr(13) & Chr(10), "<br>")
        strNew = Replace(strNew, Chr(13), "<br>")
        strNew = Replace(strNew, Chr(10), "<br>")

        Return strNew

    End Function

    ''' <summary>
    ''' Empties and drops the field list; afterwards mcolDocFields is Nothing, so a second call
    ''' exits at the check.
    ''' </summary>
    Public Sub TerminateClass()

        If mcolDocFields Is Nothing Then
            Exit Sub
        End If

        Do While mcolDocFields.Count > 0
            mcolDocFields.Remove(1)
        Loop

        mcolDocFields = Nothing

        GC.Collect()

    End Sub

End Class

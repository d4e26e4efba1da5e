''' <summary>
''' Extracts plain text from a file, choosing the route by the extension that is captured when
''' InputFile is set. Files of any type other than "msg" go through the dtSearch FileConverter,
''' which writes ANSI text to a string. "msg" files are parsed as Outlook messages, and
''' GetMessageText builds a header, the body, the text of attachments and the text of embedded
''' messages. Attachments are handled by new TextExtractor instances, so the process recurses.
''' Callers set InputFile, call Execute, then read OutputString, ErrorCount and Errors; the error
''' fields are shared by Execute and GetMessageText, so errors from attachments are added to this
''' instance's totals.
''' </summary>
Public Class TextExtractor
    Private msType As String
    Private mlErrorCount As Long
    Private msErrors As String
    Private msInputFile As String
    Private msOutputString As String

    '*************************** code ****************************************************************************
    Public Property InputFile() As String
        '**********************************************************************
        '* Read InputFile and then return file type in type data member.
        '----------------------------------------------------------------------
        Get
            InputFile = msInputFile
        End Get
        Set(ByVal Value As String)
            msInputFile = Value
            ' If Value is Nothing, the call to LastIndexOf throws, and the type becomes "".
            Try
                ' The type is the text after the last dot, lowercased at the end of this setter,
                ' so "Report.DOCX" gives "docx" and "a.tar.gz" gives "gz".
                If Value.LastIndexOf(".") > -1 Then
                    msType = Value.Substring(Value.LastIndexOf(".") + 1)
                Else
                    msType = ""
                End If
            Catch ex As Exception
                msType = ""
            End Try
            ' Makes sure ToLower below is never called on Nothing.
            If String.IsNullOrEmpty(msType) Then
                msType = ""
            End If
            msType = msType.ToLower()
        End Set
    End Property

    '**********************************************************************
    '* After InputFile has been set, extract content from InputFile and
    '* then output text to OutputString.
    '----------------------------------------------------------------------
    Public Property OutputString() As String
        Get
            OutputString = msOutputString
        End Get
        Set(ByVal Value As String)
            msOutputString = Value
        End Set
    End Property

    '*********************************************************************************
    '* Converts file as indicated and reports the result.
    '---------------------------------------------------------------------------------
    Public Sub Execute()
        Dim FC As dtSearch.Engine.FileConverter
        Dim oMsg As iwantedue.OutlookStorage.Message
        Dim iIdx As Integer

        ' Every type except "msg", including an empty type, goes to the converter.
        If msType <> "msg" Then
            FC = New dtSearch.Engine.FileConverter()
            FC.OutputFormat = dtSearch.Engine.OutputFormats.itAnsi
            FC.OutputToString = True
            FC.InputFile = msInputFile
            FC.TimeoutSeconds = 5
            FC.Execute()
            Try
                ' If reading Errors throws, the count falls back to 0.
                mlErrorCount = FC.Errors.Count
            Catch ex As Exception
                mlErrorCount = 0
            End Try
            Try
                msErrors = ""
                For iIdx = 0 To FC.Errors.Count - 1
                    If msErrors <> "" Then
                        msErrors &= vbCrLf
                    End If
                    msErrors &= FC.Errors.Code(iIdx).ToString() & " - " & FC.Errors.Message(iIdx)
                Next
            Catch ex As Exception
                msErrors = ""
            End Try
            ' After the loop, iIdx equals the number of errors: with 0 errors the loop never runs
            ' and iIdx stays 0, while 2 errors leave it at 2. The converted text is kept only when
            ' no errors were reported.
            If iIdx = 0 Then
                msOutputString = FC.OutputString
            Else
                msOutputString = ""
            End If
            FC.Dispose()
            FC = Nothing
            ' Forces a collection after the converter is disposed.
            GC.Collect()
        Else
            '***************************************************************************
            '* Use the iwantedue.OutlookStorage.Message object to get the relevant text.
            '---------------------------------------------------------------------------
            oMsg = Nothing
            Dim bHaveMsg As Boolean = False
            Dim nErrorCount As Integer = 0
            Dim sErrorText As String = ""
            ' The first attempt parses the file in place; if that fails, the failure is recorded
            ' and a copy is tried next.
            Try
                Using f As IO.FileStream = IO.File.OpenRead(msInputFile)
                    oMsg = New iwantedue.OutlookStorage.Message(f)
                End Using
                bHaveMsg = True
            Catch ex As Exception
                nErrorCount += 1
                If sErrorText <> "" Then
                    sErrorText &= vbCrLf
                End If
                sErrorText &= ex.ToString() & ": " & ex.Message
            End Try
            ' The second attempt parses a temporary copy of the file. The Finally block deletes
            ' the copy whether or not parsing succeeds.
            If Not bHaveMsg Then
                Dim xfer As String = ""
                Try
                    xfer = IO.Path.GetTempFileName()
                    IO.File.Copy(msInputFile, xfer, True)
                    Using f As IO.FileStream = IO.File.OpenRead(xfer)
                        oMsg = New iwantedue.OutlookStorage.Message(f)
                    End Using
                    bHaveMsg = True
                Catch ex As Exception
                    nErrorCount += 1
                    If sErrorText <> "" Then
                        sErrorText &= vbCrLf
                    End If
                    sErrorText &= ex.ToString() & ": " & ex.Message
                Finally
                    If xfer <> "" Then IO.File.Delete(xfer)
                End Try
            End If
            ' Success on either attempt clears the error recorded by a failed first attempt, so a
            ' read that fails and then succeeds on the copy reports zero errors.
            If bHaveMsg Then
                nErrorCount = 0
                sErrorText = ""
            End If
            mlErrorCount = nErrorCount
            msErrors = sErrorText
            Try
                ' When no message could be loaded, msOutputString is not assigned and keeps
                ' whatever value it had before.
                If nErrorCount = 0 Then
                    msOutputString = GetMessageText(oMsg)
                End If
            Finally
                ' Disposing in Finally releases the message even if GetMessageText throws.
                If oMsg IsNot Nothing Then
                    oMsg.Dispose()
                End If
            End Try
            oMsg = Nothing
            GC.Collect()
        End If
    End Sub

    Public ReadOnly Property ErrorCount() As Integer
        '**********************************************************************
        ' Holds count of errors from conversion
        '----------------------------------------------------------------------
        Get
            Try
                ErrorCount = mlErrorCount
            Catch ex As Exception
                ErrorCount = 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Errors() As String
        '**********************************************************************
        ' Reports errors as a string.
        '----------------------------------------------------------------------
        Get
            Errors = msErrors
        End Get
    End Property

    Private Function GetMessageText(ByVal oMsg As iwantedue.OutlookStorage.Message) As String
        Dim iIdx As Integer
        Dim iMax As Integer
        Dim iRecCount As Integer
        Dim oExtractor As TextExtractor
        ' The sender is taken from FromAddressNOLDAP, falling back to From; a missing value
        ' becomes "".
        Dim sValue As String = oMsg.FromAddressNOLDAP
        Dim rec As iwantedue.OutlookStorage.Recipient
        If String.IsNullOrEmpty(sValue) Then sValue = ""
        If sValue = "" Then
            sValue = oMsg.From
        End If
        If String.IsNullOrEmpty(sValue) Then sValue = ""
        Dim sText As String = "From: " & sValue & vbCrLf
        '*****************************************************************
        ' Retrieve Recipients from oMsg.
        '-----------------------------------------------------------------
        sText &= "To:  "
        iRecCount = 0
        ' Each recipient uses EmailNOLDAP and falls back to DisplayName, and is followed by ", ".
        ' A recipient with neither value is skipped and not counted.
        For Each rec In oMsg.Recipients
            sValue = rec.EmailNOLDAP
            If String.IsNullOrEmpty(sValue) Then sValue = ""
            If sValue = "" Then
                sValue = rec.DisplayName
            End If
            If String.IsNullOrEmpty(sValue) Then sValue = ""
            If sValue <> "" Then
                sText &= sValue & ", "
                iRecCount += 1
            End If
        Next
        ' Removes the trailing ", ", so "To:  a, b, " becomes "To:  a, b". The count check stops
        ' the two leading spaces from being cut when no recipient was added.
        If iRecCount > 0 Then
            sText = sText.Substring(0, sText.Length - 2)
        End If
        sText &= vbCrLf
        sValue = ""
        Try
            ' The format gives a two-digit day, an abbreviated month name, a four-digit year and a
            ' 24-hour time. If this throws, the Sent line is left empty.
            sValue = oMsg.ReceivedOrSentTime.ToString("dd MMM yyyy HH:mm:ss")
        Catch ex As Exception

        End Try
        If String.IsNullOrEmpty(sValue) Then sValue = ""
        sText &= "Sent: " & sValue
        sText &= vbCrLf
        sValue = ""
        Try
            sValue = oMsg.Subject
        Catch ex As Exception

        End Try
        ' The subject is written on its own line with no label, and the body text follows it.
        sText &= sValue
        sText &= vbCrLf
        sText &= oMsg.BodyText
        iMax = oMsg.Attachments.Count
        For iIdx = 0 To iMax - 1
            Dim ms As String = oMsg.Attachments(iIdx).Filename
            Dim sType As String
            If String.IsNullOrEmpty(ms) Then ms = ""
            ' The attachment type comes from the file name in the same way as in InputFile; a name
            ' with no dot gives "".
            If ms.LastIndexOf(".") >= 0 Then
                sType = ms.Substring(ms.LastIndexOf(".") + 1).ToLower
            Else
                sType = ""
            End If
            ' The cases with no body (image, archive, audio and video extensions, and no
            ' extension) match but do nothing, so those attachments are skipped. Every other type
            ' is written out and extracted.
            Select Case sType
                Case "gif"
                Case "jpg"
                Case "jpeg"
                Case "tif"
                Case "tiff"
                Case "bmp"
                Case "png"
                Case ""
                Case "zip"
                Case "rar"
                Case "wav"
                Case "mp3"
                Case "wmv"
                Case "mp2"
                Case "mp4"
                Case "avi"
                Case Else
                    ' The temporary name is the temp folder, then a new GUID, then the original
                    ' file name, so two attachments with the same name do not overwrite each
                    ' other.
                    ms = System.IO.Path.GetTempPath() & Guid.NewGuid.ToString & System.IO.Path.GetFileName(ms)
                    Dim f As IO.FileStream = IO.File.Open(ms, IO.FileMode.Create, IO.FileAccess.Write)
                    f.Write(oMsg.Attachments(iIdx).Data, 0, oMsg.Attachments(iIdx).Data.Length)
                    f.Close()
                    f.Dispose()
                    f = Nothing
                    ' A separate extractor converts the attachment; if the attachment is itself a
                    ' msg file, this recurses through GetMessageText.
                    oExtractor = New TextExtractor
                    oExtractor.InputFile = ms
                    oExtractor.Execute()
                    IO.File.Delete(ms)
                    ' The child's error count and error text are added to this instance's fields.
                    If oExtractor.ErrorCount > 0 Then
                        mlErrorCount += oExtractor.ErrorCount
                        If msErrors <> "" Then
                            msErrors &= vbCrLf
                        End If
                        msErrors &= oExtractor.Errors
                    End If
                    ' mlErrorCount is cumulative across nested calls on this instance. Once any
                    ' error is counted, the remaining attachments here are skipped, and so are the
                    ' attachments of embedded messages processed later.
                    If mlErrorCount > 0 Then Exit For
                    ' sText always starts with "From:", so a blank-line separator is always added
                    ' before attachment text.
                    If sText <> "" Then
                        sText &= vbCrLf & vbCrLf
                    End If
                    sText &= oExtractor.OutputString
            End Select
        Next
        ' Embedded messages are handled by recursing on this same instance and are appended after
        ' all attachments, each one preceded by a blank line.
        iMax = oMsg.Messages.Count
        For iIdx = 0 To iMax - 1
            Dim ms As String = GetMessageText(oMsg.Messages(iIdx))
            If sText <> "" Then
                sText &= vbCrLf & vbCrLf
            End If
            sText &= ms
        Next
        Return sText
    End Function

End Class

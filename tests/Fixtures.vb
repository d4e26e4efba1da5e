Imports System.IO
Imports Xunit

' clsDS.GetNextDoc pumps window messages, and the engine's debug log is shared: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Fixtures

    Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "khdt-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' Writes a .msg from Ann Lee, sent 4 Mar 2026 05:06:07, with a plain-text body, recipients
    ''' given as address/name pairs, and the given files attached.
    ''' </summary>
    Function WriteMsg(ByVal sFile As String, ByVal sSubject As String, ByVal sBody As String, ByVal sRecipients() As String, ParamArray sAttachments() As String) As String
        Using oEmail As New MsgKit.Email(New MsgKit.Sender("ann@example.com", "Ann Lee"), sSubject)
            For i As Integer = 0 To sRecipients.Length - 1 Step 2
                oEmail.Recipients.AddTo(sRecipients(i), sRecipients(i + 1))
            Next
            oEmail.BodyText = sBody
            oEmail.SentOn = New Date(2026, 3, 4, 5, 6, 7)
            For Each sAttachment As String In sAttachments
                oEmail.Attachments.Add(sAttachment)
            Next
            oEmail.Save(sFile)
        End Using
        Return sFile
    End Function

End Module

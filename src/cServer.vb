' Creates, fills, prunes and compresses dtSearch indexes through IndexJob, one job per call.
' CheckIndex, CompressIndex, DeleteList and StoreDS share a retry loop: the job runs with
' MaxMemToUseMB at 1024, and while it reports errors the limit grows by 512 and the job runs
' again. They give up once a failing run used more than 8191 MB, so a call makes at most 15 runs,
' from 1024 to 8192. An exception from Execute ends the call with False at once, without retrying.
' The constructor only sets debug logging, and Initialised reports whether that completed.
Imports dtSearch.Engine

Public Class cServer
    Private mbInitialised As Boolean = False

    Public Sub New(ByVal strIndexLocation As String)
        Try

            Dim strDebugLocation As String
            strDebugLocation = System.IO.Path.GetTempPath()
            If (Right(strDebugLocation, 1) <> "\") Then strDebugLocation &= "\"

            ' Append "\" to index location
            If (Right(strIndexLocation, 1) <> "\") Then strIndexLocation &= "\"

            ' Set debug logging
            dtSearch.Engine.Server.SetDebugLogging(strDebugLocation & "dtLocationCreateCrash.log", CType(4096, DebugLogFlags))
            dtSearch.Engine.Server.SetDebugLogging(strDebugLocation & "dtLocationDebug.log", CType(2, DebugLogFlags))
            ' Reached only when both SetDebugLogging calls return without an exception.
            mbInitialised = True
        Catch ex As Exception
            mbInitialised = False
        End Try

        If mbInitialised = False Then
            GC.Collect()
        End If

    End Sub

    Public Function Initialised() As Boolean
        Return mbInitialised
    End Function

    Public Function CompressIndex(ByVal strIndexLocation As String) As Boolean
        ' The job compresses the existing index and drops entries for deleted documents, without
        ' creating it or adding to it.
        If (Right(strIndexLocation, 1) <> "\") Then strIndexLocation &= "\"

        Dim oJob As New IndexJob
        oJob.IndexPath = strIndexLocation
        oJob.ActionCreate = False
        oJob.ActionCompress = True
        oJob.ActionAdd = False
        oJob.ActionRemoveDeleted = True
        oJob.CreateRelativePaths = False
        oJob.CreateCaseSensitive = False
        oJob.CreateAccentSensitive = False

        Dim lnMaxMemMB As Integer
        lnMaxMemMB = 1024

        Do
            Try
                oJob.MaxMemToUseMB = lnMaxMemMB
                oJob.Execute()
            Catch ex As Exception
                Return False

            End Try

            Dim oErrors As dtSearch.Engine.JobErrorInfo = oJob.Errors
            If oErrors.Count = 0 Then Exit Do
            ' Trace: runs at 1024, 1536 and so on up to 8192 MB; if the 8192 run still reports
            ' errors, 8192 > 8191 and the call returns False.
            If lnMaxMemMB > 8191 Then
                Return False
            Else
                lnMaxMemMB = lnMaxMemMB + 512
            End If
        Loop

        Return True

    End Function

    Public Function CheckIndex(ByVal strIndexLocation As String)

        If (Right(strIndexLocation, 1) <> "\") Then strIndexLocation &= "\"

        ' An existing index_a.ix counts as an existing index, so True is returned without running
        ' any job.
        If System.IO.File.Exists(strIndexLocation & "index_a.ix") Then
            Return True
        End If
        If Not System.IO.Directory.Exists(strIndexLocation & "HomeDir") Then
            System.IO.Directory.CreateDirectory(strIndexLocation & "HomeDir")
        End If

        ' Otherwise a HomeDir subfolder is ensured and one job both creates the index and adds to
        ' it.
        Dim oJob As New IndexJob
        oJob.IndexPath = strIndexLocation
        oJob.ActionCreate = True
        oJob.ActionCompress = False
        oJob.ActionAdd = True
        oJob.ActionRemoveDeleted = False
        oJob.CreateRelativePaths = True ' For relative pathing this value must be true
        oJob.CreateCaseSensitive = False
        oJob.CreateAccentSensitive = False

        Dim lnMaxMemMB As Integer
        lnMaxMemMB = 1024

        Do
            Try
                oJob.MaxMemToUseMB = lnMaxMemMB
                oJob.Execute()
            Catch ex As Exception
                Return False
            End Try


            Dim oErrors As dtSearch.Engine.JobErrorInfo = oJob.Errors
            If oErrors.Count = 0 Then Exit Do
            If lnMaxMemMB > 8191 Then
                Return False
            Else
                lnMaxMemMB = lnMaxMemMB + 512
            End If
        Loop

        Return True
    End Function



    Public Function DeleteList(ByVal strIndexLocation As String, ByVal sDeleteList As String) As Boolean

        Dim ISE As IndexJob = Nothing
        Try
            ISE = New IndexJob
        Catch ex As Exception
            Return False
        End Try

        ' Append "\" to index location
        If (Right(strIndexLocation, 1) <> "\") Then strIndexLocation &= "\"

        Try
            ISE.IndexPath = strIndexLocation
            ISE.ActionCreate = False
            ISE.ActionCompress = False
            ISE.ActionAdd = False
            ISE.ActionRemoveDeleted = False
            ' The only action is removing the documents listed under sDeleteList.
            ISE.ActionRemoveListed = True
            ISE.CreateRelativePaths = False
            ISE.CreateCaseSensitive = False
            ISE.CreateAccentSensitive = False
            ISE.ToRemoveListName = sDeleteList
        Catch ex As Exception
            ISE = Nothing
            GC.Collect()
            Return False
        End Try

        Dim lnMaxMemMB As Integer
        lnMaxMemMB = 1024 ' 1024 MB - start low 
        Do
            Try
                ISE.MaxMemToUseMB = lnMaxMemMB
                ISE.Execute()
            Catch ex As Exception
                ISE = Nothing
                Return False
            End Try

            Dim oErrors As dtSearch.Engine.JobErrorInfo = ISE.Errors()
            Dim lnIndex As Integer
            Dim lbErr As Boolean = False
            For lnIndex = 0 To oErrors.Count - 1
                ' Errors with code 16 or 0 are ignored, so a run reporting only those counts as
                ' success; any other code starts the larger-memory retry.
                If oErrors.Code(lnIndex) <> 16 And oErrors.Code(lnIndex) <> 0 Then
                    lbErr = True
                End If
            Next
            If Not (lbErr) Then
                Exit Do
            Else
                If lnMaxMemMB > 8191 Then
                    Return False
                Else
                    lnMaxMemMB += 512
                End If
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Adds documents supplied by the clsDS data source to the index without creating it, and
    ''' stores oDS.DocFieldList in StoredFields.
    ''' </summary>
    Public Function StoreDS(ByVal strIndexLocation As String, ByVal oDS As clsDS) As Boolean

        Dim ISE As IndexJob = Nothing
        Try
            ISE = New IndexJob
        Catch ex As Exception
            ' Here and below, failures are shown with MsgBox, which blocks until dismissed, before
            ' False is returned.
            MsgBox("Create Index Job: " & ex.ToString & ": " & ex.Message)
            Return False
        End Try

        ' Append "\" to index location
        If (Right(strIndexLocation, 1) <> "\") Then strIndexLocation &= "\"

        Try
            ISE.IndexPath = strIndexLocation
            ISE.ActionCreate = False
            ISE.ActionCompress = False
            ISE.ActionAdd = True
            ISE.ActionRemoveDeleted = False
            ISE.CreateRelativePaths = True
            ISE.CreateCaseSensitive = False
            ISE.CreateAccentSensitive = False
            ISE.DataSourceToIndex = oDS
            ISE.StoredFields.Add(oDS.DocFieldList)
        Catch ex As Exception
            MsgBox("Setting Values: " & ex.ToString & ": " & ex.Message)
            ISE = Nothing
            GC.Collect()
            Return False
        End Try

        Dim lnMaxMemMB As Integer
        lnMaxMemMB = 1024
        Do
            Try
                ISE.MaxMemToUseMB = lnMaxMemMB
                ISE.Execute()
            Catch ex As Exception
                MsgBox("Execute: " & ex.ToString & ": " & ex.Message)
                ISE = Nothing
                Return False
            End Try

            Dim oErrors As dtSearch.Engine.JobErrorInfo = ISE.Errors()
            If oErrors.Count = 0 Then Exit Do
            If lnMaxMemMB > 8191 Then
                Dim msg As String
                ' Only the first error of the last failing run is shown.
                msg = oErrors.Code(0).ToString & " - " & oErrors.Message(0)
                MsgBox("ISE: " & msg)
                Return False
            Else
                lnMaxMemMB += 512
            End If
        Loop
        Return True
    End Function

End Class

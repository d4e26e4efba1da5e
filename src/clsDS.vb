' Feeds a list of clsDSElement objects to the dtSearch engine as a document source. Callers fill
' it with AddElement; the engine then calls Rewind and GetNextDoc in turn, and each GetNextDoc
' copies the next element's flag, name, text, fields and dates onto the inherited document
' properties. A 1-based cursor shared by those two calls tracks the position. TerminateClass
' releases every element and leaves the collection set to Nothing.
Imports System.Windows.Forms
Imports iwantedue.OutlookStorage

Public Class clsDS
    Inherits dtSearch.Engine.DataSource

    Private mcolDSElements As New Collection
    Private mobjDSCurrent As clsDSElement
    ''' <summary>
    ''' Index of the last element handed out; 0 means none yet, so the first GetNextDoc reads
    ''' Item(1).
    ''' </summary>
    Private mlngDSCurrent As Integer

    Public Function ElmCount() As Integer
        Return mcolDSElements.Count
    End Function

    Public Sub AddElement(ByVal oDSElement As clsDSElement)
        mcolDSElements.Add(oDSElement)
    End Sub

    Public Function DocFieldList() As String
        Try
            ' Field names come from the first element only; with no elements Item(1) throws and
            ' the Catch returns "".
            Return mcolDSElements.Item(1).DocFieldList()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Overrides Function GetNextDoc() As Boolean

        ' Once the cursor reaches Count, every further call returns False until Rewind sets it
        ' back to 0.
        If mlngDSCurrent < mcolDSElements.Count Then
            mlngDSCurrent = mlngDSCurrent + 1
            mobjDSCurrent = mcolDSElements.Item(mlngDSCurrent)
            ' Lets the Windows Forms message loop run between documents.
            Application.DoEvents()
            Me.DocIsFile = mobjDSCurrent.DocIsFile
            Me.DocName = mobjDSCurrent.DocName
            Me.DocText = mobjDSCurrent.DocText
            Me.DocFields = mobjDSCurrent.DocFields
            Me.DocCreatedDate = mobjDSCurrent.DocCreatedDate
            Me.DocModifiedDate = mobjDSCurrent.DocModifiedDate
            Me.DocDisplayName = mobjDSCurrent.DocDisplayName
            Return True
        Else
            Return False
        End If

    End Function

    Public Overrides Function Rewind() As Boolean
        mlngDSCurrent = 0
        Return True
    End Function

    Public Sub TerminateClass()

        If mcolDSElements Is Nothing Then
            Exit Sub
        End If

        ' Each element clears its own field list before it is removed, always taking the head at
        ' index 1.
        Do While mcolDSElements.Count > 0
            mobjDSCurrent = mcolDSElements.Item(1)
            mobjDSCurrent.TerminateClass()
            mcolDSElements.Remove(1)
        Loop

        mobjDSCurrent = Nothing
        mcolDSElements = Nothing

        GC.Collect()

    End Sub


End Class

''' <summary>
''' Typed collections for incoming and queued filer jobs, plus an outbox of job statuses. Post keeps
''' one outbox entry per job uid, updating its message or adding a new entry.
''' </summary>
Public Class FilerInbox : Inherits IceTypeCollection(Of FilerJob)
End Class

Public Class FilerQueue : Inherits IceTypeCollection(Of FilerJob)
End Class

Public Class FilerOutbox : Inherits IceTypeCollection(Of JobStatus)

    Public Overloads Sub Post(ByVal job As FilerJob, ByVal message As String)
        For Each status As JobStatus In Me
            If status.job.Uid = job.Uid Then
                status.Message = message
                Exit Sub
            End If
        Next
        Me.Add(New JobStatus(job, message))
    End Sub

End Class

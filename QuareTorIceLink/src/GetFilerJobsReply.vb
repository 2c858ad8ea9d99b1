''' <summary>
''' A reply carrying a batch of filer jobs, matched to GetFilerJobsRequest. After the base message
''' fields it holds a one-byte count followed by that many serialized jobs. Read stops after the
''' base part when an error is reported, and otherwise adds each job through AddReplace. Size adds 1
''' for the count to the base size and each job's size. Write converts the job count with CByte, so
''' more than 255 jobs raises an overflow instead of writing a truncated count. Dump logs each job
''' behind a numbered separator line.
''' </summary>
Public Class GetFilerJobsReply : Inherits Message

    Private _jobs As IceTypeCollection(Of FilerJob)

    '
    ' Constructors
    '
    Public Sub New()
        messageType = MT_GET_FILER_JOBS
        _jobs = New IceTypeCollection(Of FilerJob)
    End Sub

    ''' <summary>
    ''' Deserializing Constructor
    ''' </summary>
    ''' <param name="inStream">Stream Containing Serialized Message Object</param>
    Public Sub New(ByVal inStream As IO.Stream)
        Me.New()
        Me.Read(inStream)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _jobs.Count()
        End Get
    End Property

    '
    ' Serialization interface
    '
    Public Overrides Function Size() As Long
        Size = MyBase.Size() + 1
        For Each job As FilerJob In _jobs
            Size += job.Size()
        Next
        Return Size
    End Function
    Public Overrides Sub Read(ByVal inStream As IO.Stream)
        MyBase.Read(inStream)
        If ErrorExists Then Exit Sub
        Dim remaining As Byte = GetU8(inStream)
        While remaining > 0
            Dim job As New FilerJob(inStream)
            _jobs.AddReplace(job)
            remaining -= 1US
        End While
    End Sub
    Public Overrides Sub Write(ByVal outStream As IO.Stream)
        MyBase.Write(outStream)
        PutU8(outStream, CByte(_jobs.Count()))
        For Each job As FilerJob In _jobs
            job.Write(outStream)
        Next
    End Sub

    Public Overrides Sub Dump(ByVal log As Logging.Logger)
        MyBase.Dump(log)
        For i As Integer = 0 To _jobs.Count() - 1
            log.Debug("----[filer job {0}/{1}]-------------------------------------", i + 1, _jobs.Count())
            Dim job As FilerJob = _jobs.ElementAtOrDefault(i)
            job.Dump(log)
        Next
    End Sub

    '
    ' Determine whether this message is a response for a request
    '
    Public Overrides Function IsResponseTo(ByVal request As Message) As Boolean
        Return TypeOf request Is GetFilerJobsRequest
    End Function

    Public ReadOnly Property FilerJobs() As IceTypeCollection(Of FilerJob)
        Get
            Return _jobs
        End Get
    End Property

End Class

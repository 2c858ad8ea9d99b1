''' <summary>
''' Asks for filer jobs, carrying a 64-bit job uid after the base message fields, which is zero in a
''' new request. The stream constructor passes the stream to the base constructor and then reads the
''' uid itself. Read, Write and Size all place the uid's 8 bytes after the base part.
''' </summary>
Public Class GetFilerJobsRequest : Inherits Message

    Private _last_job As UInt64

    '
    ' Constructors
    '
    Public Sub New()
        messageType = MT_REQUEST Or MT_GET_FILER_JOBS
        _last_job = 0
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        MyBase.New(inStream)
        _last_job = GetU64(inStream)
    End Sub

    '
    ' Serialization interface
    '
    Public Overrides Function Size() As Long
        Return MyBase.Size() + Len(_last_job)
    End Function
    Public Overrides Sub Read(ByVal inStream As IO.Stream)
        MyBase.Read(inStream)
        _last_job = GetU64(inStream)
    End Sub
    Public Overrides Sub Write(ByVal outStream As IO.Stream)
        MyBase.Write(outStream)
        PutU64(outStream, _last_job)
    End Sub

    '
    ' Properties
    '
    Public Property LastJobUID() As UInt64
        Get
            Return _last_job
        End Get
        Set(ByVal value As UInt64)
            _last_job = value
        End Set
    End Property

End Class

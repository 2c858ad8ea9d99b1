Option Explicit On
Option Strict On

Imports System.Math
Imports System.IO
Imports QuareTor.Logging

'
' FilerJob class
'
Public Class FilerJob : Inherits Message
    '
    ' Fields
    '
    Protected _job_uid As UInt64
    Protected _job_state As Byte
    Protected _filer_op As Byte
    Protected _filer_args As FilerArgs

    '
    ' Uid generator - returns next uid built from the current date and time
    ' and increments the sequence number
    '
    Private Shared _uid_seq As UInt16 = 1
    ''' <summary>
    ''' Builds the uid from the local date and time, with the shared sequence counter added last, so
    ''' two calls within the same second still return different values. Each shift makes room for
    ''' the whole field added next.
    ''' </summary>
    Public Shared Function NextUid() As UInt64
        Dim uid As UInt64 = 0
        Dim t As Date = Now

        uid += &H4AUL
        uid <<= 12
        uid += CUShort(t.Year)
        uid <<= 4
        uid += CByte(t.Month)
        uid <<= 5
        uid += CByte(t.Day)
        uid <<= 5
        uid += CByte(t.Hour)
        uid <<= 6
        uid += CByte(t.Minute)
        uid <<= 6
        uid += CByte(t.Second)
        uid <<= 16
        uid += _uid_seq
        ' The counter is shared by every job in the process, starts at 1 and wraps back to 1.
        _uid_seq = If(_uid_seq = UInt16.MaxValue, 1US, _uid_seq + 1US)
        Return uid
    End Function

    '
    ' Constructor initialized with defaults
    '
    Public Sub New()
        ' A new job takes a fresh uid.
        _job_uid = NextUid()
        _job_state = JobStates.JS_UNKNOWN
        _filer_op = FilerOps.FO_LIST
        _filer_args = Nothing
    End Sub

    '
    ' Constructor to read / deserialize from input stream
    '
    Public Sub New(ByVal inStream As Stream)
        _job_uid = GetU64(inStream)
        _job_state = GetU8(inStream)
        _filer_op = GetU8(inStream)
        ' Only a copy job carries args on the wire. For any other op the args stay Nothing and
        ' nothing more is read for this job.
        If _filer_op = FilerOps.FO_COPY Then
            _filer_args = New FilerCopyArgs(inStream)
        End If
    End Sub

    '
    ' Message size
    '
    Public Overrides Function Size() As Long
        ' The header is 8 + 1 + 1 = 10 bytes, as the reader expects for every job, plus the args
        ' when there are any.
        Size += Len(_job_uid)
        Size += Len(_job_state)
        Size += Len(_filer_op)
        If Not _filer_args Is Nothing Then
            Size += _filer_args.Size()
        End If
        Return Size
    End Function

    '
    ' Write / serialize to output stream
    '
    Public Overrides Sub Write(ByVal outStream As Stream)
        PutU64(outStream, _job_uid)
        PutU8(outStream, _job_state)
        PutU8(outStream, _filer_op)
        If Not _filer_args Is Nothing Then
            _filer_args.Write(outStream)
        End If
    End Sub


    '
    ' Dump message to log
    '
    Public Overrides Sub Dump(ByVal log As logging.Logger)
        ' The header is logged even when the job has no args.
        log.Debug("JobUid({0}) State({1}) Op({2})", _job_uid, JobStateDescription(_job_state), FileOpDescription(_filer_op))
        If Not _filer_args Is Nothing Then _filer_args.Dump(log)
    End Sub

    '
    ' Properties
    '
    Public ReadOnly Property Uid() As ULong
        Get
            Return _job_uid
        End Get
    End Property
    Public Property JobState() As Byte
        Get
            Return _job_state
        End Get
        Set(ByVal value As Byte)
            _job_state = value
        End Set
    End Property
    Public Property FilerOp() As Byte
        Get
            Return _filer_op
        End Get
        Set(ByVal value As Byte)
            _filer_op = value
        End Set
    End Property
    Public Property FilerArgs() As FilerArgs
        Get
            Return _filer_args
        End Get
        Set(ByVal value As FilerArgs)
            _filer_args = value
        End Set
    End Property

    ' Methods
    '
    Public Overrides Function GetStorageKey() As String
        ' The key is the uid in decimal, e.g. uid 1234 gives "1234".
        Return String.Format("{0}", _job_uid)
    End Function

    '
    ' Descriptions
    '
    Public Shared Function JobStateDescription(ByVal state As Byte) As String
        Select Case state
            Case JobStates.JS_NEW
                Return "New"
            Case JobStates.JS_PENDING
                Return "Pending"
            Case JobStates.JS_WAITING
                Return "Waiting"
            Case JobStates.JS_SENT
                Return "Sent"
            Case JobStates.JS_MISSING
                Return "Missing"
            Case JobStates.JS_RUNNING
                Return "Running"
            Case JobStates.JS_FAILED
                Return "Failed"
            Case JobStates.JS_COMPLETED
                Return "Completed"
            Case JobStates.JS_UNKNOWN
                Return "Unknown"
            Case Else
                Return "???"
        End Select
    End Function

    Public Shared Function FileOpDescription(ByVal action As Byte) As String

        Select Case action
            Case FilerOps.FO_LIST
                Return "List"
            Case FilerOps.FO_COPY
                Return "Copy"
            Case FilerOps.FO_RENAME
                Return "Rename"
            Case FilerOps.FO_MKDIR
                Return "Mkdir"
            Case FilerOps.FO_DELETE
                Return "Delete"
            Case Else
                Return "????"
        End Select

    End Function

    ''' <summary>
    ''' Members number from 0 in this order and travel as one byte, so reordering or inserting
    ''' members changes what stored and received jobs mean.
    ''' </summary>
    Public Enum FilerOps As Byte
        FO_LIST
        FO_COPY
        FO_RENAME
        FO_MKDIR
        FO_DELETE
    End Enum

    ''' <summary>
    ''' The same numbering rule applies here. The description switch lists states in another order,
    ''' which does not matter there.
    ''' </summary>
    Public Enum JobStates As Byte
        JS_UNKNOWN
        JS_NEW
        JS_WAITING
        JS_SENT
        JS_MISSING
        JS_PENDING
        JS_RUNNING
        JS_FAILED
        JS_COMPLETED
    End Enum

End Class

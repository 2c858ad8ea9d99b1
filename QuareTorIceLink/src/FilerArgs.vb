''' <summary>
''' Gives filer operations a common argument type and defines the one concrete kind: the source and
''' destination URLs of a copy. FilerArgs adds nothing to IceType, so a FilerJob can hold any
''' argument object through it. FilerJob builds FilerCopyArgs from the stream only when its
''' operation is copy. FilerCopyArgs writes and reads the source, then the destination, as two
''' strings. Its Size counts 4 plus SafeLength for each, and its stream constructor reads both
''' straight away.
''' </summary>
Public MustInherit Class FilerArgs : Inherits IceType

End Class

Public Class FilerCopyArgs : Inherits FilerArgs

    '
    ' Fields
    '
    Protected _src_url As String
    Protected _dst_url As String

    '
    ' Constructors
    '
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Deserializing Constructor
    ''' </summary>
    ''' <param name="inStream">input stream</param>
    Public Sub New(ByVal inStream As IO.Stream)
        Me.Read(inStream)
    End Sub

    '
    ' Properties and Methods
    '
    Public Property SrcURL() As String               ' source url
        Get
            Return _src_url
        End Get
        Set(ByVal value As String)
            _src_url = value
        End Set
    End Property

    Public Property DstUrl() As String
        Get
            Return _dst_url
        End Get
        Set(ByVal value As String)
            _dst_url = value
        End Set
    End Property
    '
    ' Serialization interface
    '
    Public Overrides Function Size() As Long
        Size += 4 + SafeLength(_src_url)
        Size += 4 + SafeLength(_dst_url)
        Return Size
    End Function
    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        _src_url = GetString(inStream)
        _dst_url = GetString(inStream)
    End Sub
    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        PutString(outStream, _src_url)
        PutString(outStream, _dst_url)
    End Sub
    '
    ' Dump args for debugging
    '
    Public Overrides Sub Dump(ByVal log As logging.Logger)
        log.Debug("SrcUrl({0}) DstUrl({1})", _src_url, _dst_url)
    End Sub

End Class

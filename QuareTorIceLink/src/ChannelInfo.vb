' Holds one channel's identifiers and names and moves them to and from a stream as nine integer
' and string fields. Read and Write walk the fields in the same order, and Size sums their
' serialized lengths, so adding or moving a field means changing all three together. The stream
' constructor is the usual way to get a filled instance. The parameterless one leaves numbers at
' zero and strings at Nothing. Only four fields are exposed, all read-only.
Option Explicit On
Option Strict On

Public Class ChannelInfo : Inherits IceType

    '
    ' Properties
    '
    Private _channel_id As UInt32               ' Analogue : frequency // Digital : channel_id
    Private _channel_lcn As UInt16              ' logical channel number
    Private _channel_name As String             ' channel name
    Private _network_name As String             ' network name
    Private _region_id As UInt16                ' region id
    Private _region_name As String              ' region name
    Private _network_id As UInt16               ' Analogue : channel_id // Digital : network_id
    Private _ts_id As UInt16                    ' transport stream id
    Private _service_id As UInt16               ' service id
    '
    ' Constructors
    '
    ''' <summary>
    ''' Empty Constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Deserializing constructor
    ''' </summary>
    ''' <param name="inStream">Input Stream Containing Serialized Object</param>
    Public Sub New(ByVal inStream As IO.Stream)
        ' Fills every field from the stream at once, so the stream must be positioned at the first
        ' byte of a serialized channel.
        Me.Read(inStream)
    End Sub

    '
    ' Serialization interface
    '
    Public Overrides Function Size() As Long
        ' Len on a value type gives its byte size, so the fixed fields come to 4 + 2 + 2 + 2 + 2 +
        ' 2 = 14. Each of the three strings adds 4 plus SafeLength of its text, giving 26 bytes
        ' beyond the string contents.
        Size += Len(_channel_id)
        Size += Len(_channel_lcn)
        Size += 4 + SafeLength(_channel_name)
        Size += 4 + SafeLength(_network_name)
        Size += Len(_region_id)
        Size += 4 + SafeLength(_region_name)
        Size += Len(_network_id)
        Size += Len(_ts_id)
        Size += Len(_service_id)
        Return Size
    End Function
    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        ' This is the wire order and must match Write field for field; Dump logs the fields in a
        ' different order, which does not affect the stream.
        _channel_id = GetU32(inStream)
        _channel_lcn = GetU16(inStream)
        _channel_name = GetString(inStream)
        _network_name = GetString(inStream)
        _region_id = GetU16(inStream)
        _region_name = GetString(inStream)
        _network_id = GetU16(inStream)
        _ts_id = GetU16(inStream)
        _service_id = GetU16(inStream)
    End Sub
    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        PutU32(outStream, _channel_id)
        PutU16(outStream, _channel_lcn)
        PutString(outStream, _channel_name)
        PutString(outStream, _network_name)
        PutU16(outStream, _region_id)
        PutString(outStream, _region_name)
        PutU16(outStream, _network_id)
        PutU16(outStream, _ts_id)
        PutU16(outStream, _service_id)
    End Sub

    '
    ' Dump to log
    '
    Public Overrides Sub Dump(ByVal log As logging.Logger)
        log.Debug("ChannelID({0}) ChannelName({1}) LCN({2}) NetworkID({3}) NetworkName({4}) RegionID({5}) RegionName({6}) Service({7}) TSID({8})", _channel_id, _channel_name, _channel_lcn, _network_id, _network_name, _region_id, _region_name, _service_id, _ts_id)
    End Sub


    '
    ' Properties
    '
    Public ReadOnly Property channelId() As UInt32
        Get
            Return _channel_id
        End Get
    End Property

    Public ReadOnly Property channelLcn() As UInt32
        Get
            Return _channel_lcn
        End Get
    End Property

    Public ReadOnly Property channelName() As String
        Get
            Return _channel_name
        End Get
    End Property

    Public ReadOnly Property networkName() As String
        Get
            Return _network_name
        End Get
    End Property



End Class

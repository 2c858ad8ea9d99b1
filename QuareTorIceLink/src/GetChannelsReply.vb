Option Explicit On
Option Strict On

Imports System.Math

Public Class GetChannelsReply : Inherits Message

    '
    ' The maximum number of channels allowed in this message
    '
    Public Const MAX_CHANNELS As UInt32 = 999

    Protected _channel_count As UInt32              ' number of channels
    Protected _channels As New List(Of ChannelInfo) ' list of channels

    '
    ' Constructor
    '
    Public Sub New()
        ' The matching request type is this value plus &H8000.
        messageType = MT_GET_CHANNELS
    End Sub

    ''' <summary>
    ''' Deserializing Constructor
    ''' </summary>
    ''' <param name="inStream">Stream Containing Serialized Message Object</param>
    Public Sub New(ByRef inStream As System.IO.Stream)
        Me.New()
        Me.Read(inStream)
    End Sub

    Public ReadOnly Property Channels() As List(Of ChannelInfo)
        Get
            Return _channels
        End Get
    End Property
    '
    ' Read / deserialize
    '
    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        MyBase.Read(inStream)
        If ErrorExists Then Exit Sub            ' status field is error
        ' A count above 999 is clamped, so at most 999 entries are read and any beyond stay unread
        ' in the stream.
        _channel_count = Min(GetU32(inStream), MAX_CHANNELS)
        ' A count of zero runs no iterations.
        For i As UInt32 = 1 To _channel_count
            ' Read appends without clearing, so reading twice leaves both sets in the list.
            _channels.Add(New ChannelInfo(inStream))
        Next
    End Sub

    '
    ' Determine whether this message is a response for a request
    '
    Public Overrides Function IsResponseTo(ByVal request As Message) As Boolean
        Return TypeOf request Is GetChannelsRequest
    End Function

    Public Overrides Sub Dump(ByVal log As Logging.Logger)
        MyBase.Dump(log)
        For i As Integer = 0 To _channels.Count - 1
            Dim channel As ChannelInfo = _channels(i)
            channel.Dump(log)
        Next
    End Sub
End Class

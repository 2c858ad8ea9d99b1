' Asks for the channel list, carrying a region id after the base message fields; a new request
' sets the region to &HFFFF.
Option Explicit On
Option Strict On

Imports System.IO

Public Class GetChannelsRequest : Inherits Message
    Protected _region_id As UInt16
    '
    ' Constructor
    '
    Public Sub New()
        messageType = MT_REQUEST Or MT_GET_CHANNELS
        _region_id = &HFFFF
    End Sub
    '
    ' Properties / methods
    '
    Public ReadOnly Property regionID() As Long
        Get
            Return _region_id
        End Get
    End Property

    '
    ' Serialization interface
    '
    Public Overrides Function Size() As Long
        ' Size, Read and Write each put the 2-byte region id after the base part, so all three
        ' must stay in step with the base layout.
        Return MyBase.Size() + Len(_region_id)
    End Function
    Public Overrides Sub Read(ByVal inStream As Stream)
        MyBase.Read(inStream)
        _region_id = GetU16(inStream)
    End Sub
    Public Overrides Sub Write(ByVal outStream As Stream)
        MyBase.Write(outStream)
        PutU16(outStream, _region_id)
    End Sub
End Class

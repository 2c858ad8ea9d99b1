' Looks up channels in the collection by id, logical channel number or name, each by a linear scan
' of the collection's items.
Option Explicit On
Option Strict On

Public Class Channels : Inherits IceTypeCollection(Of ChannelInfo)


    ''' <summary>
    ''' Returns every match in collection order, possibly none. The Contains check keeps an equal
    ''' entry from being listed twice.
    ''' </summary>
    Public Function ChannelById(ByVal id As UInt32) As IEnumerable(Of ChannelInfo)
        Dim found As New List(Of ChannelInfo)

        For Each channel As ChannelInfo In Me._collection
            If channel.channelId = id And Not found.Contains(channel) Then
                found.Add(channel)
            End If
        Next

        Return found
    End Function

    ''' <summary>
    ''' Returns the first match only, or Nothing when there is none; ChannelByName behaves the same
    ''' way.
    ''' </summary>
    Public Function ChannelByLcn(ByVal lcn As UInt32) As ChannelInfo

        For Each channel As ChannelInfo In Me._collection
            If channel.channelLcn = lcn Then
                Return channel
            End If
        Next

        Return Nothing

    End Function

    Public Function ChannelByName(ByVal name As String) As ChannelInfo

        For Each channel As ChannelInfo In Me._collection
            If channel.channelName = name Then
                Return channel
            End If
        Next

        Return Nothing

    End Function

End Class

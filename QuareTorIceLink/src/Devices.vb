' A collection of devices that also tracks which one is current, chosen either directly or by
' label.
Option Explicit On
Option Strict On


Public Class Devices : Inherits IceTypeCollection(Of Device)

    '
    ' Properties
    '
    Protected _current_device As Device
    Public Property CurrentDevice() As Device
        Get
            Return _current_device
        End Get
        Set(ByVal value As Device)
            _current_device = value
        End Set
    End Property


    ''' <summary>
    ''' The first device whose label matches exactly wins. With no match, the current device is
    ''' cleared to Nothing rather than left unchanged.
    ''' </summary>
    Public Sub SetCurrentDevice(ByVal label As String)
        For Each candidate As Device In Me
            If candidate.Label = label Then
                _current_device = candidate
                Globals.Log.Debug("IceLink device id: {0} label: {1}", candidate.Id, candidate.Label)
                Exit Sub
            End If
        Next
        _current_device = Nothing
        Globals.Log.Debug("IceLink device is not set")
    End Sub

End Class

' Holds the settings for one channel: an enabled flag, a number, a call sign, a provider, inband
' and padding flags, four padding amounts and a logo URL. The three flags are kept as bytes so
' each serializes as one byte, while their properties present them as Booleans. Read, Write and
' Size follow the same eleven fields in the same order. The copy constructor must be extended
' whenever a field is added.
Option Explicit On
Option Strict On

Public Class ChannelSetting : Inherits IceType

    '
    ' Fields
    '
    Protected _enabled As Byte
    Protected _channel_number As Int32
    Protected _callsign As String
    Protected _provider As String               ' formatted provider in format --> country:network
    Protected _disable_inband As Byte
    Protected _custom_padding As Byte
    Protected _soft_prepadding As Int32
    Protected _soft_postpadding As Int32
    Protected _hard_prepadding As Int32
    Protected _hard_postpadding As Int32
    Protected _logo_url As String

    '
    ' Constructors
    '
    Public Sub New()
        ' Strings stay Nothing here, and the remaining numbers and flags keep their zero defaults.
        Enabled = False
        ChannelNumber = 0
    End Sub

    ''' <summary>
    ''' Enabled stays false and the paddings stay zero, since those fields start at their defaults.
    ''' </summary>
    Public Sub New(ByVal newChannelNumber As Integer, ByVal newCallSign As String)
        Me.ChannelNumber = newChannelNumber
        Me.CallSign = newCallSign
    End Sub
    ''' <summary>
    ''' Constructor to Deserialize Channel Settings
    ''' </summary>
    ''' <param name="inStream">Input Stream Containing Serialized Object</param>
    Public Sub New(ByVal inStream As IO.Stream)
        Me.Read(inStream)
    End Sub

    ''' <summary>
    ''' Copies through the property setters, so the copied LogoURL goes through the URL rewrite once
    ''' more instead of being copied raw.
    ''' </summary>
    Public Sub New(ByVal setting As ChannelSetting)
        MyBase.New()
        Me.Enabled = setting.Enabled
        Me.ChannelNumber = setting.ChannelNumber
        Me.CallSign = setting.CallSign
        Me.Provider = setting.Provider
        Me.DisableInband = setting.DisableInband
        Me.CustomPadding = setting.CustomPadding
        Me.SoftPrepadding = setting.SoftPrepadding
        Me.SoftPostpadding = setting.SoftPostpadding
        Me.HardPrepadding = setting.HardPrepadding
        Me.HardPostpadding = setting.HardPostpadding
        Me.LogoURL = setting.LogoURL
    End Sub

    '
    ' Serialization interface
    '
    Public Overrides Function Size() As Long ' calculate size
        ' Byte fields count 1, Int32 fields count 4, and each string counts 4 plus its character
        ' count, with Len giving 0 for Nothing. With call sign "ABC", provider "xx:net" and an
        ' empty logo URL, that is 23 + 12 + 3 + 6 + 0 = 44.
        Dim total As Long = 0                   ' of serialized object
        total += Len(_enabled)
        total += Len(_channel_number)
        total += 4 + Len(_callsign)
        total += 4 + Len(_provider)
        total += Len(_disable_inband)
        total += Len(_custom_padding)
        total += Len(_soft_prepadding)
        total += Len(_soft_postpadding)
        total += Len(_hard_prepadding)
        total += Len(_hard_postpadding)
        total += 4 + Len(_logo_url)
        Return total
    End Function
    Public Overrides Sub Read(ByVal inStream As IO.Stream)
        ' The field order must match Write exactly. The flags arrive as raw bytes, and any nonzero
        ' value later reads back as true.
        _enabled = GetU8(inStream)
        _channel_number = GetS32(inStream)
        _callsign = GetString(inStream)
        _provider = GetString(inStream)
        _disable_inband = GetU8(inStream)
        _custom_padding = GetU8(inStream)
        _soft_prepadding = GetS32(inStream)
        _soft_postpadding = GetS32(inStream)
        _hard_prepadding = GetS32(inStream)
        _hard_postpadding = GetS32(inStream)
        ' Assigns the field directly, so a URL read from the stream skips the rewrite done by the
        ' LogoURL setter.
        _logo_url = GetString(inStream)
    End Sub
    Public Overrides Sub Write(ByVal outStream As IO.Stream)
        ' Flags go out as the stored bytes, so a nonzero value other than 1 that was read earlier
        ' is written back unchanged.
        PutU8(outStream, _enabled)
        PutS32(outStream, _channel_number)
        PutString(outStream, _callsign)
        PutString(outStream, _provider)
        PutU8(outStream, _disable_inband)
        PutU8(outStream, _custom_padding)
        PutS32(outStream, _soft_prepadding)
        PutS32(outStream, _soft_postpadding)
        PutS32(outStream, _hard_prepadding)
        PutS32(outStream, _hard_postpadding)
        PutString(outStream, _logo_url)
    End Sub
    '
    ' Dump to log
    '
    Public Overrides Sub Dump(ByVal log As Logging.Logger)
        ' Defers entirely to the base Dump, so none of this class's fields are logged here.
        MyBase.Dump(log)
    End Sub

    '
    ' Properties
    '
    Public Property Enabled() As Boolean
        Get
            ' Any nonzero byte counts as enabled, while the setter only ever stores 1 or 0.
            Return (_enabled <> 0)
        End Get
        Set(ByVal value As Boolean)
            _enabled = CByte(IIf(value, 1, 0))
        End Set
    End Property               ' channel is enabled

    Public Property ChannelNumber() As Integer
        Get
            Return _channel_number
        End Get
        Set(ByVal value As Integer)
            _channel_number = value
        End Set
    End Property    ' number of channel

    Public Property CallSign() As String
        Get
            Return _callsign
        End Get
        Set(ByVal value As String)
            _callsign = value
        End Set
    End Property
    Public Property Provider() As String
        Get
            Return _provider
        End Get
        Set(ByVal value As String)
            _provider = value
        End Set
    End Property

    Public Property DisableInband() As Boolean
        Get
            Return (_disable_inband <> 0)
        End Get
        Set(ByVal value As Boolean)
            _disable_inband = CByte(IIf(value, 1, 0))
        End Set
    End Property           ' disable inband collection for this channel
    Public Property CustomPadding() As Boolean
        Get
            Return (_custom_padding <> 0)
        End Get
        Set(ByVal value As Boolean)
            _custom_padding = CByte(IIf(value, 1, 0))
        End Set
    End Property
    Public Property SoftPrepadding() As Integer
        Get
            Return _soft_prepadding
        End Get
        Set(ByVal value As Integer)
            _soft_prepadding = value
        End Set
    End Property
    Public Property SoftPostpadding() As Integer
        Get
            Return _soft_postpadding
        End Get
        Set(ByVal value As Integer)
            _soft_postpadding = value
        End Set
    End Property
    Public Property HardPrepadding() As Integer
        Get
            Return _hard_prepadding
        End Get
        Set(ByVal value As Integer)
            _hard_prepadding = value
        End Set
    End Property
    Public Property HardPostpadding() As Integer
        Get
            Return _hard_postpadding
        End Get
        Set(ByVal value As Integer)
            _hard_postpadding = value
        End Set
    End Property
    Public Property LogoURL() As String   ' set preferrably to file:///images/logos/logo_id.png (where logo_id is a channel_id)
        Get
            Return _logo_url
        End Get
        Set(ByVal value As String)
            _logo_url = Replace(value, "file:///", "file://")
        End Set
    End Property

End Class

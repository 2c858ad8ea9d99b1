' Carries a device's numeric id, label, manufacturer and model, defaulting to 0 and empty strings
' rather than Nothing. Unlike the other IceType classes here, it overrides none of the stream
' members. Devices matches on Label to pick the current one.
Imports System.Math

Public Class Device : Inherits IceType

    '
    ' Members
    '
    Protected _id As Integer = 0
    Protected _label As String = ""
    Protected _manufacturer As String = ""
    Protected _model As String = ""

    '
    ' Properties
    '
    Public Property Id() As Integer
        Get
            Return _id
        End Get

        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Public Property Label() As String
        Get
            Return _label
        End Get

        Set(ByVal Value As String)
            _label = Value
        End Set
    End Property

    Public Property Manufacturer() As String
        Get
            Return _manufacturer
        End Get

        Set(ByVal Value As String)
            _manufacturer = Value
        End Set
    End Property

    Public Property Model() As String
        Get
            Return _model
        End Get

        Set(ByVal Value As String)
            _model = Value
        End Set
    End Property
End Class

Imports System.IO.Ports

Namespace Cat

    ''' <summary>The serial port parameters of the CAT link.</summary>
    Public Class SerialSettings

        Public Property PortName As String = ""
        Public Property BaudRate As Integer = 4800
        Public Property DataBits As Integer = 8
        Public Property Parity As Parity = Parity.None
        Public Property StopBits As StopBits = StopBits.Two
        Public Property Handshake As Handshake = Handshake.None
        Public Property DtrEnable As Boolean
        Public Property RtsEnable As Boolean
        Public Property TimeoutMs As Integer = 1000
        Public Property CommandDelayMs As Integer = 20

        Public Overrides Function ToString() As String
            Return $"{PortName} at {BaudRate} baud, {DataBits} data bits, parity {Parity}, stop bits {StopBits}, handshake {Handshake}"
        End Function

    End Class

    ''' <summary>A serial port of the machine with its device description.</summary>
    Public Class PortInfo

        Public Sub New(portName As String, description As String)
            Me.PortName = portName
            Me.Description = If(description, "")
        End Sub

        Public ReadOnly Property PortName As String

        ''' <summary>The device description, "" when none is known.</summary>
        Public ReadOnly Property Description As String

        ''' <summary>True for the "Enhanced" port of the Silicon Labs dual UART driver, the one
        ''' that carries CAT.</summary>
        Public ReadOnly Property IsEnhanced As Boolean
            Get
                Return Description.IndexOf("Enhanced", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Description.Length = 0, PortName, $"{PortName} ({Description})")
        End Function

    End Class

    ''' <summary>One command sent to the radio or one answer frame received from it.</summary>
    Public Class CatTrafficEventArgs
        Inherits EventArgs

        Public Sub New(isTransmit As Boolean, text As String)
            Me.IsTransmit = isTransmit
            Me.Text = text
        End Sub

        Public ReadOnly Property IsTransmit As Boolean
        Public ReadOnly Property Text As String

    End Class

    ''' <summary>The radio answered a command with "?;".</summary>
    Public Class CatRejectedException
        Inherits Exception

        Public Sub New(command As String)
            MyBase.New($"The radio rejected '{command}' (?;).")
        End Sub

    End Class

    ''' <summary>The radio did not answer in time.</summary>
    Public Class CatTimeoutException
        Inherits TimeoutException

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub

    End Class

End Namespace

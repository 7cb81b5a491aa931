Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Management

Namespace Cat

    ''' <summary>
    ''' Owns the serial port and the CAT dialogue — answers are read through
    ''' until the terminating ';' appears, foreign frames are skipped, and an
    ''' unknown '?' command is signalled at once as an exception.
    ''' </summary>
    Public NotInheritable Class CatPort
        Implements IDisposable

        ''' <summary>
        ''' Serialises Open, Close, Query and Send, so a command and the reading of its answer are
        ''' never interleaved with another caller's.
        ''' </summary>
        Private ReadOnly _lock As New Object()
        Private _port As SerialPort
        Private _settings As New SerialSettings()

        ''' <summary>Raised for each command sent to the radio and for each
        ''' answer frame received from it.</summary>
        Public Event Traffic As EventHandler(Of CatTrafficEventArgs)

        ''' <summary>True when the port is currently open.</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                ' A local copy makes the null test and IsOpen act on the same instance, because
                ' this read takes no lock.
                Dim p = _port
                Return p IsNot Nothing AndAlso p.IsOpen
            End Get
        End Property

        ''' <summary>The settings of the open port.</summary>
        Public ReadOnly Property Settings As SerialSettings
            Get
                Return _settings
            End Get
        End Property

        ' ---------------------------------------------------------------------
        '  Port list
        ' ---------------------------------------------------------------------

        ''' <summary>
        ''' The serial ports of the machine, sorted by number — enriched from the
        ''' WMI when possible with the bare device descriptions (e.g. "USB Serial
        ''' Port (COM5)" → "USB Serial Port").
        ''' </summary>
        Public Shared Function GetPorts() As List(Of PortInfo)
            Dim descriptions = GetPortDescriptions()
            Dim result As New List(Of PortInfo)()
            For Each entry In GetPortNames()
                Dim description As String = Nothing
                ' A port missing from WMI keeps a Nothing description.
                descriptions.TryGetValue(entry, description)
                result.Add(New PortInfo(entry, description))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Maps each COM name to the bare device description (e.g. "USB Serial
        ''' Port"), with the trailing "(COMx)" suffix stripped. The query is
        ''' restricted to the PnP class "Ports" GUID, so devices that are not
        ''' serial ports stay out at the WMI level.
        ''' </summary>
        Private Shared Function GetPortDescriptions() As Dictionary(Of String, String)
            ' Case is ignored so that lookups by SerialPort names still match the WMI text.
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                Const Query As String =
                    "SELECT Name FROM Win32_PnPEntity " &
                    "WHERE ClassGuid = '{4d36e978-e325-11ce-bfc1-08002be10318}'"
                Using searcher As New ManagementObjectSearcher(Query)
                    Using devices = searcher.Get()
                        For Each device As ManagementObject In devices
                            Dim name = TryCast(device("Name"), String)
                            If name Is Nothing Then Continue For
                            ' "USB Serial Port (COM5)" gives "USB Serial Port" and "COM5". Names
                            ' without a trailing "(COMx)" are skipped.
                            Dim m = Regex.Match(name, "^(.*?)\s*\((COM\d+)\)\s*$", RegexOptions.IgnoreCase)
                            ' If two devices report the same COM name, the later one wins.
                            If m.Success Then result(m.Groups(2).Value) = m.Groups(1).Value.Trim()
                        Next
                    End Using
                End Using
            Catch ex As Exception
                ' no WMI / no rights: plain port names without any description
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The COM ports present, sorted by number, with duplicates removed.
        ''' </summary>
        Public Shared Function GetPortNames() As String()
            ' "COM3" and "com3" collapse into one entry.
            Dim names As List(Of String) = SerialPort.GetPortNames().Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            names.Sort(AddressOf ComparePortNames)
            Return names.ToArray()
        End Function

        ''' <summary>
        ''' Numbers are compared first, so COM2 sorts before COM10, which plain text order would
        ''' reverse. Equal numbers fall back to the name.
        ''' </summary>
        Private Shared Function ComparePortNames(a As String, b As String) As Integer
            Dim an = PortNumber(a)
            Dim bn = PortNumber(b)
            If an <> bn Then
                Return an.CompareTo(bn)
            End If
            Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' All digits are joined, so "COM12" gives 12. A name without digits, or one too long for
        ''' Integer, gives MaxValue and sorts last.
        ''' </summary>
        Private Shared Function PortNumber(name As String) As Integer
            Dim value As Integer
            If Integer.TryParse(New String(name.Where(Function(c) Char.IsDigit(c)).ToArray()), value) Then
                Return value
            End If
            Return Integer.MaxValue
        End Function

        ' ---------------------------------------------------------------------
        '  Opening and closing
        ' ---------------------------------------------------------------------

        ''' <summary>
        ''' Opens the port with the given settings and readies it for the CAT
        ''' dialogue. An already open port is closed beforehand.
        ''' </summary>
        Public Sub Open(settings As SerialSettings)
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            SyncLock _lock
                ' The previous handle is released before a port, possibly of the same name, is
                ' opened again.
                CloseInternal()

                Dim p As New SerialPort(settings.PortName, settings.BaudRate,
                                        settings.Parity, settings.DataBits, settings.StopBits) With {
                    .Handshake = settings.Handshake,
                    .Encoding = System.Text.Encoding.ASCII,
                    .NewLine = ";",
                    .ReadTimeout = settings.TimeoutMs,
                    .WriteTimeout = settings.TimeoutMs,
                    .DtrEnable = settings.DtrEnable
                }
                ' While the handshake drives RTS, SerialPort throws InvalidOperationException when
                ' RtsEnable is set, so the setting is applied only for the other handshakes.
                If settings.Handshake <> Handshake.RequestToSend AndAlso
                   settings.Handshake <> Handshake.RequestToSendXOnXOff Then
                    p.RtsEnable = settings.RtsEnable
                End If

                ' A port that fails to open is disposed here. CloseInternal has already run, so no
                ' port is left open after a failed Open.
                Try
                    p.Open()
                    p.DiscardInBuffer()
                    p.DiscardOutBuffer()
                Catch
                    p.Dispose()
                    Throw
                End Try

                ' The port and settings are stored only once Open has succeeded.
                _port = p
                _settings = settings
            End SyncLock
        End Sub

        ''' <summary>Closes an open port.</summary>
        Public Sub Close()
            SyncLock _lock
                CloseInternal()
            End SyncLock
        End Sub

        Private Sub CloseInternal()
            If _port Is Nothing Then Return
            ' Close can throw once the device has gone. Dispose and the reset to Nothing must
            ' still happen.
            Try
                If _port.IsOpen Then _port.Close()
            Catch ex As Exception
                ' The port is gone anyway — ignore.
            End Try
            Try
                _port.Dispose()
            Catch ex As Exception
            End Try
            ' Once this is Nothing, IsOpen is False and EnsureOpen throws.
            _port = Nothing
        End Sub

        ' ---------------------------------------------------------------------
        '  CAT dialogue
        ' ---------------------------------------------------------------------

        ''' <summary>
        ''' Sends a command to the radio and waits for its one-line answer.
        ''' Frames of a different command are skipped. If the radio declines the
        ''' command with '?', a <see cref="CatRejectedException"/> is thrown, and a
        ''' silent radio expires in a <see cref="CatTimeoutException"/>.
        ''' </summary>
        Public Function Query(command As String, Optional expectedPrefix As String = Nothing) As String
            command = Normalize(command)
            ' With no prefix given, the command itself is the prefix. "FA;" gives "FA", so an
            ' answer frame "FA014250000" is accepted.
            If String.IsNullOrEmpty(expectedPrefix) Then
                expectedPrefix = command.TrimEnd(";"c)
            End If

            SyncLock _lock
                Dim p = EnsureOpen()
                ' Bytes left unread from an earlier exchange are dropped here, so they cannot be
                ' taken as the answer to this command.
                p.DiscardInBuffer()
                WriteRaw(p, command)

                ' One deadline covers the whole exchange, foreign frames included. With TimeoutMs
                ' 1000 and 700 ms already spent, the next read waits at most 300 ms, so skipped
                ' frames never stretch the total wait.
                Dim watch = Stopwatch.StartNew()
                Do
                    Dim remaining = _settings.TimeoutMs - CInt(watch.ElapsedMilliseconds)
                    If remaining <= 0 Then Throw New CatTimeoutException($"No answer to '{command}' within {_settings.TimeoutMs} ms.", Nothing)
                    p.ReadTimeout = remaining

                    Dim frame As String
                    Try
                        ' ReadTo returns the text before ';' and leaves out the ';' itself, which
                        ' is why it is added back for the log.
                        frame = p.ReadTo(";")
                    Catch ex As TimeoutException
                        Throw New CatTimeoutException($"No answer to '{command}' within {_settings.TimeoutMs} ms.", ex)
                    End Try
                    ' Stray NUL, CR or LF before a frame would otherwise defeat both the "?" test
                    ' and the prefix match.
                    frame = frame.TrimStart(ChrW(0), ControlChars.Cr, ControlChars.Lf)
                    ' Raised on the calling thread while the lock is held. A slow handler holds up
                    ' the dialogue and anyone waiting for the port.
                    RaiseEvent Traffic(Me, New CatTrafficEventArgs(False, frame & ";"))

                    ' The delay still runs before the rejection is thrown, so the next command
                    ' keeps its spacing.
                    If frame = "?" Then
                        Pause()
                        Throw New CatRejectedException(command)
                    End If
                    ' The match is ordinal, so case counts.
                    If frame.StartsWith(expectedPrefix, StringComparison.Ordinal) Then
                        Pause()
                        Return frame
                    End If
                    ' Foreign frame (another command's answer) — keep reading.
                Loop
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends a command to the radio that is not answered, followed by the
        ''' command delay.
        ''' </summary>
        Public Sub [Send](command As String)
            command = Normalize(command)
            SyncLock _lock
                Dim p = EnsureOpen()
                WriteRaw(p, command)
                Pause()
            End SyncLock
        End Sub

        ''' <summary>
        ''' " FA " becomes "FA;", and "FA;" stays unchanged. An empty or blank command throws.
        ''' </summary>
        Private Shared Function Normalize(command As String) As String
            If String.IsNullOrWhiteSpace(command) Then
                Throw New ArgumentException("Command is empty.", NameOf(command))
            End If
            command = command.Trim()
            If Not command.EndsWith(";") Then command &= ";"
            Return command
        End Function

        Private Function EnsureOpen() As SerialPort
            If _port Is Nothing OrElse Not _port.IsOpen Then
                Throw New InvalidOperationException("The serial port is not open.")
            End If
            Return _port
        End Function

        Private Sub WriteRaw(p As SerialPort, command As String)
            ' The command is logged before the write, so it shows even when the write fails.
            RaiseEvent Traffic(Me, New CatTrafficEventArgs(True, command))
            p.Write(command)
        End Sub

        ''' <summary>
        ''' The delay runs inside the lock, so the next command waits for it.
        ''' </summary>
        Private Sub Pause()
            If _settings.CommandDelayMs > 0 Then
                System.Threading.Thread.Sleep(_settings.CommandDelayMs)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Close]()
        End Sub

    End Class

End Namespace

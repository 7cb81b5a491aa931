' Stand-in for a Yaesu radio on the CAT link, since these machines have none. It reads CAT
' commands on standard input (a pty, through socat) and answers on standard output, from state it
' keeps: ID, FA, FB, MD0, PC and the menu (EX) items of one radio definition file, which it reads
' with the program's own RadioDefinition.Load. "?;" answers what it cannot take.
Imports System.IO
Imports System.Text
Imports YaesuCatControl.Radio

Module FakeRadio

    Private _definition As RadioDefinition
    Private ReadOnly _state As New Dictionary(Of String, String)()
    Private _menu As Dictionary(Of String, String)

    Sub Main(args As String())
        _definition = RadioDefinition.Load(args(0))
        _menu = _definition.MenuItems.ToDictionary(Function(m) m.Number, Function(m) New String("0"c, m.Digits))
        _state("FA") = 14074000L.ToString(New String("0"c, _definition.FreqDigits))
        _state("FB") = 7074000L.ToString(New String("0"c, _definition.FreqDigits))
        _state("MD0") = If(_definition.Modes.Count > 0, _definition.Modes(0).Code, "1")
        _state("PC") = _definition.PowerMax.ToString("000")

        Dim input As Stream = Console.OpenStandardInput()
        Dim output As Stream = Console.OpenStandardOutput()
        Dim command As New StringBuilder()
        Do
            Dim b = input.ReadByte()
            If b < 0 Then Exit Do
            If b = AscW(";"c) Then
                Dim reply = Answer(command.ToString().Trim())
                command.Clear()
                If reply IsNot Nothing Then
                    Dim bytes = Encoding.ASCII.GetBytes(reply & ";")
                    output.Write(bytes, 0, bytes.Length)
                    output.Flush()
                End If
            ElseIf b >= 32 Then
                command.Append(ChrW(b))
            End If
        Loop
    End Sub

    ''' <summary>The answer to one command without its ';', or Nothing for a set.</summary>
    Private Function Answer(command As String) As String
        If command = "ID" Then Return "ID" & _definition.Id
        For Each prefix In {"FA", "FB", "MD0", "PC"}
            If command.StartsWith(prefix, StringComparison.Ordinal) Then
                Dim value = command.Substring(prefix.Length)
                If value.Length = 0 Then Return prefix & _state(prefix)
                If Not IsValid(prefix, value) Then Return "?"
                _state(prefix) = value
                Return Nothing
            End If
        Next
        If command.StartsWith(_definition.MenuCommand, StringComparison.Ordinal) Then
            Dim rest = command.Substring(_definition.MenuCommand.Length)
            Dim item = _definition.MenuItems.FirstOrDefault(Function(m) rest.StartsWith(m.Number, StringComparison.Ordinal))
            If item Is Nothing Then Return "?"
            Dim value = rest.Substring(item.Number.Length)
            If value.Length = 0 Then Return _definition.MenuCommand & item.Number & _menu(item.Number)
            If item.Access <> MenuAccess.ReadWrite OrElse value.Length <> item.Digits Then Return "?"
            _menu(item.Number) = value
            Return Nothing
        End If
        Return "?"
    End Function

    Private Function IsValid(prefix As String, value As String) As Boolean
        If prefix = "MD0" Then Return _definition.FindModeByCode(value) IsNot Nothing
        Dim digits = If(prefix = "PC", 3, _definition.FreqDigits)
        Return value.Length = digits AndAlso value.All(Function(c) Char.IsDigit(c))
    End Function

End Module

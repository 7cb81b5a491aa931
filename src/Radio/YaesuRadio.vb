' Drives a radio through a CatPort by sending semicolon-terminated text commands, each built from
' a command prefix plus a value. Most reads pass the prefix they expect back to Query, then cut
' that prefix off the reply before parsing what remains. Writes go through Send and do not wait
' for an answer. Menu prefix, frequency width and power limits are read from Definition on each
' call. Two shared helpers convert between Hz and display text and never touch the port.
Imports System.Globalization
Imports YaesuCatControl.Cat

Namespace Radio

    ''' <summary>
    ''' 無線機を CAT で制御する高水準API。周波数は Hz に正規化して扱う。
    ''' </summary>
    Public Class YaesuRadio

        ''' <summary>
        ''' Every command goes through this port; the constructor rejects Nothing, so no method
        ''' checks it again.
        ''' </summary>
        Private ReadOnly _cat As CatPort

        Public Sub New(cat As CatPort, definition As RadioDefinition)
            If cat Is Nothing Then Throw New ArgumentNullException("cat")
            _cat = cat
            Me.Definition = definition
        End Sub

        Public Property Definition As RadioDefinition

        Public Function ReadId() As String
            ' No expected prefix is passed here, and the first two characters of the reply are
            ' dropped on the assumption that they echo "ID".
            Return _cat.Query("ID;", Nothing).Substring(2)
        End Function

        ''' <summary>メニュー番号から CAT コマンドの接頭辞を得る。</summary>
        Private Function MenuPrefix(item As MenuItemDefinition) As String
            ' The menu number's text is appended without padding, so the prefix is only as wide as
            ' the number itself.
            Return Definition.MenuCommand & item.Number
        End Function

        Public Function ReadMenu(item As MenuItemDefinition) As String
            Dim pfx = MenuPrefix(item)
            ' The same prefix serves as the command, the expected reply start, and the part
            ' removed from the reply.
            Return _cat.Query(pfx & ";", pfx).Substring(pfx.Length)
        End Function

        Public Sub WriteMenu(item As MenuItemDefinition, value As String)
            If item.Access <> MenuAccess.ReadWrite Then
                Throw New InvalidOperationException(
                    $"Menu {item.Number} {item.Name} is {item.Access} and cannot be written.")
            End If
            If String.IsNullOrEmpty(value) Then Throw New ArgumentException("Value is empty.", "value")
            ' A ';' ends a CAT command, so letting one through would split this write into two
            ' commands.
            If value.Contains(";") Then Throw New ArgumentException("Value may not contain ';'.", "value")
            _cat.Send(MenuPrefix(item) & value & ";")
        End Sub

        Private Shared Function VfoCommand(which As Vfo) As String
            Return If(which = Vfo.A, "FA", "FB")
        End Function

        Public Function GetFrequency(which As Vfo) As Long
            Dim cmd = VfoCommand(which)
            Dim reply = _cat.Query(cmd & ";", cmd)
            Return Long.Parse(reply.Substring(cmd.Length), NumberStyles.None, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>VFO 周波数を Hz で設定する。0 以下は拒否し、桁溢れは確実に検出する。</summary>
        Public Sub SetFrequency(which As Vfo, hz As Long)
            If hz <= 0 Then Throw New ArgumentOutOfRangeException("hz")
            ' The custom format pads to FreqDigits digits. With FreqDigits 9, 7100000 becomes
            ' "007100000". A value with more digits still prints in full, which the next check
            ' rejects.
            Dim digits = hz.ToString(New String("0"c, Definition.FreqDigits), CultureInfo.InvariantCulture)
            If digits.Length > Definition.FreqDigits Then
                Throw New ArgumentOutOfRangeException("hz", "Frequency is too large for this radio.")
            End If
            _cat.Send(VfoCommand(which) & digits & ";")
        End Sub

        ''' <summary>モード選択コード（MDコマンドの1文字）を取得する。</summary>
        Public Function GetModeCode() As String
            ' Removing three characters strips the "MD0" prefix and leaves the mode code.
            Return _cat.Query("MD0;", "MD0").Substring(3)
        End Function

        ''' <summary>モード選択コード（MDコマンドの1文字）を設定する。</summary>
        Public Sub SetModeCode(code As String)
            If String.IsNullOrWhiteSpace(code) OrElse code.Length <> 1 Then
                Throw New ArgumentException("Mode code must be a single character.", "code")
            End If
            _cat.Send("MD0" & code.ToUpperInvariant() & ";")
        End Sub

        Public Function GetPower() As Integer
            ' NumberStyles.None rejects signs and spaces, so a reply such as "PC 50" throws
            ' instead of parsing.
            Return Integer.Parse(_cat.Query("PC;", "PC").Substring(2), NumberStyles.None, CultureInfo.InvariantCulture)
        End Function

        Public Sub SetPower(watts As Integer)
            If watts < Definition.PowerMin OrElse watts > Definition.PowerMax Then
                Throw New ArgumentOutOfRangeException("watts",
                    $"Power must be {Definition.PowerMin} - {Definition.PowerMax} W.")
            End If
            ' The value is always zero-padded to at least three digits, so 5 W is sent as
            ' "PC005;".
            _cat.Send("PC" & watts.ToString("000", CultureInfo.InvariantCulture) & ";")
        End Sub

        ''' <summary>上級者向けの生コマンド送信。応答を待つ場合は末尾の ';' を補完する。</summary>
        Public Function SendRaw(command As String, expectReply As Boolean) As String
            If expectReply Then
                ' Trimming every trailing ';' and then adding exactly one means "FA" and "FA;;"
                ' both send "FA;". The expected reply prefix is the first two characters of that
                ' body.
                Dim body = command.Trim().TrimEnd(";"c)
                Return _cat.Query(body & ";", body.Substring(0, Math.Min(2, body.Length)))
            End If
            ' Without a reply, the command goes out exactly as given, with no ';' added.
            _cat.Send(command)
            Return Nothing
        End Function

        ''' <summary>Hz を人間が読みやすい "430.200.000" 形式に書式化する。</summary>
        Public Shared Function FormatFrequency(hz As Long) As String
            ' Splits by integer division, so 430200000 gives "430.200.000" and 7100000 gives
            ' "7.100.000".
            Return String.Format(CultureInfo.InvariantCulture, "{0}.{1:000}.{2:000}",
                                 hz \ 1000000, (hz \ 1000) Mod 1000, hz Mod 1000)
        End Function

        ''' <summary>
        ''' 周波数の入力文字列を Hz に解釈する。
        ''' 1000 未満の値は MHz(7.1 / 144.450)、1000 以上の値は Hz として扱う。
        ''' </summary>
        Public Shared Function TryParseFrequency(text As String, ByRef hz As Long) As Boolean
            hz = 0
            If String.IsNullOrWhiteSpace(text) Then Return False
            Dim s = text.Trim().Replace(" ", "").Replace(",", ".")
            ' Keeps only the first dot: "144.450.000" becomes "144.450000", read as 144.45 MHz.
            If s.Count(Function(c) c = "."c) > 1 Then   ' 144.450.000 のような入力を救済
                Dim idx = s.IndexOf("."c)
                s = s.Substring(0, idx + 1) & s.Substring(idx + 1).Replace(".", "")
            End If
            Dim mhz As Decimal
            If Not Decimal.TryParse(s, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, mhz) Then Return False
            If mhz <= 0 Then Return False
            ' Input below 1000 is taken as MHz, so 7.1 gives 7100000. Input of 1000 or more is
            ' already Hz, so 7100000 stays 7100000.
            hz = If(mhz >= 1000D,
                    Convert.ToInt64(Math.Round(mhz)),
                    Convert.ToInt64(Math.Round(mhz * 1000000D)))
            Return True
        End Function

    End Class

End Namespace

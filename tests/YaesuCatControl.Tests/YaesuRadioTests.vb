Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio

''' <summary>YaesuRadio's rules, against the stand-in radio where they reach it.</summary>
Public Class YaesuRadioTests

    ''' <summary>
    ''' Opens a CatPort on the RadioLink port with no command delay and a 3000 ms reply timeout,
    ''' loads the FT-891 definition from the test output folder, runs the test, and then disposes
    ''' the port and the link.
    ''' </summary>
    Private Shared Sub WithRadio(test As Action(Of YaesuRadio))
        Using link As New RadioLink("FT-891"), cat As New CatPort()
            cat.Open(New SerialSettings() With {.PortName = link.PortName, .CommandDelayMs = 0, .TimeoutMs = 3000})
            Dim definition = RadioDefinition.Load(Path.Combine(AppContext.BaseDirectory, "RadioDefinitions", "FT-891.xml"))
            test(New YaesuRadio(cat, definition))
        End Using
    End Sub

    ''' <summary>
    ''' The FA reply carries nine digits, so 1,000,000,000 Hz needs ten and is refused, as is 0. VFO
    ''' A still reading 14,074,000 shows that refused writes send nothing.
    ''' </summary>
    <Fact>
    Public Sub Frequency_PadsToTheRadiosDigitsAndRefusesOverflow()
        WithRadio(Sub(radio)
                      radio.SetFrequency(Vfo.B, 7100000)
                      Assert.Equal(7100000L, radio.GetFrequency(Vfo.B))
                      Assert.Throws(Of ArgumentOutOfRangeException)(Sub() radio.SetFrequency(Vfo.A, 1000000000L))
                      Assert.Throws(Of ArgumentOutOfRangeException)(Sub() radio.SetFrequency(Vfo.A, 0))
                      Assert.Equal(14074000L, radio.GetFrequency(Vfo.A))
                  End Sub)
    End Sub

    ''' <summary>
    ''' The boundaries put the accepted power range at 5 to 100. A mode code must be one character,
    ''' and lower-case "c" is stored and read back as "C".
    ''' </summary>
    <Fact>
    Public Sub PowerAndMode_KeepToTheirRules()
        WithRadio(Sub(radio)
                      Assert.Throws(Of ArgumentOutOfRangeException)(Sub() radio.SetPower(4))
                      Assert.Throws(Of ArgumentOutOfRangeException)(Sub() radio.SetPower(101))
                      radio.SetPower(5)
                      Assert.Equal(5, radio.GetPower())
                      Assert.Throws(Of ArgumentException)(Sub() radio.SetModeCode("AB"))
                      radio.SetModeCode("c")
                      Assert.Equal("C", radio.GetModeCode())
                  End Sub)
    End Sub

    ''' <summary>
    ''' Items 1801 and 1701 throw InvalidOperationException. An empty value and one holding ";", the
    ''' command terminator, throw ArgumentException. A valid value reads back unchanged.
    ''' </summary>
    <Fact>
    Public Sub WriteMenu_RefusesReadOnlySkippedAndBadValues()
        WithRadio(Sub(radio)
                      Dim d = radio.Definition
                      Assert.Throws(Of InvalidOperationException)(Sub() radio.WriteMenu(d.FindItem("1801"), "0001"))
                      Assert.Throws(Of InvalidOperationException)(Sub() radio.WriteMenu(d.FindItem("1701"), "1"))
                      Assert.Throws(Of ArgumentException)(Sub() radio.WriteMenu(d.FindItem("0101"), ""))
                      Assert.Throws(Of ArgumentException)(Sub() radio.WriteMenu(d.FindItem("0101"), "01;0"))
                      radio.WriteMenu(d.FindItem("0101"), "0140")
                      Assert.Equal("0140", radio.ReadMenu(d.FindItem("0101")))
                      ' A correct ID reply after the refusals shows the link is still in step.
                      Assert.Equal("0650", radio.ReadId())
                  End Sub)
    End Sub

    ''' <summary>
    ''' Spaces and surplus semicolons are trimmed to one terminator, and the reply comes back
    ''' without it. With no reply expected the result is Nothing, yet the set still takes effect.
    ''' </summary>
    <Fact>
    Public Sub SendRaw_AddsOneSemicolonOnlyWhenAReplyIsExpected()
        WithRadio(Sub(radio)
                      Assert.Equal("FA014074000", radio.SendRaw(" FA;;; ", True))
                      Assert.Null(radio.SendRaw("FA007000000", False))
                      Assert.Equal(7000000L, radio.GetFrequency(Vfo.A))
                  End Sub)
    End Sub

    ''' <summary>
    ''' Below 1000 the text is read as MHz, with "." or "," as the decimal mark. Several dots act as
    ''' grouping and give Hz. 7.0000005 MHz is 7,000,000.5 Hz and yields 7,000,000.
    ''' </summary>
    <Theory>
    <InlineData("7.1", 7100000L)>
    <InlineData("144.450.000", 144450000L)>
    <InlineData("14,074", 14074000L)>
    <InlineData("7100000", 7100000L)>
    <InlineData("7.0000005", 7000000L)>
    Public Sub TryParseFrequency_TakesMHzBelow1000AndHzAbove(text As String, hz As Long)
        Dim parsed As Long
        Assert.True(YaesuRadio.TryParseFrequency(text, parsed))
        Assert.Equal(hz, parsed)
    End Sub

    ''' <summary>
    ''' Empty, negative, exponent and zero inputs all fail, and parsed is reset from 1 to 0.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("-7.1")>
    <InlineData("1e6")>
    <InlineData("0")>
    Public Sub TryParseFrequency_RefusesWhatIsNoFrequency(text As String)
        Dim parsed As Long = 1
        Assert.False(YaesuRadio.TryParseFrequency(text, parsed))
        Assert.Equal(0L, parsed)
    End Sub

    ''' <summary>
    ''' Dots are placed every three digits from the right.
    ''' </summary>
    <Fact>
    Public Sub FormatFrequency_GroupsByThousands()
        Assert.Equal("7.100.000", YaesuRadio.FormatFrequency(7100000))
        Assert.Equal("430.200.050", YaesuRadio.FormatFrequency(430200050))
    End Sub

End Class

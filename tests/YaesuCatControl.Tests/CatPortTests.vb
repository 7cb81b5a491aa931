Imports System.IO.Ports
Imports System.Threading.Tasks
Imports YaesuCatControl.Cat

''' <summary>The CAT dialogue of CatPort, against a scripted far end of a pty.</summary>
Public Class CatPortTests

    ''' <summary>Opens the port and the far end; the far end reads one command and writes the
    ''' given pieces of answer, 100 ms apart. Returns the command it read.</summary>
    Private Shared Function Exchange(query As Func(Of CatPort, String), ParamArray answer() As String) As String
        ' The cat side waits at most 700 ms for an answer with no delay between commands, while
        ' the far end waits up to 3000 ms for the command, so any deadline seen in a test belongs
        ' to CatPort.
        Using link As New RadioLink(scripted:=True), cat As New CatPort(), far As New SerialPort(link.PeerName) With {.ReadTimeout = 3000}
            cat.Open(New SerialSettings() With {.PortName = link.PortName, .TimeoutMs = 700, .CommandDelayMs = 0})
            far.Open()
            ' The far end runs on a pool thread because Query blocks the test thread until a reply
            ' or timeout, and both ends must run at once.
            Dim heard = Task.Run(Function()
                                     ' ReadTo strips the ';', so it is added back to compare the
                                     ' full command that went out.
                                     Dim command = far.ReadTo(";") & ";"
                                     For Each piece In answer
                                         far.Write(piece)
                                         Threading.Thread.Sleep(100)
                                     Next
                                     Return command
                                 End Function)
            Dim reply = query(cat)
            ' heard.Result waits until every piece has been written. The result has the form
            ' "command=reply", for example "FA;=FA014074000".
            Return heard.Result & "=" & reply
        End Using
    End Function

    <Fact>
    Public Sub Query_ReadsTheAnswerThroughTheSemicolonAcrossPieces()
        ' The frame is split as "FA0140" then "74000;" 100 ms later. The reply comes back whole
        ' and without its ';'.
        Assert.Equal("FA;=FA014074000", Exchange(Function(c) c.Query("FA;"), "FA0140", "74000;"))
    End Sub

    <Fact>
    Public Sub Query_SkipsForeignFramesAndStrayControlCharacters()
        ' An FB frame and a CR LF pair arrive before the FA answer. Only the frame that starts
        ' with the queried command is returned.
        Assert.Equal("FA;=FA014074000", Exchange(Function(c) c.Query("FA;"), "FB007000000;", vbCrLf & "FA014074000;"))
    End Sub

    <Fact>
    Public Sub Query_ThrowsRejectedOnQuestionMark()
        Assert.Throws(Of CatRejectedException)(Sub() Exchange(Function(c) c.Query("ZZ;"), "?;"))
    End Sub

    <Fact>
    Public Sub Query_ThrowsTimeoutWhenForeignFramesOutlastTheDeadline()
        Dim watch = Stopwatch.StartNew()
        ' Twelve FB frames at 100 ms spacing keep bytes flowing for about 1200 ms, past the 700 ms
        ' timeout. The 2500 ms bound checks that steady foreign traffic does not keep extending
        ' the wait.
        Assert.Throws(Of CatTimeoutException)(Sub() Exchange(Function(c) c.Query("FA;"), Enumerable.Repeat("FB007000000;", 12).ToArray()))
        Assert.InRange(watch.ElapsedMilliseconds, 0, 2500)
    End Sub

    <Fact>
    Public Sub Commands_AreTrimmedAndGetOneSemicolon()
        ' "  FA " goes out as "FA;", so surrounding spaces are dropped and exactly one ';' is
        ' added.
        Assert.Equal("FA;=FA014074000", Exchange(Function(c) c.Query("  FA "), "FA014074000;"))
        ' Send expects no answer, so the lambda returns "" and only the command side is checked.
        Assert.StartsWith("FB007000000;=", Exchange(Function(c)
                                                        c.Send(" FB007000000")
                                                        Return ""
                                                    End Function))
        ' A command that is only blanks is refused before anything is sent.
        Assert.Throws(Of ArgumentException)(Sub() Exchange(Function(c) c.Query("  ")))
    End Sub

    <Fact>
    Public Sub Query_NeedsAnOpenPort()
        Using cat As New CatPort()
            ' The port was never opened.
            Assert.Throws(Of InvalidOperationException)(Sub() cat.Query("FA;"))
        End Using
    End Sub

    <Fact>
    Public Sub GetPortNames_SortsByNumber()
        ' Symlinks to /dev/null stand in for two USB serial devices, and both are removed before
        ' and after the check. Ordinal order would put "ttyUSB12" before "ttyUSB7" because '1'
        ' sorts before '7'. Numeric order puts 7 first.
        File.Delete("/dev/ttyUSB12") : File.Delete("/dev/ttyUSB7")
        Process.Start("ln", "-s /dev/null /dev/ttyUSB12").WaitForExit()
        Process.Start("ln", "-s /dev/null /dev/ttyUSB7").WaitForExit()
        Try
            Dim names = CatPort.GetPortNames().ToList()
            ' The range 0 to index(12) - 1 passes only if ttyUSB7 is listed and comes before
            ' ttyUSB12. A missing ttyUSB12 gives -1, which makes the range empty.
            Assert.InRange(names.IndexOf("/dev/ttyUSB7"), 0, names.IndexOf("/dev/ttyUSB12") - 1)
        Finally
            File.Delete("/dev/ttyUSB12") : File.Delete("/dev/ttyUSB7")
        End Try
    End Sub

End Class

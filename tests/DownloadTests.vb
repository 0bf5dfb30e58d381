' Runs the program through its entry point, as its users start it, against the PSD device's
' stand-in behind a pty (stubs/). Needs the stubs built and modemshim.so preloaded (README).
Public Class DownloadTests
    Private Shared ReadOnly FwLines() As String = {":0400000001020304F2", ":020010000506E3", ":00000001FF"}
    Private Shared ReadOnly PsLines() As String = {":0400000007080900DC", ":00000001FF"}

    ' Starts Main with the stand-in's pty (or an empty port name), waits for EXIT to be enabled,
    ' reads Label3, Label4 and Prog_Val, clicks EXIT and returns the texts once Main has ended.
    Private Shared Function RunProgram(ByVal withDevice As Boolean, ByVal fw() As String, ByVal outDir As String) As String()
        Dim port As String = ""
        Dim device As Process = Nothing
        Dim fwFile As String = IO.Path.Combine(outDir, "fw.txt")
        Dim psFile As String = IO.Path.Combine(outDir, "ps.txt")
        IO.File.WriteAllLines(fwFile, fw)
        IO.File.WriteAllLines(psFile, PsLines)
        If withDevice Then
            port = IO.Path.Combine(outDir, "pty")
            Dim standIn As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin/Debug/net48/PsdDevice.exe"))
            device = Process.Start("socat", "pty,link=" & port & ",raw,echo=0 EXEC:""mono " & standIn & " " & outDir & """")
            While Not IO.File.Exists(port)
                Threading.Thread.Sleep(100)
            End While
        End If
        Dim seen() As String = Nothing
        Dim program As New Threading.Thread(
            Sub()
                Dim timer As New Timer With {.Interval = 200}
                AddHandler timer.Tick,
                    Sub()
                        Dim window As Form = Application.OpenForms(0)
                        Dim exitButton As Button = CType(window.Controls("Button1"), Button)
                        If exitButton.Enabled Then
                            timer.Stop()
                            seen = {window.Controls("Label3").Text, window.Controls("Label4").Text, window.Controls("Prog_Val").Text}
                            exitButton.PerformClick()
                        End If
                    End Sub
                timer.Start()
                GetType(ConsoleApplication1.Download).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {port, fwFile, psFile}})
            End Sub)
        program.IsBackground = True
        program.Start()
        Dim ended As Boolean = program.Join(30000)
        If device IsNot Nothing Then device.Kill()
        Assert.True(ended, "EXIT did not end the program")
        Return seen
    End Function

    Private Shared Function NewDir() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    <Fact>
    Public Sub UpdateSendsBothPartsAndEndsSuccessful()
        Dim outDir As String = NewDir()
        Dim seen() As String = RunProgram(True, FwLines, outDir)
        Assert.Equal({"Firmware update successful.", "Firmwareaktualisierung erfolgreich.", "100%"}, seen)
        Assert.Equal(FwLines, IO.File.ReadAllLines(IO.Path.Combine(outDir, "fw.hex")))
        Assert.Equal(PsLines, IO.File.ReadAllLines(IO.Path.Combine(outDir, "ps.hex")))
    End Sub

    ' An empty port name is refused; a firmware file without its end record is never answered
    ' with "F", so ReadChar times out.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub FailureIsReportedAndExitEndsTheProgram(ByVal withDevice As Boolean)
        Dim seen() As String = RunProgram(withDevice, {FwLines(0), FwLines(1)}, NewDir())
        Assert.Equal({"Firmware Update failed!", "Firmwareaktualisierung fehlgeschlagen!"}, {seen(0), seen(1)})
    End Sub
End Class

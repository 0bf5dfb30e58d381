' Stand-in for the PSD device at the other end of the serial line, which can't be had here: it
' reads the line on standard input and answers on standard output (socat puts it behind a pty).
' As the application, "w0300 BE" makes it take the firmware part; as the bootloader, it answers
' "w0300 BE" with its banner and takes the second part after "P". A part runs up to and
' including the Intel HEX end-of-file record; it is saved to OUTDIR (fw.hex, ps.hex) and
' answered "F", and the device restarts as the other of the two. Other lines are ignored.
Module PsdDevice
    Sub Main(ByVal args() As String)
        Dim bootloader As Boolean = False
        Dim part As List(Of String) = Nothing
        Dim partFile As String = ""
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            line = line.TrimEnd(Chr(13))
            If part IsNot Nothing Then
                part.Add(line)
                If line.Length >= 9 AndAlso line.Substring(7, 2) = "01" Then
                    IO.File.WriteAllLines(IO.Path.Combine(args(0), partFile), part)
                    part = Nothing
                    bootloader = Not bootloader
                    Console.Write("F" & vbCrLf)
                End If
            ElseIf line = "w0300 BE" And Not bootloader Then
                part = New List(Of String)
                partFile = "fw.hex"
            ElseIf line = "w0300 BE" Then
                Console.Write("/* Bootloader (stand-in) */" & vbCrLf)
            ElseIf line = "P" And bootloader Then
                part = New List(Of String)
                partFile = "ps.hex"
            End If
            line = Console.ReadLine()
        End While
    End Sub
End Module

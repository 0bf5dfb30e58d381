Module Module1
    Public s_portname As String
    Public fw() As String
    Public ps() As String

    ''' <summary>
    ''' Arguments: the serial port name, the firmware file and the second file, sent after the
    ''' bootloader answers. Each file's lines start at index 1, where the transfer loops begin.
    ''' </summary>
    Sub Main(ByVal args() As String)
        s_portname = args(0)
        fw = (New String() {""}).Concat(IO.File.ReadAllLines(args(1))).ToArray()
        ps = (New String() {""}).Concat(IO.File.ReadAllLines(args(2))).ToArray()
        Application.Run(New Download With {.Opacity = 0})
    End Sub
End Module

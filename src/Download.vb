<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Download
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The components container is only disposed on an explicit Dispose, not from the
            ' finalizer path.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Download))
        Me.download_progress = New System.Windows.Forms.ProgressBar()
        Me.Prog_Val = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'download_progress
        '
        Me.download_progress.Location = New System.Drawing.Point(12, 210)
        Me.download_progress.Name = "download_progress"
        Me.download_progress.Size = New System.Drawing.Size(400, 23)
        Me.download_progress.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.download_progress.TabIndex = 11
        Me.download_progress.Tag = ""
        '
        'Prog_Val
        '
        Me.Prog_Val.Location = New System.Drawing.Point(12, 235)
        Me.Prog_Val.Name = "Prog_Val"
        Me.Prog_Val.Size = New System.Drawing.Size(400, 22)
        Me.Prog_Val.TabIndex = 16
        Me.Prog_Val.Text = "0%"
        Me.Prog_Val.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(151, 293)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(123, 23)
        Me.Button1.TabIndex = 17
        Me.Button1.Text = "EXIT"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(400, 54)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Firmware update in progress, please release buttons. Do not turn off or disconnec" & _
            "t your PSD before progress bar has reached 100%. The PSD may restart several time" & _
            "s during the firmware update."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(400, 54)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = resources.GetString("Label2.Text")
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 157)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(400, 23)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "UPDATE IN PROGRESS!"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 177)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(400, 23)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "AKTUALISIERUNG LAEUFT!"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Download
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(424, 334)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Prog_Val)
        Me.Controls.Add(Me.download_progress)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Download"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents download_progress As System.Windows.Forms.ProgressBar
    Friend WithEvents Prog_Val As System.Windows.Forms.Label
    ''' <summary>
    ''' The designer creates this button disabled and the form has no control box, so the form can
    ''' only be closed once this button is enabled on success or in IO_Error.
    ''' </summary>
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    ''' <summary>
    ''' The Shown handler, read_string and IO_Error all share this port, and IO_Error closes it.
    ''' </summary>
    Private _serialPort As IO.Ports.SerialPort
    ''' <summary>
    ''' Both send loops reuse this index, each restarting it at 1.
    ''' </summary>
    Private line_index As Integer
    Private reply As String

    Private Sub Download_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim i As Integer

        i = 1

        ' The loop runs 20 times (i goes 1, 6, … 101), adding 1.0 to Opacity in total.
        Do
            Me.Opacity = Me.Opacity + 0.05F
            Me.Refresh()
            Threading.Thread.Sleep(5)
            i = i + 5

        Loop Until i > 100

        download_progress.Value = 0


        _serialPort = New IO.Ports.SerialPort()
        Try
            ' Setting an invalid port name throws, which is reported through IO_Error before the
            ' port is opened.
            _serialPort.PortName = s_portname
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        _serialPort.BaudRate = 19200
        _serialPort.DataBits = 8
        _serialPort.Parity = IO.Ports.Parity.None
        _serialPort.StopBits = IO.Ports.StopBits.One
        _serialPort.Handshake = IO.Ports.Handshake.XOnXOff
        ' With these timeouts, a second of silence makes ReadChar throw, so every wait for a reply
        ' ends in IO_Error rather than hanging.
        _serialPort.ReadTimeout = 1000
        _serialPort.WriteTimeout = 1000

        Try
            _serialPort.Open()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try

        Try
            ' WriteLine also appends the port's NewLine, so the command goes out as CR followed by
            ' that terminator.
            _serialPort.WriteLine("w0300 BE" & vbCr)
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        System.Threading.Thread.Sleep(2000)


        line_index = 1

        ' Index 0 is skipped, and the last entry sent is fw.Length - 1.
        While line_index <> fw.Length
            Try
                _serialPort.WriteLine(fw(line_index))
            Catch ex As Exception
                IO_Error()
                Exit Sub
            End Try

            System.Threading.Thread.Sleep(5)

            ' Both parts share one scale. With 300 fw and 100 ps entries, line_index = 150 gives
            ' Int(150 / 400 * 100) = 37. That value stays below 100, as ProgressBar.Value requires.
            download_progress.Value = Int((line_index / (fw.Length + ps.Length)) * 100)
            ' Str puts a leading space before non-negative numbers, and Mid from position 2 drops
            ' it, so Str(37) = " 37" becomes "37%".
            Prog_Val.Text = Mid(Str(Int((line_index / (fw.Length + ps.Length)) * 100)), 2, Len(Str(Int((line_index / (fw.Length + ps.Length)) * 100)))) & "%"
            Prog_Val.Refresh()

            line_index += 1
        End While
        Try
            ' Characters are discarded until an "F" arrives, then the next two are read and
            ' ignored.
            Do
            Loop Until Chr(_serialPort.ReadChar()) = "F"
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try

        Try
            _serialPort.ReadChar()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        Try
            _serialPort.ReadChar()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try

        Try
            ' The port is closed, the code waits 3 seconds, and then it reopens with the settings
            ' set above.
            _serialPort.Close()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        Threading.Thread.Sleep(3000)

        Try
            _serialPort.Open()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try

        Try
            _serialPort.WriteLine("w0300 BE" & vbCr)
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try

        reply = ""
        While reply <> "/* Bootloader"
            reply = Mid(read_string(), 1, 13)
            If reply = "-1" Then
                IO_Error()
                Exit Sub
            End If
        End While

        Try
            _serialPort.WriteLine("P")
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        line_index = 1
        While line_index <> ps.Length
            Try
                _serialPort.WriteLine(ps(line_index))
            Catch ex As Exception
                IO_Error()
                Exit Sub
            End Try

            System.Threading.Thread.Sleep(5)

            ' The fw count is added so this phase continues the same bar. With 300 fw and 100 ps
            ' entries, line_index = 50 gives Int(350 / 400 * 100) = 87.
            download_progress.Value = Int(((fw.Length + line_index) / (fw.Length + ps.Length)) * 100)
            Prog_Val.Text = Mid(Str(Int(((fw.Length + line_index) / (fw.Length + ps.Length)) * 100)), 2, Len(Str(Int(((fw.Length + line_index) / (fw.Length + ps.Length)) * 100)))) & "%"
            Prog_Val.Refresh()

            line_index += 1
        End While

        Try
            Do
            Loop Until Chr(_serialPort.ReadChar()) = "F"
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try

        Try
            _serialPort.ReadChar()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        Try
            _serialPort.ReadChar()
        Catch ex As Exception
            IO_Error()
            Exit Sub
        End Try
        ' Neither loop reaches 100, so the final value is set here.
        download_progress.Value = 100
        download_progress.ForeColor = System.Drawing.Color.Green
        Prog_Val.Text = "100%"
        Button1.Enabled = True
        Label1.Text = "PSD can be disconnected from Computer."
        Label2.Text = "Der PSD kann vom Computer getrennt werden."
        Label3.Text = "Firmware update successful."
        Label4.Text = "Firmwareaktualisierung erfolgreich."

        Try
            _serialPort.Close()
        Catch ex As Exception
            ' A failure to close still replaces the success texts with the failure texts.
            IO_Error()
        End Try

    End Sub

    ''' <summary>
    ''' Reads characters until a CR is directly followed by an LF, keeping every character except CR
    ''' and LF. For example, "ab" CR LF returns "ab". A CR followed by anything other than LF does
    ''' not end the line. Any read error, including a timeout, returns "-1".
    ''' </summary>
    Private Function read_string() As String
        Dim strRead As String = ""
        Dim byteChar As Integer
        Dim checknewline As Integer
        checknewline = 0
        While Not (byteChar = 10 And checknewline = 1)
            Try
                byteChar = _serialPort.ReadChar()
            Catch ex As Exception
                Return "-1"
            End Try
            If checknewline = 1 And Not (byteChar = 10) Then
                checknewline = 0
            End If
            If byteChar = 13 Then
                checknewline = 1
            End If
            If byteChar <> 13 And byteChar <> 10 Then
                strRead = strRead & Chr(byteChar)
            End If

        End While

        Return strRead
    End Function
    ''' <summary>
    ''' Shows the failure texts, enables the exit button, and closes the port, ignoring any error
    ''' from Close. Callers must return right after calling this.
    ''' </summary>
    Private Sub IO_Error()
        download_progress.ForeColor = System.Drawing.Color.Red
        Label3.Text = "Firmware Update failed!"
        Label4.Text = "Firmwareaktualisierung fehlgeschlagen!"
        Label1.Text = ""
        Label2.Text = ""
        Try
            _serialPort.Close()
        Catch ex As Exception
        End Try
        Button1.Enabled = True
        Threading.Thread.Sleep(500)
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

End Class

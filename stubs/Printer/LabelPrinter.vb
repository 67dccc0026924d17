' Stand-in for the Raltefen 426/438 label printer on its serial line. The port is a pseudo-terminal
' pair made by socat: the service object opens the link named like the port (COM3, in the working
' directory), and this printer the link beside it (COM3.printer). It answers the commands of the
' printer's protocol from its own state, keeps each script it printed, and answers RESTARTED once a
' firmware file has been sent.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class LabelPrinter
    Private Const DotsPerMillimetre As Integer = 8
    Private Const PrintableDots As Integer = 832
    Private Shared ReadOnly Fonts As String() = {"@normal_12", "@bold_12", "@normal_24", "@bold_24"}
    Private Shared ReadOnly IdleTime As TimeSpan = TimeSpan.FromMilliseconds(300)

    Public ReadOnly Property PortName As String
    Public Property SerialNumber As String = "43800117"
    ''' <summary>The printer's status text is READY while this is empty, and this text otherwise.</summary>
    Public Property Faults As String = ""
    ''' <summary>The unit the printer reports: millimetres when set, inches otherwise.</summary>
    Public Property Millimetres As Boolean
    ''' <summary>Every script the printer printed, from ^A) to ^Z).</summary>
    Public ReadOnly Property Printed As New List(Of String)
    ''' <summary>Every command line it received outside a script.</summary>
    Public ReadOnly Property Received As New List(Of String)
    ''' <summary>Stored graphics by name: their comment and their bytes.</summary>
    Public ReadOnly Property Graphics As New Dictionary(Of String, KeyValuePair(Of String, Byte()))
    Public Event ScriptPrinted As EventHandler(Of String)

    Private ReadOnly startTime As DateTime = DateTime.Now
    Private ReadOnly input As New List(Of Byte)
    Private lastInput As DateTime
    Private socat As Process
    Private port As FileStream
    Private script As StringBuilder
    Private graphicName As String
    Private graphicComment As String
    Private graphicData As List(Of Byte)
    Private graphicLength As Integer
    Private firmwareReceived As Boolean
    Private running As Boolean

    Public Sub New(portName As String)
        Me.PortName = portName
    End Sub

    ''' <summary>
    ''' Makes the port and starts answering on it.
    ''' </summary>
    Public Sub Start()
        ' Links left behind by a printer that was killed would be taken for the new ones.
        File.Delete(PortName)
        File.Delete(PortName & ".printer")
        socat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={0}.printer", PortName)) With {.UseShellExecute = False})
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not (File.Exists(PortName) AndAlso File.Exists(PortName & ".printer"))
            If DateTime.Now > deadline Then Throw New IOException("socat made no port " & PortName)
            Thread.Sleep(20)
        End While
        port = New FileStream(PortName & ".printer", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        running = True
        Dim reader As New Thread(AddressOf ReadPort) With {.IsBackground = True}
        reader.Start()
        Dim idleWatcher As New Thread(AddressOf WatchIdle) With {.IsBackground = True}
        idleWatcher.Start()
    End Sub

    Public Sub [Stop]()
        running = False
        If Not socat.HasExited Then socat.Kill()
        socat.WaitForExit()
        port.Dispose()
        File.Delete(PortName)
        File.Delete(PortName & ".printer")
    End Sub

    Private Sub ReadPort()
        Dim chunk(4095) As Byte
        Try
            While running
                Dim count As Integer = port.Read(chunk, 0, chunk.Length)
                If count <= 0 Then Exit While
                SyncLock input
                    input.AddRange(chunk.Take(count))
                    lastInput = DateTime.Now
                    ProcessInput(False)
                End SyncLock
            End While
        Catch ex As IOException
            ' The port went away with Stop.
        End Try
    End Sub

    ''' <summary>
    ''' Once the line has been silent for a while, what is left over is taken as a whole line, and
    ''' a firmware file that has stopped arriving is answered.
    ''' </summary>
    Private Sub WatchIdle()
        While running
            Thread.Sleep(50)
            SyncLock input
                If (input.Count > 0 OrElse firmwareReceived) AndAlso DateTime.Now - lastInput > IdleTime Then ProcessInput(True)
            End SyncLock
        End While
    End Sub

    Private Sub ProcessInput(idle As Boolean)
        While True
            If graphicData IsNot Nothing Then
                Dim count As Integer = Math.Min(graphicLength - graphicData.Count, input.Count)
                graphicData.AddRange(input.Take(count))
                input.RemoveRange(0, count)
                If graphicData.Count < graphicLength Then Exit While
                SyncLock Graphics
                    Graphics(graphicName) = New KeyValuePair(Of String, Byte())(graphicComment, graphicData.ToArray())
                End SyncLock
                graphicData = Nothing
                Continue While
            End If

            Dim lineEnd As Integer = input.IndexOf(10)
            If lineEnd < 0 Then
                If Not idle OrElse input.Count = 0 Then Exit While
                lineEnd = input.Count - 1
            End If
            Dim line As String = Encoding.ASCII.GetString(input.Take(lineEnd + 1).ToArray())
            input.RemoveRange(0, lineEnd + 1)
            Dim text As String = line.Trim()

            If script IsNot Nothing Then
                script.Append(line)
                If text.StartsWith("^Z)") Then PrintScript()
            ElseIf text.StartsWith("^A)") Then
                script = New StringBuilder(line)
            ElseIf text.StartsWith("^") Then
                SyncLock Received
                    Received.Add(text)
                End SyncLock
                Answer(text)
            ElseIf text.Length > 0 Then
                firmwareReceived = True
            End If
        End While
        If idle AndAlso firmwareReceived Then
            firmwareReceived = False
            Reply("RESTARTED")
        End If
    End Sub

    Private Sub PrintScript()
        Dim text As String = script.ToString()
        script = Nothing
        SyncLock Printed
            Printed.Add(text)
        End SyncLock
        RaiseEvent ScriptPrinted(Me, text)
    End Sub

    Private Sub Answer(command As String)
        If command.StartsWith("^D647)") Then
            Reply(PrintableDots & "," & DotsPerMillimetre)
        ElseIf command.StartsWith("^D564") Then
            Reply(If(Millimetres, "2", "1"))
        ElseIf command.StartsWith("^D341)") Then
            Dim files As New StringBuilder()
            For Each font As String In Fonts
                files.Append(font & "<4096,,bitmapped font>")
            Next
            SyncLock Graphics
                For Each graphic As KeyValuePair(Of String, KeyValuePair(Of String, Byte())) In Graphics
                    files.Append(graphic.Key & "<" & graphic.Value.Value.Length & "," & graphic.Value.Key & ",graphic>")
                Next
            End SyncLock
            Reply(files.ToString())
        ElseIf command.StartsWith("^D324)") Then
            Reply("Model number 438" & vbLf &
                  "Serial number " & SerialNumber & vbLf &
                  "Revision 2.10" & vbLf &
                  "Power on time " & CInt((DateTime.Now - startTime).TotalMinutes))
        ElseIf command = "^E" OrElse command.StartsWith("^D960)2") Then
            Reply(If(Faults = "", "READY", Faults))
        ElseIf command.StartsWith("^D340)") Then
            Dim fields As String() = command.Substring(6).Split(","c)
            graphicName = fields(0)
            graphicLength = Integer.Parse(fields(1))
            graphicComment = If(fields.Length > 2, fields(2), "")
            graphicData = New List(Of Byte)
        ElseIf command.StartsWith("^D342)") Then
            SyncLock Graphics
                Graphics.Remove(command.Substring(6))
            End SyncLock
        End If
    End Sub

    Private Sub Reply(text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text & vbLf)
        port.Write(bytes, 0, bytes.Length)
        port.Flush()
    End Sub

    ''' <summary>
    ''' Runs the printer on the port named by the first argument. Each line typed sets the faults it
    ''' reports (an empty line clears them); each script it prints is written out.
    ''' </summary>
    Public Shared Sub Main(args As String())
        Dim printer As New LabelPrinter(args(0))
        AddHandler printer.ScriptPrinted, Sub(sender, text) Console.WriteLine("printed:" & vbCrLf & text)
        printer.Start()
        Console.WriteLine("Printer ready on " & args(0) & "; type a fault such as STOCK OUT, or an empty line for READY.")
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            printer.Faults = line.Trim()
            Console.WriteLine("status: " & If(printer.Faults = "", "READY", printer.Faults))
            line = Console.ReadLine()
        End While
        ' Without a console to read, it runs until it is stopped.
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class

' Appends diagnostic text or raw bytes to an "OPOS log" file under a given folder, with
' communication and other messages switched on and off separately. The two switches live in fields
' and can be persisted to an "OPOS Logger Enabled" file in the same folder, in a label:value form
' that readLoggingEnabledFile parses back. Every write takes a named mutex, opens the log for
' appending, writes and closes it again, so no file handle stays open between calls.
Imports System.IO
Imports System.Threading

Public Class LogWriter
    Private writer As StreamWriter
    Private path As String
    Private logFilePath As String
    ''' <summary>
    ''' Set by either property setter or by a read. Once it is true, the getters stop consulting the
    ''' enabled file.
    ''' </summary>
    Private haveReadFile As Boolean = False


    ''' <summary>
    ''' Labels written to and searched for in the enabled file. The value follows the colon
    ''' directly, as in "logging communication:True".
    ''' </summary>
    Private Const communicationString As String = "logging communication:"
    Private Const otherString As String = "logging other:"
    Private loggingEnabledFilePath As String
    Private loggingCommunicationVal As Boolean
    Private loggingOtherVal As Boolean

    Public Property loggingCommunication() As Boolean
        Get
            ' On the first get, the enabled file is read unless a setter already ran.
            If Not haveReadFile Then
                readLoggingEnabledFile()
            End If
            Return loggingCommunicationVal
        End Get
        Set(ByVal value As Boolean)
            haveReadFile = True
            loggingCommunicationVal = value
        End Set
    End Property

    Public Property loggingOther() As Boolean
        Get
            If Not haveReadFile Then
                readLoggingEnabledFile()
            End If
            Return loggingOtherVal
        End Get
        Set(ByVal value As Boolean)
            haveReadFile = True
            loggingOtherVal = value
        End Set
    End Property

    ''' <summary>
    ''' A named mutex is a system-wide object, so every LogWriter using this name in any process on
    ''' the machine waits on the same lock, not only threads sharing this instance.
    ''' </summary>
    Dim writerMutex As New Mutex(False, "writerMutex")

    Public Sub New(ByVal path As String, ByVal logCommunication As Boolean, ByVal logOther As Boolean)
        Me.path = path
        ' Assigning through the properties sets haveReadFile, so these arguments decide the flags
        ' rather than the enabled file. Nothing in this class resets haveReadFile.
        Me.loggingCommunication = logCommunication
        Me.loggingOther = logOther

        Me.logFilePath = path & "\OPOS log"
        Me.loggingEnabledFilePath = path & "\OPOS Logger Enabled"
        writer = Nothing

    End Sub

    ''' <summary>
    ''' The log is closed before the mutex is released, so the text is in the file when the next
    ''' writer opens it. If opening fails, the Finally still releases the mutex and the exception
    ''' reaches the caller.
    ''' </summary>
    Public Sub WriteCommunication(ByVal value As String)
        If Not Me.loggingCommunication Then
            Return
        End If

        writerMutex.WaitOne()
        Try
            writer = File.AppendText(Me.logFilePath)
            writer.Write(value)
        Finally
            If writer IsNot Nothing Then writer.Close()

            Me.writer = Nothing

            writerMutex.ReleaseMutex()
        End Try
    End Sub

    Public Sub WriteCommunication(ByVal bytes As Byte())
        If Not Me.loggingCommunication Then
            Return
        End If

        writerMutex.WaitOne()
        Try
            writer = File.AppendText(Me.logFilePath)
            ' Raw bytes go straight to the underlying stream and bypass the writer's text
            ' encoding. The new writer has buffered nothing, so order is kept.
            writer.BaseStream.Write(bytes, 0, bytes.Length)
        Finally
            If writer IsNot Nothing Then writer.Close()

            Me.writer = Nothing

            writerMutex.ReleaseMutex()
        End Try
    End Sub


    Public Sub WriteOther(ByVal value As String)
        If Not Me.loggingOther Then
            Return
        End If

        writerMutex.WaitOne()
        Try
            writer = File.AppendText(Me.logFilePath)
            writer.Write(value)
        Finally
            If writer IsNot Nothing Then writer.Close()

            Me.writer = Nothing

            writerMutex.ReleaseMutex()
        End Try
    End Sub

    Public Sub WriteOther(ByVal bytes As Byte())
        If Not Me.loggingOther Then
            Return
        End If

        writerMutex.WaitOne()
        Try
            writer = File.AppendText(Me.logFilePath)
            writer.BaseStream.Write(bytes, 0, bytes.Length)
        Finally
            If writer IsNot Nothing Then writer.Close()

            Me.writer = Nothing

            writerMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Mode 1 turns both switches off, 2 keeps communication only, 3 keeps other only and 4 turns
    ''' both on. Each of these persists to the enabled file; any other value changes nothing.
    ''' </summary>
    Public Sub setLoggingMode(ByVal mode As Integer)
        If mode = 1 Then
            pauseLogging()
        ElseIf mode = 2 Then
            loggingCommunication = True
            loggingOther = False
            writeLoggingEnabledFile()
        ElseIf mode = 3 Then
            loggingCommunication = False
            loggingOther = True
            writeLoggingEnabledFile()
        ElseIf mode = 4 Then
            resumeLogging()
        End If
    End Sub
    Public Sub pauseLogging()
        loggingCommunication = False
        loggingOther = False
        writeLoggingEnabledFile()
    End Sub
    Public Sub resumeLogging()
        loggingCommunication = True
        loggingOther = True
        writeLoggingEnabledFile()
    End Sub
    Public Function isLoggingAtAll() As Boolean
        If Not loggingCommunication AndAlso Not loggingOther Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' A missing file is created with both switches off. Otherwise a switch is on when the first
    ''' character after its label is 1, t or T, so "True" written by writeLoggingEnabledFile reads
    ''' back as on, and a missing label means off. Read errors are swallowed and, because
    ''' haveReadFile is already set, the read is not retried.
    ''' </summary>
    Private Sub readLoggingEnabledFile()
        Try
            haveReadFile = True
            If Not File.Exists(loggingEnabledFilePath) Then
                Me.loggingCommunicationVal = False
                Me.loggingOtherVal = False
                writeLoggingEnabledFile()
                Return
            End If

            Dim contentsOfFile As String = File.ReadAllText(loggingEnabledFilePath)
            If contentsOfFile.Contains(communicationString) Then
                Dim temp As String = contentsOfFile.Substring(contentsOfFile.IndexOf(communicationString) + communicationString.Length)
                If temp.Length > 0 AndAlso
                    (temp.Substring(0, 1) = "1" OrElse
                    temp.Substring(0, 1) = "t" OrElse
                    temp.Substring(0, 1) = "T") Then
                    Me.loggingCommunicationVal = True
                Else
                    Me.loggingCommunicationVal = False
                End If
            Else
                Me.loggingCommunicationVal = False
            End If

            If contentsOfFile.Contains(otherString) Then
                Dim temp As String = contentsOfFile.Substring(contentsOfFile.IndexOf(otherString) + otherString.Length)
                If temp.Length > 0 AndAlso
                    (temp.Substring(0, 1) = "1" OrElse
                    temp.Substring(0, 1) = "t" OrElse
                    temp.Substring(0, 1) = "T") Then
                    Me.loggingOtherVal = True
                Else
                    Me.loggingOtherVal = False
                End If
            Else
                Me.loggingOtherVal = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the file with both labels and their Boolean.ToString values. Unlike the reader,
    ''' this method lets errors reach the caller.
    ''' </summary>
    Public Sub writeLoggingEnabledFile()
        File.WriteAllText(loggingEnabledFilePath, communicationString & loggingCommunication.ToString() & Environment.NewLine & otherString & loggingOther.ToString())
    End Sub

End Class

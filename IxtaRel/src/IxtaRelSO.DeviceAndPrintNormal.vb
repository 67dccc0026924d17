' Implements the receipt-printer service object's DirectIO commands, its open/claim/close
' lifecycle and PrintNormal text layout. DirectIO command 0 is the path to the serial port: under
' dioMutex it writes a string or byte payload, optionally collects the reply, updates the power
' state and passes the reply to ParsePrinterResponse. Open and Claim both query the printer
' through that path. Other DirectIO commands edit the accumulated script or the logging mode.
' PrintNormal turns plain text into script text entries placed by page mode or transaction mode
' and grows the transaction page. Synchronous prints are serialised on asyncModeMutex, and
' asynchronous ones are tracked by output IDs.
Imports System.Drawing.Printing
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports Microsoft.Win32
Imports System.Drawing
Imports System.IO.Ports
Imports System.IO
Imports System.Threading


Partial Public Class IxtaRelSO
    Inherits PosPrinterBase

#Region "Added PosPrinterBase Required Methods and Property Setters"

    ''' <summary>
    ''' Commands 0 to 5 each return from their own branch; any other command falls through to the
    ''' firmware-update check at the end. For command 0, data picks the read mode: 0 reads until a
    ''' one-second quiet gap, 2 expects Output prefixed with "N:" and waits for N line feeds, and
    ''' any other value only writes.
    ''' </summary>
    Public Overloads Overrides Function DirectIO(ByVal command As Integer, ByVal data As Integer, ByVal Output As Object) As DirectIOData
        If command = 0 Then

            ' Output passes through unchanged unless data is 2, in which case the "N:" prefix is
            ' stripped and N becomes outputLength; -1 means no line-feed target.
            Dim outputObject As Object = Output
            Dim outputLength As Integer = -1
            If data = 2 Then
                Dim search As Char = ":"
                If Output.GetType Is GetType(String) Then
                    ' For example "10:^E" gives the payload "^E" and an outputLength of 10. A
                    ' string with no colon makes Substring(0, -1) throw before the mutex is taken.
                    outputObject = Output.ToString.Substring(Output.ToString.IndexOf(search) + 1)
                    outputLength = Integer.Parse(Output.ToString.Substring(0, Output.ToString.IndexOf(search)))
                ElseIf Output.GetType Is GetType(Byte()) Then


                    Dim inByteArray() As Byte = Output
                    Dim searchIndex As Integer = -1
                    Dim searchString As String = ""
                    ' Bytes before the first ':' are gathered as characters into the count text.
                    ' For example the bytes of "3:ABC" give searchIndex 1 and searchString "3".
                    For i As Integer = 0 To inByteArray.Length - 1
                        If Convert.ToChar(inByteArray(i)) = search Then
                            searchIndex = i
                            Exit For
                        Else
                            searchString &= Convert.ToChar(inByteArray(i))
                        End If
                    Next
                    ' VB declares the upper bound, so the array holds Length - searchIndex - 1
                    ' bytes, which is everything after the colon. For "3:ABC" the upper bound is 5
                    ' - 1 - 2 = 2, which gives three bytes, "ABC".
                    Dim adjustedByteArray(inByteArray.Length - searchIndex - 2) As Byte

                    Array.Copy(inByteArray, searchIndex + 1, adjustedByteArray, 0, adjustedByteArray.Length)

                    outputObject = adjustedByteArray
                    outputLength = Integer.Parse(searchString)
                End If
            End If

            Try
                ' Any exception from the wait is swallowed and the write still goes ahead.
                dioMutex.WaitOne()
            Catch e As Exception

            End Try

            Dim isFile As Boolean = False
            'Output any read data.
            Dim readData As String = ""
            Try

                ' A string payload gets CRLF appended before it is logged and written. A byte
                ' payload is written as-is and flagged as a file. Any other type writes nothing,
                ' but the read modes below still run.
                If outputObject.GetType Is GetType(String) Then
                    Dim drawString As String = outputObject.ToString & vbCrLf
                    writer.WriteCommunication(getTimeNowString() & ": DirectIO command " & command.ToString & ": " & drawString & Environment.NewLine)
                    sPort.Write(drawString)

                ElseIf outputObject.GetType Is GetType(Byte()) Then
                    Dim drawBytes As Byte() = outputObject
                    writer.WriteCommunication(getTimeNowString() & ": DirectIO command " & command.ToString & ": file of length " & drawBytes.Length.ToString & " bytes:")
                    writer.WriteCommunication(drawBytes)
                    writer.WriteCommunication(Environment.NewLine)
                    sPort.Write(drawBytes, 0, drawBytes.Length)
                    isFile = True
                End If

                If data = 0 Then
                    Dim keepGoing As Boolean = True
                    Dim chunk As String = ""

                    ' The loop sleeps one second before each read and stops at the first empty
                    ' read. The call therefore always takes at least one second, and each
                    ' non-empty chunk adds another second.
                    While keepGoing
                        Thread.Sleep(1000)
                        chunk = sPort.ReadExisting
                        If chunk.Length > 0 Then
                            writer.WriteCommunication(getTimeNowString() & ": DirectIO command " & command.ToString & " response chunk: " & chunk & Environment.NewLine)
                        End If
                        readData &= chunk
                        If chunk.Length < 1 Then

                            keepGoing = False
                        End If
                    End While

                    ' The power state is Online if any reply arrived and OffOffline if none did.
                    If readData.Length > 0 Then
                        powerStateVal = PowerState.Online
                    Else
                        powerStateVal = PowerState.OffOffline
                    End If

                ElseIf data = 2 AndAlso outputLength > -1 Then

                    Dim newLineCount As Integer = 0
                    Dim effectiveTimeout As Integer = 1000

                    ' The timer restarts whenever a chunk arrives, so the loop ends only after
                    ' 1000 ms with no new data or once outputLength line feeds have been counted.
                    ' It polls without sleeping.
                    Dim timeoutTime As Long = Environment.TickCount
                    Dim chunk As String = ""
                    While True

                        If (Environment.TickCount - timeoutTime) >= effectiveTimeout Then
                            Exit While
                        End If
                        chunk = sPort.ReadExisting
                        If chunk.Length > 0 Then
                            writer.WriteCommunication(getTimeNowString() & ": DirectIO command " & command.ToString & " response chunk: " & chunk & Environment.NewLine)
                        End If


                        For i As Integer = 0 To chunk.Length - 1
                            If chunk(i) = ControlChars.Lf Then
                                newLineCount += 1
                            End If
                        Next
                        readData &= chunk
                        ' With an outputLength of 0 this is true after the first read. The power
                        ' state is then left unchanged, because both checks below need
                        ' outputLength > 0.
                        If newLineCount >= outputLength Then
                            Exit While
                        End If
                        If chunk.Length > 0 Then
                            timeoutTime = Environment.TickCount
                        End If
                    End While
                    If readData.Length > 0 AndAlso outputLength > 0 Then
                        powerStateVal = PowerState.Online
                    ElseIf outputLength > 0 Then
                        powerStateVal = PowerState.OffOffline
                    End If

                End If
            Finally
                ' The release sits in Finally, so a failed port write or read does not leave the
                ' mutex held for later callers.
                dioMutex.ReleaseMutex()
            End Try

            ' After a byte payload is sent, command 1 refreshes the file lists; this runs after
            ' the mutex has been released.
            If isFile Then

                DirectIO(1, 0, Nothing)
            End If

            ' Only the two read modes parse and return the reply. When nothing arrived,
            ' ParsePrinterResponse receives an empty string.
            If data = 0 OrElse data = 2 Then
                ParsePrinterResponse(readData)
                Return New DirectIOData(data, readData)
            End If
            Return New DirectIOData(data, "Printer Response Not Requested")

        ElseIf command = 1 Then

            'Upload Files
            writer.WriteOther(getTimeNowString() & ": DirectIO command 1" & Environment.NewLine)
            ' Command 1 returns whatever updateFilesLists produces.
            Return updateFilesLists()

        ElseIf command = 2 Then

            'Requests Script
            writer.WriteOther(getTimeNowString() & ": DirectIO command 2" & Environment.NewLine)
            Return New DirectIOData(0, script.GetFullScript)

        ElseIf command = 3 Then

            'Addes the specified commands to the script.
            writer.WriteOther(getTimeNowString() & ": DirectIO command 3: " & Output.ToString & Environment.NewLine)
            Dim commands() As String
            ' Splitting on '^' drops the caret, so each piece gets it back below, and pieces
            ' without ')' are ignored. For example "^F1)a^D200)50,30" yields "", "F1)a" and
            ' "D200)50,30", and only the last two are kept.
            commands = Output.ToString.Split("^"c)

            For Each s As String In commands
                If s.Contains(")") Then
                    s = "^" & s
                    If s.StartsWith("^F") Or s.StartsWith("^T") Then
                        script.AddFN(s)
                    ElseIf s.StartsWith("^D") Then

                        If s.StartsWith("^D200") Then
                            Try
                                ' After the trim and the prefix removal, "^D200)50,30" gives vals
                                ' {"50","30"}. The first two values become pageSizeX and pageSizeY
                                ' in dots using lds2Units. The whole command is then stored in the
                                ' registry under the device path and serial number.
                                Dim vals() As String = s.Trim.Replace("^D200)", "").Split(","c)
                                pageSizeX = LDS2POSUnitConverter.ToDotsFrom(Single.Parse(vals(0)), lds2Units)
                                pageSizeY = LDS2POSUnitConverter.ToDotsFrom(Single.Parse(vals(1)), lds2Units)
                                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\TelviVel\" & DevicePath & "\" & serialNum, "D200", s)
                                ' A parse failure or a missing second value skips the rest of this
                                ' block silently, but the entry is still added to the script
                                ' below.
                                setConfigurationPropertiesFromD200ParamsArray(vals)
                            Catch e As Exception

                            End Try
                        End If
                        ' Every D entry reaches AddDN, including a D200 entry whose parameters
                        ' failed to parse.
                        script.AddDN(s, Me)
                    End If
                End If
            Next
            ' The reply to command 3 is the whole script after the additions.
            Return New DirectIOData(0, script.GetFullScript)

        ElseIf command = 4 Then

            'Removes the specified commands in the script.
            writer.WriteOther(getTimeNowString() & ": DirectIO command 4: " & Output.ToString & Environment.NewLine)
            Dim commands() As String
            ' Command 4 picks out entries the same way as command 3, but passes them to the
            ' matching remove methods.
            commands = Output.ToString.Split("^"c)
            For Each s As String In commands
                If s.Contains(")") Then
                    s = "^" & s
                    If s.StartsWith("^F") Or s.StartsWith("^T") Then
                        script.removeFN(s)
                    ElseIf s.StartsWith("^D") Then
                        script.RemoveDN(s)
                    End If

                End If
            Next
            Return New DirectIOData(0, script.GetFullScript)

        ElseIf command = 5 Then

            ' If Output is not a boxed Integer, nothing changes and -1 is returned. A negative
            ' value is also returned unchanged without any effect.
            Dim val As Integer = -1
            If TypeOf (Output) Is Integer Then

                val = DirectCast(Output, Integer)

                If val = 0 Then
                    If writer.isLoggingAtAll Then
                        ' When logging is turned off, the message is written before the pause;
                        ' when it is turned back on, the message is written after the resume.
                        ' Either way the message is recorded.
                        writer.WriteOther(getTimeNowString() & ": DirectIO command 5: Turning Off All Logging" & Environment.NewLine)
                        writer.pauseLogging()
                    Else
                        writer.resumeLogging()
                        writer.WriteOther(getTimeNowString() & ": DirectIO command 5: Turning On All Logging" & Environment.NewLine)
                    End If
                ElseIf val > 0 Then
                    writer.WriteOther(getTimeNowString() & ": DirectIO command 5 setting to mode: " & val.ToString & Environment.NewLine)
                    ' A positive value is passed to setLoggingMode, with a log line written before
                    ' and after the change.
                    writer.setLoggingMode(val)
                    writer.WriteOther(getTimeNowString() & ": DirectIO command 5 set to mode: " & val.ToString & Environment.NewLine)
                End If
            End If

            Return New DirectIOData(0, val)

        End If
        ' During a firmware update an unknown command raises DirectIO event 10 and polls every
        ' five seconds until the flag clears. It then throws Illegal rather than returning.
        If firmwareUpdateInProgress Then
            writer.WriteOther(getTimeNowString() & ": DirectIO command " & command.ToString & ": Called During Firmware Update, Thread Will Hang Until Complete" & Environment.NewLine)
            QueueEvent(New DirectIOEventArgs(10, 0, "Firmware Update in Progress,  This Thread Will Hang Until it's Complete or Until Timeout, " & secondsUntilTimeout.ToString & " Seconds Until Timeout"))
            While firmwareUpdateInProgress
                Thread.Sleep(5000)
            End While
            Throw New PosControlException("DirectIO Called During Firmware Update", ErrorCode.Illegal)
        End If
        Return New DirectIOData(0, "No Valid Command Entered")

    End Function

    Public Overloads Overrides Sub Claim(ByVal timeout As Integer)

        ' The "^E" query waits for up to 10 line feeds or a one-second silence. If State is Error
        ' afterwards, claimStatusException is thrown and the base Claim is never reached.
        DirectIO(0, 2, "10:^E")
        If State = ControlState.Error Then
            Throw claimStatusException
        Else

            MyBase.Claim(timeout)
        End If

    End Sub

    ''' <summary>
    ''' The order matters. The base Open runs first, the port named by DevicePath is opened before
    ''' any DirectIO query, and the event thread starts only after the DPI reply and the D200 setup
    ''' have succeeded.
    ''' </summary>
    Public Overloads Overrides Sub Open()
        writer.WriteOther(getTimeNowString() & ": Open" & Environment.NewLine)
        currentlyOpen = True
        MyBase.Open()

        sPort.PortName = DevicePath
        writer.WriteCommunication(getTimeNowString() & ": Open: sPort.Open()" & Environment.NewLine)
        sPort.Open()

        powerStateVal = PowerState.Online
        PowerNotify = PowerNotification.Disabled
        Properties.CapRecPresent = True
        Properties.PageModeArea = New Point(2, 2)

        ' Each Open resets the mode flags, so the device starts in plain line mode with no
        ' transaction, page mode or temporary line state.
        inLineTransactionTimeout = usualInLineTransactionTimeout

        inLineMode = True
        inLineAndTransaction = False
        inTransactionMode = False
        inPageMode = False
        inLineTemp = False
        updateStatisticsValues()

        ' The file lists are loaded from the registry when entries exist there; otherwise they are
        ' rebuilt through updateFilesLists.
        If doesFilesRegistryExist() Then

            writer.WriteOther(getTimeNowString() & ": Open Registry Files Exist" & Environment.NewLine)
            updateFilesFromRegistry()

        Else
            writer.WriteOther(getTimeNowString() & ": Open Registry Files Do Not Exist" & Environment.NewLine)
            updateFilesLists()
        End If

        Dim result As DirectIOData

        ' The reply is expected as "dots,dpi"; the query is sent up to three times, and Open
        ' closes again and throws if no reply parses.
        Dim dpiCommand As String = "1:^D647)" & Environment.NewLine

        result = DirectIO(0, 2, dpiCommand)
        Dim dpiString As String = result.Object.ToString
        ' The value 8 is only a default. Single.TryParse overwrites dpi, and leaves it as 0 on a
        ' failed parse, so dpi holds a value only when the loop exits through Exit For.
        dpi = 8
        For i As Integer = 1 To 3
            If dpiString.Contains(",") Then
                If Single.TryParse(dpiString.Split(","c)(1), dpi) Then
                    writer.WriteOther(getTimeNowString() & ": Open DPI Retrieved: " & dpiString & Environment.NewLine)
                    Exit For
                End If
            End If

            ' One query is sent before the loop, and one more after each of the first two failed
            ' checks. The third failed check therefore aborts.
            If i >= 3 Then
                writer.WriteOther(getTimeNowString() & ": Open DPI Couldn't be Retrieved" & Environment.NewLine)
                QueueEvent(New DirectIOEventArgs(7, 0, "Printer DPI could not be retrieved, check printer communication"))
                ' The port and the open state are given back, so Open can be tried again.
                sPort.Close()
                currentlyOpen = False
                MyBase.Close()
                Throw New PosControlException("Printer DPI could not be retrieved, check printer communication", ErrorCode.Failure)
            End If

            result = DirectIO(0, 2, dpiCommand)
            dpiString = result.Object.ToString
        Next

        ' For example a reply of "576,8" gives dpi 8 * 25.4 = 203.2 and dotCount 576.
        dpi = dpi * 25.4

        ' Only the second field was checked in the loop, so a first field that is not an integer
        ' throws here.
        dotCount = Integer.Parse(dpiString.Split(","c)(0))

        Dim d200Param As String = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\TelviVel\" & DevicePath & "\" & serialNum, "D200", ""), String)
        d200Param = getD200FromConfigurationProperties()
        ' Sending the configuration-derived D200 entry through command 3 reuses its parsing. It
        ' sets the page size, writes the registry value and adds the entry to the script.
        DirectIO(3, 0, d200Param)

        ' The flag is set before EventRaiser starts, and Close sets it back to False.
        keepCatchingDirectIO = True

        eventThread = New Thread(AddressOf Me.EventRaiser)
        eventThread.Start()

    End Sub

    Public Overloads Overrides Property DeviceEnabled() As Boolean
        Get
            Return MyBase.DeviceEnabled
        End Get
        Set(ByVal value As Boolean)

            ' The base setter runs first. initializeProperties then uses the dotCount from Open
            ' every time the device is enabled.
            MyBase.DeviceEnabled = value
            If value Then

                initializeProperties(dotCount)
            End If
        End Set
    End Property
    Public Overloads Overrides Sub Close()
        writer.WriteOther(getTimeNowString() & ": Close" & Environment.NewLine)

        ' transactionMutex is held for the whole shutdown. An open in-line transaction is printed
        ' before the port closes, and the Finally releases the mutex even if the base Close
        ' throws.
        transactionMutex.WaitOne()
        Try
            If inLineAndTransaction Then
                TransactionPrint(PrinterStation.Receipt, PrinterTransactionControl.Normal)
            End If

            statisticsUpdated = False

            keepCatchingDirectIO = False

            clearTemporaryImages()
            writer.WriteCommunication(getTimeNowString() & ": Close: sPort.Close" & Environment.NewLine)
            sPort.Close()
            powerStateVal = PowerState.OffOffline
            currentlyOpen = False

            MyBase.Close()
        Finally
            transactionMutex.ReleaseMutex()
        End Try


    End Sub

    ''' <summary>
    ''' Only logs the call.
    ''' </summary>
    Protected Overloads Overrides Function PrintNormalImpl(ByVal station As PrinterStation, ByVal printerState As BaseServiceObjects.PrinterState, ByVal data As String) As BaseServiceObjects.PrintResults
        writer.WriteOther(getTimeNowString() & ": PrintNormalImpl" & Environment.NewLine)
    End Function

    ''' <summary>
    ''' Only logs the call.
    ''' </summary>
    Protected Overrides Sub ValidateDataImpl(ByVal station As PrinterStation, ByVal data As String)
        writer.WriteOther(getTimeNowString() & ": ValidateDataImpl" & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' In synchronous mode the call waits on asyncModeMutex for the whole base call. In
    ''' asynchronous mode it takes an output ID that is marked complete in Finally.
    ''' </summary>
    Public Overloads Overrides Sub PrintTwoNormal(ByVal stations As PrinterStation, ByVal data1 As String, ByVal data2 As String)
        Dim thisID As Integer = -1

        Try
            If Not AsyncMode Then
                asyncModeMutex.WaitOne()
            Else

                thisID = incrementAndGetOutputIDSemaphored()
            End If

            MyBase.PrintTwoNormal(stations, data1, data2)

        Finally
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(thisID)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Plain text is laid out into script text entries by page mode or transaction mode. Text
    ''' longer than RecLineChars is split off and printed by a recursive call at the end.
    ''' </summary>
    Public Overloads Overrides Sub PrintNormal(ByVal station As PrinterStation, ByVal data As String)

        writer.WriteOther(getTimeNowString() & ": PrintNormal: " & data & Environment.NewLine)


        Dim thisID As Integer = -1



        Try
            If Not AsyncMode Then
                asyncModeMutex.WaitOne()
            Else


                thisID = incrementAndGetOutputIDSemaphored()
            End If

            ' The timestamp is taken before any transaction is started and again after the layout.
            timeOfLastInLine = Environment.TickCount
            inLineTemp = inLineMode
            'Starts an in-line-transaction if you are in in-line mode but not transacting.
            If inLineTemp AndAlso Not inLineAndTransaction Then
                startInLineTransaction()
            End If

            Dim savedString As String = ""

            ' Data holding an ESC '|' sequence goes to parseEscapeSequences instead of either
            ' layout branch, and no overflow split happens for it.
            If data.Contains(ChrW(27) & "|") Then
                parseEscapeSequences(data)
            ElseIf Me.inPageMode Then

                ' For example, with RecLineChars 42 a 100-character string prints 42 characters
                ' now. The recursive call then handles the other 58, as 42 and then 16.
                If (data.Length > Me.RecLineChars) Then
                    savedString = data.Substring(Me.RecLineChars)
                    data = data.Substring(0, Me.RecLineChars)
                End If

                Try

                    ' Splitting on both CR and LF with RemoveEmptyEntries drops blank lines, so
                    ' they take up no vertical space in page mode.
                    Dim addstrings() As String = data.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                    Dim lineSpacing As Single = LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing)
                    Dim x As Single = LDS2POSUnitConverter.ToLDS2Units(Me, Me.rotatedX + PageModePrintArea.X)
                    ' The top-based position in the page-mode area is turned into a bottom-based
                    ' y, so each following line moves down by subtracting the spacing.
                    Dim y As Single = LDS2POSUnitConverter.ToLDS2Units(Me, CInt(LDS2POSUnitConverter.FromTopToFromBottom(Me.rotatedY + PageModePrintArea.Y, Me.PageModeArea.Y)))

                    Dim reverseVideoCode As String = "0"
                    If Me.reverseVideo Then
                        reverseVideoCode = "2"
                    End If

                    For index As Integer = 0 To addstrings.Length - 1
                        Me.script.AddText(addstrings(index), x, y, currentFont, scaleX, scaleY, rotation, textJustification, reverseVideoCode)
                        y = y - lineSpacing
                        ' A line is added at the current y before the check, so the loop stops
                        ' before adding any line whose y would fall below 0.
                        If y < 0 Then
                            Exit For
                        End If
                    Next
                Catch e As Exception
                    ' Layout errors are reported as DirectIO event 2 and logged instead of being
                    ' thrown to the caller.
                    QueueEvent(New DirectIOEventArgs(2, 0, e.ToString))
                    writer.WriteOther(getTimeNowString() & ": Exception in PageMode PrintNormal: " & e.ToString & Environment.NewLine)
                End Try

            ElseIf inTransactionMode Then
                If data.Length > Me.RecLineChars Then
                    savedString = data.Substring(Me.RecLineChars)
                    data = data.Substring(0, Me.RecLineChars)
                End If


                Try

                    ' The leading LF makes the first element always empty, so Length - 1 equals
                    ' the number of text lines. For example "A" & vbCrLf & "B" gives {"", "A",
                    ' "B"}. Empty elements are skipped by AddText but still advance the position.
                    Dim addstrings() As String = (vbLf & data.Replace(Environment.NewLine, vbLf)).Split(ControlChars.Lf)

                    ' Empty data leaves the method here; the outer Finally still releases the
                    ' mutex or completes the output ID.
                    If data.Length < 1 Then
                        Exit Sub
                    End If


                    Dim x As Single = 0
                    ' y starts at the current transaction page position, converted from dots.
                    Dim y As Single = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, Me.TransactionPagePosition, MapMode.Dots)

                    Dim justification As String = Me.textJustification

                    Dim maxStringLength As Integer = 0

                    For index As Integer = 0 To addstrings.Length - 1
                        If addstrings(index).Length > maxStringLength Then
                            maxStringLength = addstrings(index).Length
                        End If
                    Next


                    ' The second character of textJustification picks the horizontal anchor: "1"
                    ' keeps x at 0, "2" uses half the page width and "3" uses the full width.
                    If Me.textJustification(1) = "1" Then
                    ElseIf Me.textJustification(1) = "2" Then
                        x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, CInt(Me.TransactionPageSize.Width / 2), MapMode.Dots)
                    ElseIf Me.textJustification(1) = "3" Then
                        x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, Me.TransactionPageSize.Width, MapMode.Dots)
                    End If

                    'Reflows for In-Line-and-Transaction text


                    If Me.inLineAndTransaction Then

                        ' In in-line-and-transaction mode, y is first raised by the block's
                        ' height. At 0 and 180 degrees that is one spacing per text line, so two
                        ' lines add two spacings. At 90 and 270 degrees it is half the longest
                        ' line's length in spacings.
                        If Me.rotation = 0 Then
                            y += ((addstrings.Length - 1) * LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing))
                        ElseIf Me.rotation = 90 Then
                            y += LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) * maxStringLength / 2
                        ElseIf Me.rotation = 180 Then
                            y += ((addstrings.Length - 1) * LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing))
                        ElseIf Me.rotation = 270 Then
                            y += LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) * maxStringLength / 2
                        End If

                    End If

                    ' Rotated text replaces the justification code and the x start. At 90 degrees
                    ' y also drops by a quarter of the longest line's length in spacings, and each
                    ' extra line shifts x left from a centred or right anchor.
                    If Me.rotation = 90 Then
                        justification = "12"
                        x = 0
                        y -= LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) * maxStringLength / 4


                        If Me.textJustification(1) = "2" Then
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, CInt(Me.TransactionPageSize.Width / 2), MapMode.Dots) - (addstrings.Length - 1) * LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) / 2
                        ElseIf Me.textJustification(1) = "3" Then
                            ' The right-aligned column starts 30 dots in from the page width and
                            ' then moves back by one spacing per extra line.
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, Me.TransactionPageSize.Width - 30, MapMode.Dots) - (addstrings.Length - 1) * LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing)
                        End If
                    ElseIf Me.rotation = 180 Then

                        justification = "13"
                        ' At 180 degrees x starts at half the line height and y drops by the full
                        ' block height, since the lines are later placed going upward.
                        x = LDS2POSUnitConverter.ToLDS2Units(Me, CInt(Me.RecLineHeight / 2))
                        y -= LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing * (addstrings.Length - 1))

                        If Me.textJustification(1) = "2" Then
                            justification = "12"
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, CInt(Me.TransactionPageSize.Width / 2), MapMode.Dots)
                        ElseIf Me.textJustification(1) = "3" Then
                            justification = "11"
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, Me.TransactionPageSize.Width, MapMode.Dots)
                        End If
                    ElseIf Me.rotation = 270 Then
                        justification = "12"

                        y -= LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) * maxStringLength / 4
                        ' At 270 degrees the lines step toward smaller x, so the default start is
                        ' one spacing per extra line to the right of 0.
                        x = LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) * (addstrings.Length - 1)

                        If Me.textJustification(1) = "2" Then
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, CInt(Me.TransactionPageSize.Width / 2), MapMode.Dots) + LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing) * (addstrings.Length - 1) / 2
                        ElseIf Me.textJustification(1) = "3" Then
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, Me.TransactionPageSize.Width, MapMode.Dots) - LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, 30, MapMode.Dots)
                        End If
                    End If

                    Dim reverseVideoCode As String = "0"
                    If Me.reverseVideo Then
                        reverseVideoCode = "2"
                    End If

                    ' sizeDif builds up the height used, in RecLineSpacing units of the current
                    ' MapMode, and is later converted to dots.
                    Dim sizeDif As Integer = 0
                    Dim lineSpacing As Single = LDS2POSUnitConverter.ToLDS2Units(Me, Me.RecLineSpacing)
                    If Me.rotation = 0 Then

                        For index As Integer = 0 To addstrings.Length - 1
                            If addstrings(index).Length > 0 Then
                                script.AddText(addstrings(index), x, y, currentFont, scaleX, scaleY, rotation, Me.textJustification, reverseVideoCode)
                            End If
                            ' One spacing is added per gap, so Length - 1 times. "A" & vbLf & "B"
                            ' gives three elements and two spacings, one of them for the leading
                            ' empty element.
                            If index < addstrings.Length - 1 Then
                                y -= lineSpacing
                                sizeDif += RecLineSpacing
                            End If
                        Next

                    ElseIf Me.rotation = 90 Then

                        ' At 90 and 270 degrees the height comes from the longest line's length
                        ' rather than the line count. Assigning the product to an Integer rounds
                        ' it.
                        sizeDif = RecLineSpacing * maxStringLength / 2

                        For index As Integer = 0 To addstrings.Length - 1
                            If addstrings(index).Length > 0 Then
                                script.AddText(addstrings(index), x, y, currentFont, scaleX, scaleY, rotation, justification, reverseVideoCode)
                            End If
                            If index < addstrings.Length - 1 Then
                                ' Rotated lines are stacked sideways: at 90 degrees x grows, at
                                ' 270 degrees it shrinks, and at 180 degrees y grows instead.
                                x += lineSpacing
                            End If
                        Next

                    ElseIf Me.rotation = 180 Then

                        sizeDif = RecLineSpacing * (addstrings.Length - 1)
                        For index As Integer = 0 To addstrings.Length - 1
                            If addstrings(index).Length > 0 Then
                                script.AddText(addstrings(index), x, y, currentFont, scaleX, scaleY, rotation, justification, reverseVideoCode)
                            End If
                            If index < addstrings.Length - 1 Then
                                y += lineSpacing
                            End If
                        Next

                    ElseIf Me.rotation = 270 Then

                        sizeDif = RecLineSpacing * maxStringLength / 2
                        For index As Integer = 0 To addstrings.Length - 1
                            If addstrings(index).Length > 0 Then
                                script.AddText(addstrings(index), x, y, currentFont, scaleX, scaleY, rotation, justification, reverseVideoCode)
                            End If
                            If index < addstrings.Length - 1 Then
                                x -= lineSpacing
                            End If
                        Next

                    End If

                    ' The transaction page grows by the converted height. In
                    ' in-line-and-transaction mode the position then moves to the new height, so
                    ' the next print starts from there.
                    Dim heightDif As Integer = LDS2POSUnitConverter.POSToPOS(sizeDif, MapMode, MapMode.Dots)
                    TransactionPageSize = New Rectangle(TransactionPageSize.X, TransactionPageSize.Y, TransactionPageSize.Width, TransactionPageSize.Height + heightDif)
                    If Me.inLineAndTransaction Then
                        TransactionPagePosition = TransactionPageSize.Height
                    End If

                Catch e As Exception
                    QueueEvent(New DirectIOEventArgs(2, 0, e.ToString))

                    writer.WriteOther(getTimeNowString() & ": Exception in TransactionMode PrintNormal: " & e.ToString & Environment.NewLine)
                End Try

            ElseIf Me.inLineMode Then
            End If

            Me.timeOfLastInLine = Environment.TickCount

            If savedString.Length > 0 Then
                ' The remainder is printed inside this call's Try. In synchronous mode this waits
                ' again on asyncModeMutex from the same thread, which a Mutex allows. In
                ' asynchronous mode the remainder gets its own output ID.
                Me.PrintNormal(station, savedString)
            End If

        Finally
            ' AsyncMode is read again here to decide between releasing the mutex and completing
            ' the output ID taken at the start.
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(thisID)
            End If

        End Try
    End Sub

#End Region
End Class

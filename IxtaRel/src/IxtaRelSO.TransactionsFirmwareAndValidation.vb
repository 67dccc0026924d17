' Implements part of a point-of-service printer service object built on PosPrinterBase: mark
' feeding, transaction printing, firmware upload and the handling of embedded escape sequences.
' Synchronous calls are serialized on asyncModeMutex, and TransactionPrint also holds
' transactionMutex for its whole body. Printing a transaction needs a call with
' PrinterTransactionControl.Transaction and then one with Normal. The first sizes the page from
' lastD200. The second sends the accumulated script through DirectIO, builds a fresh script from
' configuration and passes lastD200 back. Escape sequences are split by a character-level state
' machine in getEscapeDataObjects, and ValidateData acts on the resulting list.
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Drawing
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects


#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Partial Public Class IxtaRelSO
    Inherits PosPrinterBase


#Region " printing methods "

    Public Overrides Sub MarkFeed(ByVal type As Microsoft.PointOfService.PrinterMarkFeeds)
        Me.writer.WriteOther(Me.getTimeNowString() + ": MarkFeed" + System.Environment.NewLine)
        Dim context As Integer = -1
        Try
            ' In synchronous mode the base call runs while holding asyncModeMutex. In asynchronous
            ' mode it takes an output ID instead, and the Finally block passes that ID to
            ' completeOutput, so context stays -1 only on the synchronous path.
            If AsyncMode = False Then
                Me.asyncModeMutex.WaitOne()
            Else
                context = Me.incrementAndGetOutputIDSemaphored()
            End If
            MyBase.MarkFeed(type)
        Finally
            If AsyncMode = False Then
                Me.asyncModeMutex.ReleaseMutex()
            Else
                Me.completeOutput(context)
            End If
        End Try
    End Sub


    Public Overrides Sub TransactionPrint(ByVal station As Microsoft.PointOfService.PrinterStation, ByVal control As Microsoft.PointOfService.PrinterTransactionControl)
        Me.writer.WriteOther(Me.getTimeNowString() + ": TransactionPrint" + System.Environment.NewLine)
        ' transactionMutex is taken before asyncModeMutex and released after it, so the two locks
        ' always nest in the same order.
        Me.transactionMutex.WaitOne()
        Try
            If AsyncMode = False Then
                Me.asyncModeMutex.WaitOne()
            End If
            ' Starts a transaction only from outside page and transaction mode. Transaction sent
            ' while already in a transaction, or Normal sent outside one, matches no branch and
            ' changes nothing.
            If control = PrinterTransactionControl.Transaction AndAlso Not Me.inPageMode AndAlso Not Me.inTransactionMode Then
                Me.inLineMode = False
                Me.inPageMode = False
                Me.inTransactionMode = True
                Me.resetTransactionPageSizeAndPosition()
                ' With inLineTemp set, the new transaction's script starts with the cutter
                ' disabled and a detection value of 0.
                If Me.inLineTemp Then
                    Me.script.setCutterEnabled(False)
                    Me.script.setDetectionValue(0)
                End If


            ElseIf Me.inPageMode Then
                ' Reached for any control value while in page mode, including Normal. The DirectIO
                ' event with code 9 is queued before the exception is thrown.
                Me.QueueEvent(New Microsoft.PointOfService.DirectIOEventArgs(9, 0, "Transaction Mode not supported within Page Mode"))
                Me.writer.WriteOther(Me.getTimeNowString() + ": Transaction Mode not supported within Page Mode" + System.Environment.NewLine)
                Throw New Microsoft.PointOfService.PosControlException("Transaction Mode not supported within Page Mode", ErrorCode.Illegal)


            ElseIf (Me.inTransactionMode = True) AndAlso (control = PrinterTransactionControl.Normal) Then

                ' A position saved before an inline transaction is put back before all mode flags
                ' are cleared.
                If Me.inLineAndTransaction Then
                    Me.TransactionPagePosition = Me.TransactionPagePositionBeforeInLineTransaction
                End If
                Me.inLineTemp = False
                Me.inLineAndTransaction = False
                Me.inTransactionMode = False
                Me.inLineMode = True
                Me.inPageMode = False

                Me.updateFNLocations = True
                Try
                    ' Extends the page height by the spacing plus the gap between spacing and line
                    ' height, converted to dots. For example, spacing 30 and height 24 add 36
                    ' map-mode units. If this fails, the exception is swallowed and the old height
                    ' stays.
                    Me.TransactionPageSize = New Rectangle(Me.TransactionPageSize.X, Me.TransactionPageSize.Y, Me.TransactionPageSize.Width, Me.TransactionPageSize.Height + LDS2POSUnitConverter.POSToDots(Me.RecLineSpacing + (Me.RecLineSpacing - Me.RecLineHeight), Me.MapMode))
                Catch ex As Exception
                End Try
                Try
                    'update distance covered for transaction printing
                    ' distanceCovered accumulates each finished transaction's page height,
                    ' including the extension above.
                    Me.distanceCovered += Me.TransactionPageSize.Height
                Catch ex As Exception

                End Try

                'set the label type and print
                Me.DirectIO(0, 1, Me.script.GetFullScript())


                'clear bitmaps and prepare for next label transaction
                Me.clearTemporaryImages()
                ' The script just sent is replaced by one built only from configuration values, so
                ' the next transaction starts empty. lastD200 is then passed through DirectIO
                ' command 3 after the new script exists.
                script = New LDS2Script(Me.getCutterParameterFromConfiguration(), Me.getPresenterD575ModeParameterFromConfiguration(), Me.getPrefeedSpeedFromConfiguration(), Me.getPresentSpeedFromConfiguration(), Me.getRetractSpeedFromConfiguration(), Me.getPresentDistanceFromConfiguration(), Me.getLoopLengthFromConfiguration(), Me.getTakeLabelTimeoutFromConfiguration())
                Me.DirectIO(3, 0, Me.lastD200)
            End If


        Finally
            ' Released in the reverse order of acquisition, and even when the page-mode branch
            ' throws.
            If AsyncMode = False Then
                Me.asyncModeMutex.ReleaseMutex()
            End If
            Me.transactionMutex.ReleaseMutex()
        End Try
    End Sub


    ''' <summary>
    ''' A directory path is handled by calling this method for each file directly inside it. A
    ''' file's bytes are logged, written to the serial port in one call, and then the method waits
    ''' for firmwareUpdateInProgress to drop, for up to 300000 ms.
    ''' </summary>
    Public Overrides Sub UpdateFirmware(ByVal firmwareFileName As String)
        Me.writer.WriteOther(Me.getTimeNowString() + ": UpdateFirmware: " + firmwareFileName + System.Environment.NewLine)
        Dim file_attr As FileAttributes = File.GetAttributes(firmwareFileName)
        ' The enum And yields a nonzero value only for directories, and that value converts to
        ' True. Files run one after another, so a timeout on one throws and skips the rest.
        If (file_attr And FileAttributes.Directory) Then
            Dim filenames As String() = Directory.GetFiles(firmwareFileName)
            For index As Integer = 0 To filenames.Length - 1 Step 1
                Me.UpdateFirmware(filenames(index))
            Next
        Else
            Dim fileBytes = File.ReadAllBytes(firmwareFileName)
            Me.writer.WriteCommunication(Me.getTimeNowString() + ": UpdateFirmware: file of length " + fileBytes.Length.ToString() + " bytes:")
            Me.writer.WriteCommunication(fileBytes)
            Me.writer.WriteCommunication(System.Environment.NewLine)
            firmwareUpdateInProgress = True
            Me.sPort.Write(fileBytes, 0, fileBytes.Length)
            Dim startTime As Long = System.Environment.TickCount
            Dim elapsedTime As Long = System.Environment.TickCount - startTime
            Dim totalTime As Long = 300000

            ' Inside this method the flag is only set False after the loop, so the wait ends early
            ' only when other code clears it. The flag is polled once per second.
            While Me.firmwareUpdateInProgress AndAlso elapsedTime < totalTime
                System.Threading.Thread.Sleep(1000)
                elapsedTime = System.Environment.TickCount - startTime
                ' Worked example: after 1000 ms elapsed, (300000 - 1000) / 1000 = 299, and
                ' CInt(299) + 1 = 300 seconds remain.
                Me.secondsUntilTimeout = CInt((totalTime - elapsedTime) / 1000) + 1
            End While
            Me.secondsUntilTimeout = 0
            Me.firmwareUpdateInProgress = False
            ' The timeout is judged by elapsed time alone, so an update cleared during the final
            ' second still throws.
            If elapsedTime >= totalTime Then
                Me.QueueEvent(New Microsoft.PointOfService.DirectIOEventArgs(11, 0, "Firmware Update Timed Out"))
                Throw New PosControlException("Firmware Update Timed Out", ErrorCode.Timeout)
            End If
        End If
    End Sub

#End Region
#Region " helper methods "

    ''' <summary>
    ''' Parses the data into escape sequences and applies each one in order: font, reverse video,
    ''' bold, scaling, justification, cut, bitmap, logo and barcode. Nothing is applied for the
    ''' Receipt station. Parse and index exceptions pass to the caller.
    ''' </summary>
    Public Overrides Sub ValidateData(ByVal station As PrinterStation, ByVal data As String)
        Dim escapeSequences = Me.getEscapeDataObjects(data)
        For i As Integer = 0 To escapeSequences.Count - 1 Step 1
            Dim currentSequence As EscapeData = escapeSequences(i)

            ' For the Receipt station the list is built but every entry is skipped.
            If Not (station = Microsoft.PointOfService.PrinterStation.Receipt) Then


                If currentSequence.terminator = "E" Then
                    Me.DirectIO(0, 1, currentSequence.dataAfterTerminator)

                ElseIf (currentSequence.terminator = "fT") Then
                    ' The font number is 1-based. 0, negative numbers and numbers past the list
                    ' end select the first font, and an empty number makes Integer.Parse throw.
                    Dim fontIndex As Integer = Integer.Parse(currentSequence.decimalData)
                    If fontIndex <= 0 Or fontIndex > Me.FontTypefaceList.Length Then
                        Me.currentFont = Me.FontTypefaceList(0)
                    Else
                        Me.currentFont = Me.FontTypefaceList(fontIndex - 1)
                    End If

                ElseIf (currentSequence.terminator = "rvC") Then
                    ' When text follows, it is printed with the requested setting and the old
                    ' setting is restored. With no text, the new setting stays in force.
                    Dim oldReverseVideoSetting As Boolean = Me.reverseVideo
                    Me.reverseVideo = currentSequence.enabled
                    If (currentSequence.dataAfterTerminator.Length > 0) Then
                        Me.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, currentSequence.dataAfterTerminator)
                        Me.reverseVideo = oldReverseVideoSetting
                    End If

                ElseIf (currentSequence.terminator = "bC") Then
                    ' Works only on font names with an underscore. It keeps the second segment and
                    ' swaps the style prefix, so "@normal_24" with bold enabled looks for
                    ' "@bold_24". A font with no underscore is left unchanged.
                    If Me.currentFont.Contains("_") Then
                        Dim fontName As String = Me.currentFont.Split("_")(1)
                        Dim prefix = "@bold_"
                        If Not currentSequence.enabled Then prefix = "@normal_"
                        Dim transitionFontString As String = prefix + fontName
                        Dim targetFontString As String = prefix & 12
                        Dim found As Integer = -1
                        Dim foundTarget As Integer = -1
                        Dim foundGeneric As Integer = -1
                        ' An exact match wins and ends the loop. Otherwise the size-12 name is
                        ' used, and failing that the last font containing the prefix. foundTarget
                        ' and foundGeneric record the last match seen before any exit.
                        For index As Integer = 0 To Me.FontTypefaceList.Length - 1 Step 1
                            If Me.FontTypefaceList(index).Contains(prefix) Then foundGeneric = index
                            If Me.FontTypefaceList(index).Equals(targetFontString) Then foundTarget = index
                            If Me.FontTypefaceList(index).Equals(transitionFontString) Then
                                found = index
                                Exit For
                            End If
                        Next
                        If found > -1 Then
                            Me.currentFont = Me.FontTypefaceList(found)
                        ElseIf foundTarget > -1 Then
                            Me.currentFont = Me.FontTypefaceList(foundTarget)
                        ElseIf foundGeneric > -1 Then
                            Me.currentFont = Me.FontTypefaceList(foundGeneric)

                        Else
                            If currentSequence.enabled Then Throw New PosControlException("There are no bold fonts.")
                            Throw New PosControlException("There are no normal fonts.")
                        End If

                    End If



                ElseIf (currentSequence.terminator = "C") Then
                    ' Codes 1 to 4 map to the scale pairs (1,1), (2,1), (1,2) and (2,2). Any other
                    ' code is ignored.
                    If (currentSequence.decimalData = "1") Then
                        Me.setScales(1, 1)
                    ElseIf (currentSequence.decimalData = "2") Then
                        Me.setScales(2, 1)
                    ElseIf (currentSequence.decimalData = "3") Then
                        Me.setScales(1, 2)
                    ElseIf (currentSequence.decimalData = "4") Then
                        Me.setScales(2, 2)
                    End If
                ElseIf (currentSequence.terminator = "hC") Then
                    Me.setScaleX(Integer.Parse(currentSequence.decimalData))

                ElseIf (currentSequence.terminator = "vC") Then
                    Me.setScaleY(Integer.Parse(currentSequence.decimalData))

                ElseIf (currentSequence.terminator = "cA") Then
                    ' The justification is stored as the string codes "12" (centre), "11" (left)
                    ' and "13" (right).
                    Me.textJustification = "12"
                ElseIf (currentSequence.terminator = "lA") Then
                    Me.textJustification = "11"
                ElseIf (currentSequence.terminator = "rA") Then
                    Me.textJustification = "13"


                ElseIf (currentSequence.terminator.EndsWith("P")) Then
                    ' Any terminator ending in "P" cuts. A failed TryParse sets num to 0, so an
                    ' empty number is reset to 100. Non-numeric text skips the cut.
                    Dim num As Integer = 100
                    If Integer.TryParse(currentSequence.decimalData, num) OrElse currentSequence.decimalData = "" Then
                        If currentSequence.decimalData = "" Then num = 100
                        Me.CutPaper(num)
                    End If
                ElseIf (currentSequence.terminator = "B") Then
                    Dim bitmapNumber As Integer = 1
                    If Integer.TryParse(currentSequence.decimalData, bitmapNumber) Then
                        ' The bitmap number is looked up in bitmapNumbers, and the resulting name
                        ' is searched in bitmapNames. If no name matches, bIndex stays 0 and the
                        ' first registered bitmap is used.
                        Dim bitmapName As String = Me.bitmapNumbers(bitmapNumber)
                        Dim bIndex As Integer = 0
                        For index As Integer = 0 To Me.bitmapNames.Count - 1 Step 1
                            If bitmapName.Equals(Me.bitmapNames(index)) Then
                                bIndex = index
                                Exit For
                            End If
                        Next
                        If Me.bitmapComments(bIndex).StartsWith("WWA:") Then 'allow a scripter to print a bitmap to width (i.e. resample)
                            Dim bitmapComment As String = Me.bitmapComments(bIndex).Replace("WWA:", "")
                            ' After "WWA:" is removed, "WWA: 200 c d" becomes " 200 c d", which
                            ' splits into "", "200", "c", "d". That leading empty entry is why
                            ' width, alignment and unit are read from indexes 1 to 3.
                            Dim bitmapParameters() As String = bitmapComment.Split(" ")
                            Dim desiredWidth As Integer
                            If Integer.TryParse(bitmapParameters(1), desiredWidth) Then
                                Dim desiredAlignment As Integer = -1
                                'set the alignment to center
                                If bitmapParameters(2) = "c" Then
                                    desiredAlignment = -2
                                ElseIf bitmapParameters(2) = "r" Then
                                    'set the alignment to right
                                    desiredAlignment = -3
                                End If
                                'sets the desired width to the proper factor
                                If bitmapParameters(3) = "d" Then
                                    ' The unit letter d, e or m picks dots, English or metric, and
                                    ' anything else is read as twips. The width is then converted
                                    ' to the current MapMode.
                                    desiredWidth = LDS2POSUnitConverter.POSToPOS(desiredWidth, Microsoft.PointOfService.MapMode.Dots, Me.MapMode)
                                ElseIf bitmapParameters(3) = "e" Then
                                    desiredWidth = LDS2POSUnitConverter.POSToPOS(desiredWidth, Microsoft.PointOfService.MapMode.English, Me.MapMode)
                                ElseIf bitmapParameters(3) = "m" Then
                                    desiredWidth = LDS2POSUnitConverter.POSToPOS(desiredWidth, Microsoft.PointOfService.MapMode.Metric, Me.MapMode)
                                Else
                                    desiredWidth = LDS2POSUnitConverter.POSToPOS(desiredWidth, Microsoft.PointOfService.MapMode.Twips, Me.MapMode)
                                End If
                                Me.PrintBitmap(Me.PageModeStation, Me.bitmapNames(bIndex), desiredWidth, desiredAlignment)
                            End If
                        Else
                            Me.PrintBitmap(Me.PageModeStation, Me.bitmapNames(bIndex), -11, -1)
                        End If
                    End If
                ElseIf (currentSequence.terminator = "tL") Then
                    Me.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, Me.topLogo)
                ElseIf (currentSequence.terminator = "bL") Then
                    Me.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, Me.bottomLogo)
                ElseIf (currentSequence.terminator = "R") Then
                    Dim values As String = currentSequence.dataAfterTerminator

                    ' Fields are cut at the first s, h, w, a, t and d in turn. For example,
                    ' "s101h200w400a-2t-13d0123456789e" gives 101, 200, 400, -2, -13 and data
                    ' "0123456789".
                    Dim SValueText As String = values.Substring(values.IndexOf("s") + 1, values.IndexOf("h") - values.IndexOf("s") - 1)
                    values = values.Substring(values.IndexOf("h"))

                    Dim HValueText As String = values.Substring(1, values.IndexOf("w") - 1)
                    values = values.Substring(values.IndexOf("w"))

                    Dim WValueText As String = values.Substring(1, values.IndexOf("a") - 1)
                    values = values.Substring(values.IndexOf("a"))

                    Dim AValueText As String = values.Substring(1, values.IndexOf("t") - 1)
                    values = values.Substring(values.IndexOf("t"))

                    Dim TValueText As String = values.Substring(1, values.IndexOf("d") - 1)
                    values = values.Substring(values.IndexOf("d"))
                    ' Drops the leading "d" and the final character, so the closing character must
                    ' be the last one before the next sequence. Non-numeric fields make
                    ' Convert.ToInt32 throw.
                    Dim DataValue As String = values.Substring(1, values.Length - 2)
                    Me.PrintBarCode(PrinterStation.Receipt, DataValue, Convert.ToInt32(SValueText), Convert.ToInt32(HValueText), Convert.ToInt32(WValueText), Convert.ToInt32(AValueText), Convert.ToInt32(TValueText))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Determines the TransactionPageSize and TransactionPagePosition
    ''' </summary>
    Private Sub resetTransactionPageSizeAndPosition()
        Me.writer.WriteOther(Me.getTimeNowString() + ": resetTransactionPageSizeAndPosition" + System.Environment.NewLine)
        Dim supposedLength As Integer = 0
        Dim lengthText As String = "0"
        Try
            ' Takes the text between the first ")" and the next ",", so "x)100,y" gives 100 and
            ' "x)2.5,y" is parsed as a Single. Any failure leaves the length at 0.
            lengthText = Me.lastD200.Split(")")(1).Split(",")(0)
            If lengthText.Contains(".") Then
                supposedLength = LDS2POSUnitConverter.ToDots(Me, Single.Parse(lengthText))
            Else
                supposedLength = LDS2POSUnitConverter.ToDots(Me, Integer.Parse(lengthText))
            End If
        Catch ex As Exception
        End Try
        ' The width is the label length in dots, while height and position restart at 0.
        ' TransactionPrint grows the height when the transaction ends.
        Me.TransactionPageSize = New Rectangle(0, 0, supposedLength, 0)
        Me.TransactionPagePosition = 0
    End Sub

    ''' <summary>
    ''' Splits the data with getEscapeDataObjects and hands each sequence, in order, to
    ''' parseEscapeSequence.
    ''' </summary>
    Private Sub parseEscapeSequences(ByVal data As String)
        Me.writer.WriteOther(Me.getTimeNowString() + ": parseEscapeSequence: " + data + System.Environment.NewLine)
        Dim escapeSequenceObjects As List(Of EscapeData) = Me.getEscapeDataObjects(data)
        For index As Integer = 0 To escapeSequenceObjects.Count - 1 Step 1
            Me.parseEscapeSequence(escapeSequenceObjects(index))
        Next
    End Sub


    ''' <summary>
    ''' True only for the terminators "dL", "E" and "R". The comparisons are exact and
    ''' case-sensitive.
    ''' </summary>
    Private Function escapeSequenceHasData(ByVal escapeSequenceTerminator As String) As Boolean
        If (escapeSequenceTerminator = "dL") Then
            Return True
        ElseIf (escapeSequenceTerminator = "E") Then
            Return True
        ElseIf (escapeSequenceTerminator = "R") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Uses a state machine: 0 finds a sequence start, 1 requires "|", 2 reads the sequence body,
    ''' and 6 collects trailing text up to the next start. Empty input returns an empty list. A body
    ''' that reaches the end of input without an upper-case letter is dropped.
    ''' </summary>
    Private Function getEscapeDataObjects(ByVal data As String) As List(Of EscapeData)
        Dim status As Integer = 0
        Dim index As Integer = 0
        Dim lEscapeDataList As List(Of EscapeData) = New List(Of EscapeData)
        Dim lEscapeSequence As String = ""
        Dim lDataAfterTerminator As String = ""
        Dim lDecimalData As String = ""
        Dim lNumericDataStart As Integer = 0
        Dim lEnabledDisabled As Boolean = True
        Dim escDataLetters As String = ""
        ' Status 6 keeps the loop running at end of input, so the last sequence is still added to
        ' the list.
        While index < data.Length OrElse status = 6


            If status = 0 Then
                lEscapeSequence = ""
                lDataAfterTerminator = ""
                lDecimalData = ""
                lNumericDataStart = 0
                lEnabledDisabled = True
                escDataLetters = ""
                Dim findChars() As Char = {"E"c, "S"c, "C"c}
                Dim altFindChars() As Char = {"e"c, "s"c, "c"c}
                Dim j As Integer = 0
                ' A sequence starts at the ESC character. The search also advances over the
                ' letters E, S and C in either case, matched in that order. Only an ESC is
                ' stepped over, so the "|" after spelled-out letters is read next.
                While index < data.Length AndAlso (data(index) <> ChrW(27)) AndAlso j < findChars.Length
                    ' The letters need not be adjacent. In "Hello ESC|", the "e" of Hello matches,
                    ' then the "S" and "C" of ESC, and the "|" is accepted. If a later check
                    ' fails, status 0 restarts the search.
                    While (index < data.Length) AndAlso (data(index) <> ChrW(27)) AndAlso (data(index) <> findChars(j)) AndAlso (data(index) <> altFindChars(j))
                        index = index + 1
                    End While
                    While j < findChars.Length AndAlso (index < data.Length) AndAlso ((data(index) = findChars(j)) OrElse (data(index) = altFindChars(j)))
                        index = index + 1
                        j = j + 1
                    End While

                End While
                status = 1
                ' When the scan stopped at the end of the input, status 1 is never run because the
                ' loop condition fails.
                If index < data.Length AndAlso data(index) = ChrW(27) Then index = index + 1


            ElseIf status = 1 Then
                ' Any character other than "|" sends the machine back to searching, one character
                ' further on.
                If Not data(index) = "|" Then
                    status = 0
                Else
                    lEscapeSequence = ChrW(27) + "|"
                    status = 2
                End If
                index = index + 1


            ElseIf status = 2 Then
                lEscapeSequence = lEscapeSequence + data(index)
                ' Lower-case letters and digits accumulate, "!" clears the enabled flag, and any
                ' other character only joins the raw sequence. The first upper-case letter ends
                ' the body, so "ESC|!bC" gives the letters "bC", disabled.
                If Convert.ToInt32(data(index)) > 96 AndAlso Convert.ToInt32(data(index)) < 123 Then ' a-z
                    escDataLetters += data(index)
                ElseIf Convert.ToInt32(data(index)) > 64 AndAlso Convert.ToInt32(data(index)) < 91 Then ' A-Z
                    escDataLetters += data(index)
                    status = 6
                ElseIf Convert.ToInt32(data(index)) > 47 AndAlso Convert.ToInt32(data(index)) < 58 Then '0-9
                    lDecimalData = lDecimalData + data(index)
                ElseIf (data(index) = "!"c) Then
                    lEnabledDisabled = False
                End If
                index = index + 1


            ElseIf status = 6 Then
                ' Text is kept until "esc|" (any case) or ESC followed by "|" starts, or the input
                ' ends. A bare "ESC" followed by other text, as in "ESChTesting", stays in the
                ' data.
                Dim lowerCaseEscDataLetters As String = data.ToLower()
                'check for ESC| or ESC or esc| or esc
                'for cases such as ESChTesting
                If index + 3 < lowerCaseEscDataLetters.Length AndAlso lowerCaseEscDataLetters(index) = "e"c AndAlso lowerCaseEscDataLetters(index + 1) = "s"c AndAlso lowerCaseEscDataLetters(index + 2) = "c"c AndAlso lowerCaseEscDataLetters(index + 3) = "|"c Then
                ElseIf index + 1 < lowerCaseEscDataLetters.Length AndAlso lowerCaseEscDataLetters(index) = ChrW(27) AndAlso lowerCaseEscDataLetters(index + 1) = "|"c Then

                ElseIf index < lowerCaseEscDataLetters.Length Then
                    lEscapeSequence += data(index)
                    lDataAfterTerminator += data(index)
                    index += 1
                    Continue While
                End If
                ' The index is not advanced here, so status 0 rescans from the start of the next
                ' sequence.
                lEscapeDataList.Add(New EscapeData(lEscapeSequence, lEnabledDisabled, lDecimalData, escDataLetters, lDataAfterTerminator))
                status = 0
            End If
        End While
        Return lEscapeDataList
    End Function


#End Region
End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

' Implements the service object's entry points for printing, rotation, paper cutting, page mode
' and statistics. Each call becomes printer command text that is either queued on the shared
' script object or sent at once through DirectIO. Bitmaps from files or memory are uploaded with a
' "WWA:" comment that holds the pixel width, requested width, alignment letter, unit letter and
' pixel height, and PrintBitmap reads comments in that layout from bitmapComments to scale and
' place an image. The flags inPageMode, inTransactionMode, inLineMode and inLineAndTransaction are
' shared state that decides whether output is positioned and buffered. PageModePrint, CutPaper and
' ClearOutput flush or discard the buffered script and return to line mode. Statistics are fetched
' from the device through a DirectIO query and then served by the base class until an update call
' queries again.
#Region " Imports "
Imports System.Threading
Imports System.IO
Imports System.Drawing
Imports Microsoft.PointOfService
Imports System.Collections.Generic

#End Region

Partial Public Class IxtaRelSO
    Inherits BaseServiceObjects.PosPrinterBase

    ''' <summary>
    ''' Loadable image files are rerouted through PrintMemoryBitmap. Otherwise fileName is treated
    ''' as the name of an image on the printer and added to the script, but only if page or
    ''' transaction mode is active after the in-line step; in any other case the call only refreshes
    ''' the in-line timing.
    ''' </summary>
    Public Overrides Sub PrintBitmap(ByVal station As PrinterStation, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer)
        writer.WriteOther(getTimeNowString() + ": PrintBitmap: " + fileName + ", " + width.ToString + ", " + alignment.ToString + System.Environment.NewLine)

        ' asyncID stays -1 in synchronous mode, where it is never passed to completeOutput.
        Dim asyncID As Integer = -1

        Try
            'Get Mutex or OutputID
            If Not AsyncMode Then
                ' Synchronous calls are serialized on asyncModeMutex, while asynchronous calls
                ' reserve an output ID instead. The Finally block releases whichever one was
                ' taken, including on the early Return below.
                asyncModeMutex.WaitOne()
            Else
                asyncID = incrementAndGetOutputIDSemaphored()
            End If

            Dim data() As Byte
            data = attemptToGetBitmapData(fileName)
            If data IsNot Nothing Then
                ' PrintMemoryBitmap uploads the decoded image under a temporary name and calls
                ' PrintBitmap again with that name. The nested call takes the mutex again on the
                ' same thread, which a Mutex permits.
                Using ms As New MemoryStream(data), bmp As New Bitmap(ms)
                    PrintMemoryBitmap(PrinterStation.Receipt, bmp, width, alignment)
                    Return
                End Using
            End If

            'Update InLineMode Variables
            timeOfLastInLine = Environment.TickCount

            inLineTemp = inLineMode
            ' inLineAndTransaction marks an in-line transaction that is already running, so only
            ' one is opened.
            If inLineTemp AndAlso Not inLineAndTransaction Then
                startInLineTransaction()
            End If

            If inPageMode Or inTransactionMode Then
                Try
                    Dim immedRot As Integer = rotation
                    ' Bitmaps follow the current rotation only when RotatePrint set the Bitmap
                    ' flag; otherwise they are placed unrotated.
                    If Not includeBitmapsInRotation Then
                        immedRot = 0
                    End If

                    ' The justification code follows alignment: -2 selects one code, -3 another,
                    ' and anything else the default. Transaction mode resets it to the default
                    ' below because x then carries the alignment itself.
                    Dim justification As String = "11"
                    If alignment = -2 Then
                        justification = "12"
                    ElseIf alignment = -3 Then
                        justification = "13"
                    End If

                    Dim x As Single = 0.0
                    Dim y As Single = 0.0

                    If inPageMode Then
                        ' Page mode converts the rotated cursor, offset by the print area origin,
                        ' into LDS2 units, and flips y so that it is measured from the bottom of
                        ' the page area.
                        x = LDS2POSUnitConverter.ToLDS2Units(Me, rotatedX + PageModePrintArea.X)
                        y = LDS2POSUnitConverter.ToLDS2Units(Me, LDS2POSUnitConverter.FromTopToFromBottom(rotatedY + PageModePrintArea.Y, PageModeArea.Y))
                    ElseIf inTransactionMode Then
                        x = 0.0
                        ' Transaction mode starts at the left edge, with y at the current
                        ' transaction position given in dots.
                        y = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, TransactionPagePosition, MapMode.Dots)
                        justification = "11"
                    End If
                    Dim multiplier As Integer = 1

                    Dim rowHeight As Integer = RecLineHeight
                    Dim rowWidth As Integer = width
                    ' Looks up the WWA comment stored for this name. Its space-separated fields
                    ' are pixel width, requested width, alignment letter, unit letter and pixel
                    ' height, so field 0 gives the row width and field 4 the row height.
                    For i = 0 To bitmapNames.Count - 1
                        If bitmapNames(i) = fileName And bitmapComments(i).StartsWith("WWA:") Then
                            Dim comment() As String = bitmapComments(i).Replace("WWA:", "").Split(" ")

                            If Integer.TryParse(comment(0), rowWidth) Then
                                Dim convertedWidth As Single = LDS2POSUnitConverter.POSToDots(width, Me.MapMode)
                                ' The multiplier is the requested width in dots divided by the
                                ' pixel width, rounded to an integer. For example, 400 over 200
                                ' gives 2, 300 over 200 gives 1.5 which rounds to 2, and 250 over
                                ' 200 gives 1.
                                multiplier = convertedWidth / rowWidth
                            End If
                            Integer.TryParse(comment(4), rowHeight)

                            Exit For
                        End If
                    Next
                    ' An as-is width of -11 and any ratio below 1 both print at native scale, so
                    ' an image is never shrunk.
                    If width = -11 Then
                        multiplier = 1
                    End If
                    If multiplier < 1 Then
                        multiplier = 1
                    End If
                    Dim height As Integer = 0
                    If inTransactionMode Then
                        ' Row sizes are scaled by the same factors later passed to AddBitmap, so
                        ' the page bookkeeping matches the printed size.
                        rowHeight = rowHeight * (multiplier * scaleY)
                        rowWidth = rowWidth * (multiplier * scaleX)

                        ' adjX is half of the printed horizontal extent and is used only for
                        ' centre and right alignment at the end.
                        Dim adjX As Integer = rowWidth / 2

                        ' Each rotation shifts the anchor for the image's footprint. height
                        ' records the vertical space used: the rows for 0 and 180 degrees, the
                        ' columns for 90 and 270.
                        If immedRot = 0 Then
                            y -= LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowHeight, MapMode.Dots)
                            height += rowHeight
                        ElseIf immedRot = 90 Then
                            x += LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowHeight, MapMode.Dots)
                            y -= LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowWidth, MapMode.Dots)
                            adjX = (0 - rowHeight) / 2
                            height += rowWidth
                        ElseIf immedRot = 180 Then
                            x += LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowWidth, MapMode.Dots)
                            adjX = (0 - rowWidth) / 2
                            height += rowHeight
                        ElseIf immedRot = 270 Then
                            adjX = rowHeight / 2
                            height += rowWidth
                        End If

                        ' In an in-line transaction y is raised by the image's vertical extent.
                        ' This cancels the earlier drop for 0 and 90 degrees and moves the anchor
                        ' up for 180 and 270.
                        If inLineAndTransaction Then
                            If immedRot = 0 Then
                                y += LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowHeight, MapMode.Dots)
                            ElseIf immedRot = 90 Then
                                y += LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowWidth, MapMode.Dots)
                            ElseIf immedRot = 180 Then
                                y += LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowHeight, MapMode.Dots)
                            ElseIf immedRot = 270 Then
                                y += LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, rowWidth, MapMode.Dots)
                            End If
                        End If

                        ' Centre and right alignment override x using the transaction page width.
                        ' With a width of 576 and adjX of 100, centre gives 188 dots and right
                        ' gives 576 - 100 - 100 - 30 = 346. A negative adjX cancels its own
                        ' absolute value, so right then gives width - 30.
                        If alignment = -2 Then
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, (TransactionPageSize.Width / 2) - adjX, MapMode.Dots)
                        ElseIf alignment = -3 Then
                            x = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, TransactionPageSize.Width - adjX - Math.Abs(adjX) - 30, MapMode.Dots)
                        End If

                    End If
                    ' The scale passed is the multiplier times the user scale factors, and the
                    ' rotation is applied only when bitmaps are included.
                    script.AddBitmap(x, y, fileName, multiplier * scaleX, multiplier * scaleY, immedRot, justification)
                    If inTransactionMode Then
                        ' The transaction page grows by the vertical space computed above. In an
                        ' in-line transaction the position then moves to the new page height.
                        TransactionPageSize = New Drawing.Rectangle(TransactionPageSize.X, TransactionPageSize.Y, TransactionPageSize.Width, TransactionPageSize.Height + height)
                    End If
                    If inLineAndTransaction Then
                        TransactionPagePosition = TransactionPageSize.Height
                    End If
                Catch exc As Exception
                    ' Placement errors are reported as DirectIO event 3 and logged rather than
                    ' thrown, so the Finally block still releases normally.
                    QueueEvent(New DirectIOEventArgs(3, 0, exc.ToString()))
                    writer.WriteOther(getTimeNowString() + ": Exception in PageMode or TransactionMode PrintBitmap: " + exc.ToString() + System.Environment.NewLine)
                End Try
            End If
            timeOfLastInLine = System.Environment.TickCount
        Finally
            'Release Mutex or Increment OutputID
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(asyncID)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uploads the bitmap under the next temporary name, using the same WWA comment layout that
    ''' SetBitmap writes, then prints it by that name through PrintBitmap.
    ''' </summary>
    Public Overrides Sub PrintMemoryBitmap(ByVal station As PrinterStation, ByVal data As Drawing.Bitmap, ByVal width As Integer, ByVal alignment As Integer)
        writer.WriteOther(getTimeNowString() + ": PrintMemoryBitmap: " + data.Width.ToString + "," + data.Height.ToString + "; " + width.ToString() + System.Environment.NewLine)

        timeOfLastInLine = System.Environment.TickCount
        ' The in-line transaction timeout is held at the pause value for the whole upload and
        ' print, and restored to the usual value at the end.
        inLineTransactionTimeout = pauseInLineTransactionTimeout
        Dim imageBytes() As Byte
        imageBytes = ImageToByte(data)

        ' Alignment values -1, -2 and -3 become l, c and r; any other value, including a numeric
        ' position, becomes n.
        Dim alignmentLetter As String = "n"
        If alignment = -1 Then
            alignmentLetter = "l"
        ElseIf alignment = -2 Then
            alignmentLetter = "c"
        ElseIf alignment = -3 Then
            alignmentLetter = "r"
        End If

        Dim imageName As String
        imageName = "temp" + temporaryImageCount.ToString

        ' The unit letter records MapMode at upload time: e, m and t stand for English, Metric and
        ' Twips, and d covers dots or any other mode.
        Dim unitLetter As String = "d"
        If MapMode = MapMode.English Then
            unitLetter = "e"
        ElseIf MapMode = MapMode.Metric Then
            unitLetter = "m"
        ElseIf MapMode = MapMode.Twips Then
            unitLetter = "t"
        End If

        ' The header gives the image name, its byte count and the WWA comment. The raw bytes are
        ' sent right after it in a separate DirectIO call.
        Dim uploadHeader As String = "^D340)" + imageName + "," + imageBytes.Length.ToString + ",WWA:" + data.Width.ToString() + " " + width.ToString() + " " + alignmentLetter + " " + unitLetter + " " + data.Height.ToString()
        DirectIO(0, 1, uploadHeader)
        DirectIO(0, 1, imageBytes)
        PrintBitmap(station, imageName, width, alignment)
        ' temporaryImageCount advances only after printing, so the next upload gets a fresh name.
        temporaryImageCount += 1

        timeOfLastInLine = System.Environment.TickCount
        inLineTransactionTimeout = usualInLineTransactionTimeout
    End Sub


#Region "PrintImmediate"
    ''' <summary>
    ''' Data starting with ESC and a bar goes to parseEscapeSequences. Plain text is printed at once
    ''' through its own script and only reads the shared script's pending DN commands.
    ''' </summary>
    Public Overrides Sub PrintImmediate(ByVal station As PrinterStation, ByVal data As String)
        writer.WriteOther(getTimeNowString() + ": printImmediate: " + data + System.Environment.NewLine)

        If data.StartsWith(ChrW(&H1B) + "|") Then
            parseEscapeSequences(data)
        Else
            Dim immediatePrintingScript As New LDS2Script(getCutterParameterFromConfiguration(), getPresenterD575ModeParameterFromConfiguration(), _
                                                          getPrefeedSpeedFromConfiguration(), getPresentSpeedFromConfiguration(), getRetractSpeedFromConfiguration(), _
                                                          getPresentDistanceFromConfiguration(), getLoopLengthFromConfiguration(), getTakeLabelTimeoutFromConfiguration())
            Dim lines As String()
            ' Splitting on CR and LF separately with RemoveEmptyEntries means a CRLF pair leaves
            ' no empty entries, but intended blank lines are dropped as well.
            lines = data.Split(System.Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            Dim lineHeight As Single
            lineHeight = LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
            Dim x As Single
            x = 0.2
            Dim y As Single
            ' y starts at the total height of all lines and drops by one line each step, so the
            ' first line is placed highest. Three lines with a line height of 0.15 land at 0.45,
            ' 0.30 and 0.15.
            y = lineHeight * lines.Length
            For i = 0 To lines.Length - 1
                ' Each line gets a ^F record and a ^T record sharing its index, placed at x 0.2
                ' with the current immediateRotation.
                immediatePrintingScript.AddFN("^F" + i.ToString() + ")" + x.ToString() + "," + y.ToString() + ",@normal_12,,,,," + immediateRotation.ToString() + Environment.NewLine + "^T" + i.ToString() + ")" + lines(i) + Environment.NewLine)
                y -= lineHeight
                If y < 0 Then
                    Exit For
                End If
            Next
            ' Pending DN commands from the shared script are copied in first. Then ^D740)1 is
            ' added, lastD200 only if no ^D200) is present yet, and ^D300)1, before the whole
            ' script is sent.
            immediatePrintingScript.AddAllDN(script.GetDNlist())
            immediatePrintingScript.AddDN("^D740)1" + System.Environment.NewLine, Me)
            If Not immediatePrintingScript.GetFullScript.Contains("^D200)") Then
                immediatePrintingScript.AddDN(lastD200, Me)
            End If
            immediatePrintingScript.AddDN("^D300)1" + System.Environment.NewLine, Me)
            DirectIO(0, 1, immediatePrintingScript.GetFullScript())
        End If
    End Sub
#End Region

#Region "CutPaper"
    Public Overrides Sub CutPaper(ByVal percentage As Integer)
        writer.WriteOther(getTimeNowString() + ": CutPaper: " + percentage.ToString() + System.Environment.NewLine)

        Dim asyncID As Integer = -1

        Try
            'Get Mutex or OutputID
            If Not AsyncMode Then
                asyncModeMutex.WaitOne()
            Else
                asyncID = incrementAndGetOutputIDSemaphored()
            End If

            ' Percentages of 50 or more queue ^D740)1 and smaller ones queue ^D740)0. The command
            ' only goes out when the current mode is flushed below.
            If percentage >= 50 Then
                script.AddDN("^D740)1" + System.Environment.NewLine, Me)
            Else
                script.AddDN("^D740)0" + System.Environment.NewLine, Me)
            End If
            ' inLineAndTransaction is tested before inLineMode because both can be set at once.
            ' When no mode flag is set, nothing is flushed and the command stays queued.
            If inLineAndTransaction Then
                TransactionPrint(PrinterStation.Receipt, PrinterTransactionControl.Normal)
            ElseIf inLineMode Then
                PrintNormal(PrinterStation.Receipt, " ")
                TransactionPrint(PrinterStation.Receipt, PrinterTransactionControl.Normal)
            ElseIf inTransactionMode Then
                TransactionPrint(PrinterStation.Receipt, PrinterTransactionControl.Normal)
            ElseIf inPageMode Then
                PageModePrint(PageModePrintControl.Normal)
            End If
        Finally
            'Release Mutex or Increment OutputID
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(asyncID)
            End If
        End Try
    End Sub
#End Region

#Region "PageModePrint"
    ''' <summary>
    ''' PageMode enters page mode, Normal and PrintSave send the buffered script, and Normal and
    ''' Cancel discard it and return to line mode. PrintSave keeps the script so it can be printed
    ''' again.
    ''' </summary>
    Public Overrides Sub PageModePrint(ByVal control As PageModePrintControl)
        writer.WriteOther(getTimeNowString() + ": PageModePrint: " + control.ToString() + System.Environment.NewLine)
        If control = PageModePrintControl.PageMode Then
            ' Entering page mode during a transaction is refused: DirectIO event 8 is queued and
            ' an Illegal error is thrown before any flag changes.
            If inTransactionMode Then
                QueueEvent(New DirectIOEventArgs(8, 0, "Page Mode not supported within Transaction Mode"))
                writer.WriteOther(getTimeNowString() + ": PageModePrint not supported within Transaction Mode" + System.Environment.NewLine)
                Throw New PosControlException("Page Mode not supported within Transaction Mode", ErrorCode.Illegal)
            End If
            inPageMode = True
            inTransactionMode = False
            inLineMode = False
        End If
        ' The script text is captured before any reset, so Normal sends what was buffered before
        ' the script is replaced.
        Dim printScript As String = script.GetFullScript()
        If control = PageModePrintControl.Normal Or control = PageModePrintControl.PrintSave Then
            DirectIO(0, 1, printScript)
        End If

        If control = PageModePrintControl.Cancel Or control = PageModePrintControl.Normal Then
            ' A fresh script is built from the configuration values. The last ^D200) setting is
            ' resent through DirectIO command 3, and temporary uploaded images are cleared.
            script = New LDS2Script(getCutterParameterFromConfiguration(), getPresenterD575ModeParameterFromConfiguration(), _
                                                          getPrefeedSpeedFromConfiguration(), getPresentSpeedFromConfiguration(), getRetractSpeedFromConfiguration(), _
                                                          getPresentDistanceFromConfiguration(), getLoopLengthFromConfiguration(), getTakeLabelTimeoutFromConfiguration())
            DirectIO(3, 0, lastD200)
            clearTemporaryImages()
            inPageMode = False
            inTransactionMode = False
            inLineMode = True
        End If
    End Sub
#End Region

#Region "RotatePrint"
    Public Overrides Sub RotatePrint(ByVal station As PrinterStation, ByVal rotation As PrintRotation)
        writer.WriteOther(getTimeNowString() + ": RotatePrint: " + rotation.ToString() + System.Environment.NewLine)

        Dim asyncID As Integer = -1

        Try
            'Get Mutex or OutputID
            If Not AsyncMode Then
                asyncModeMutex.WaitOne()
            Else
                asyncID = incrementAndGetOutputIDSemaphored()
            End If

            ' Page mode direction is reset to left-to-right on every call, whatever rotation is
            ' requested.
            PageModePrintDirection = Microsoft.PointOfService.PageModePrintDirection.LeftToRight
            ' Tests run from 180 down to Normal and the first match wins, because the rotated
            ' values share bits with the simpler ones. Right90 maps to 270 and Left90 to 90; if
            ' nothing matches, the previous angle is kept.
            If (rotation And PrintRotation.Rotate180) = PrintRotation.Rotate180 Then ' = 180
                immediateRotation = 180
                Me.rotation = 180
            ElseIf (rotation And PrintRotation.Right90) = PrintRotation.Right90 Then  ' = 270
                immediateRotation = 270
                Me.rotation = 270
            ElseIf (rotation And PrintRotation.Left90) = PrintRotation.Left90 Then  '= 90
                immediateRotation = 90
                Me.rotation = 90
            ElseIf (rotation And PrintRotation.Normal) = PrintRotation.Normal Then '= 0 set rotation default
                immediateRotation = 0
                Me.rotation = 0
            End If
            ' The Bitmap and Barcode flags are read independently of the angle; PrintBitmap uses
            ' includeBitmapsInRotation to decide whether bitmaps turn.
            includeBitmapsInRotation = (rotation And PrintRotation.Bitmap) = PrintRotation.Bitmap
            includeBarCodesInRotation = (rotation And PrintRotation.Barcode) = PrintRotation.Barcode

        Catch exc As Exception
        Finally
            'Release Mutex or Increment OutputID
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(asyncID)
            End If
        End Try
    End Sub
#End Region

#Region "ClearPrintArea"
    Public Overrides Sub ClearPrintArea()
        writer.WriteOther(getTimeNowString() + ": ClearPrintArea" + System.Environment.NewLine)
        ' Only page mode has a print area to clear; in any other mode the call only writes the log
        ' entry.
        If inPageMode Then
            script.ClearPrintArea(Me)
        End If
    End Sub
#End Region

#Region "SetBitmap"
    ''' <summary>
    ''' Loads the file, uploads it under a short name with a WWA comment, and records that name for
    ''' bitmapNumber. Any failure becomes DirectIO event 4 instead of an exception.
    ''' </summary>
    Public Overrides Sub SetBitmap(ByVal bitmapNumber As Integer, ByVal station As PrinterStation, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer)
        writer.WriteOther(getTimeNowString() + ": SetBitmap: " + fileName + ", " + width.ToString() + System.Environment.NewLine)
        inLineTransactionTimeout = pauseInLineTransactionTimeout
        timeOfLastInLine = Environment.TickCount
        Try
            Dim imageData() As Byte
            imageData = attemptToGetBitmapData(fileName)
            Dim bmp As Bitmap
            If imageData IsNot Nothing Then
                Dim ms As New MemoryStream(imageData)
                bmp = New Bitmap(ms)
            Else
                ' A missing file throws NoExist, but the Catch below turns it into DirectIO event
                ' 4 like any other error.
                Throw New PosControlException("fileName was not found.", ErrorCode.NoExist)
            End If
            Dim imageBytes() As Byte
            imageBytes = ImageToByte(bmp)


            Dim alignmentLetter As String = "n"
            If alignment = -1 Then
                alignmentLetter = "l"
            ElseIf alignment = -2 Then
                alignmentLetter = "c"
            ElseIf alignment = -3 Then
                alignmentLetter = "r"
            End If


            Dim comment As String = "WWA:"
            Dim unitLetter As String = "d"
            If MapMode = MapMode.English Then
                unitLetter = "e"
            ElseIf MapMode = MapMode.Metric Then
                unitLetter = "m"
            ElseIf MapMode = MapMode.Twips Then
                unitLetter = "t"
            End If
            ' An as-is width of -11 is replaced by the pixel width, so the comment never carries
            ' -11.
            If width = -11 Then
                width = bmp.Width
            End If
            comment = comment + bmp.Width.ToString() + " " + width.ToString() + " " + alignmentLetter + " " + unitLetter + " " + bmp.Height().ToString()
            ' The bitmap is disposed once the bytes and sizes have been taken; only imageBytes is
            ' used after this point.
            bmp.Dispose()




            Dim imageName As String
            ' The name is the lower-case file name without folders, without ".bmp" and without any
            ' dots, cut to six characters. For example, C:/img/Logo.Small.bmp becomes logosmall
            ' and then logosm. Files that agree in those first six characters get the same name.
            ' Replacing slashes keeps the length, so the index found in the converted string is
            ' valid in fileName.
            imageName = fileName.Substring(fileName.Replace("/", "\").LastIndexOf("\") + 1).ToLower().Replace(".bmp", "").Replace(".", "")
            If imageName.Length > 6 Then
                imageName = imageName.Substring(0, 6)
            End If
            DirectIO(0, 1, "^D340)" + imageName + "," + imageBytes.Length.ToString() + "," + comment)

            DirectIO(0, 1, imageBytes)
            ' bitmapNumbers maps the bitmap number to the uploaded name.
            bitmapNumbers(bitmapNumber) = imageName

        Catch exc As Exception
            QueueEvent(New DirectIOEventArgs(4, 0, exc.ToString()))
            writer.WriteOther(getTimeNowString() + ": Eception in SetBitmap: " + exc.ToString() + System.Environment.NewLine)
        End Try
        ' The timeout and timing are restored even after an error, since the Catch does not
        ' rethrow.
        inLineTransactionTimeout = usualInLineTransactionTimeout
        timeOfLastInLine = Environment.TickCount
    End Sub
#End Region

#Region "SetLogo"
    Public Overrides Sub SetLogo(ByVal location As PrinterLogoLocation, ByVal data As String)

        ' The base class records the logo first, and the data is also kept in topLogo or
        ' bottomLogo. Other locations are not stored here.
        MyBase.SetLogo(location, data)
        If location = PrinterLogoLocation.Top Then
            topLogo = data
        ElseIf location = PrinterLogoLocation.Bottom Then
            bottomLogo = data
        End If

    End Sub
#End Region

#Region "ClearOutput"
    Public Overrides Sub ClearOutput()
        writer.WriteOther(getTimeNowString() + ": ClearOutput" + System.Environment.NewLine)
        ' Rotation and temporary images are reset in every mode. Page mode is then cancelled
        ' through PageModePrint, while transaction mode repeats the same reset inline and also
        ' clears inLineAndTransaction.
        resetRotation()
        clearTemporaryImages()
        If inPageMode Then
            PageModePrint(PageModePrintControl.Cancel)
        ElseIf inTransactionMode Then
            inLineAndTransaction = False
            inTransactionMode = False
            inPageMode = False
            inLineMode = True
            script = New LDS2Script(getCutterParameterFromConfiguration(), getPresenterD575ModeParameterFromConfiguration(), _
                                                          getPrefeedSpeedFromConfiguration(), _
                                                          getPresentSpeedFromConfiguration(), _
                                                          getRetractSpeedFromConfiguration(), _
                                                          getPresentDistanceFromConfiguration(), _
                                                          getLoopLengthFromConfiguration(), _
                                                          getTakeLabelTimeoutFromConfiguration())
            ' Resends the last ^D200) setting through DirectIO command 3, as PageModePrint does on
            ' cancel.
            DirectIO(3, 0, lastD200)
        End If
    End Sub
#End Region


#Region "RetrieveStatistics"
    ''' <summary>
    ''' Updates the statistics.
    ''' </summary>
    Public Sub updateStatisticsValues()
        writer.WriteOther(getTimeNowString() + ": updateStatisticsValues" + System.Environment.NewLine)

        ' Three values are fixed; the rest come from the device's reply to the ^D324) query.
        Me.SetStatisticValue("ManufactureDate", "Unknown")
        Me.SetStatisticValue("ManufacturerName", "Raltefen Corporation")
        Me.SetStatisticValue("Interface", "Serial")


        Dim returnstring As String
        ' The query goes out as DirectIO(0, 2), and the result's Object is read as text.
        returnstring = DirectIO(0, 2, "42:" + "^D324)").Object.ToString

        Dim lines() As String
        lines = returnstring.Split(System.Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        ' Only a reply of more than three lines marks statistics as updated. A shorter reply still
        ' stores whatever it contains, but the next retrieval queries the device again.
        If lines.Length > 3 Then
            statisticsUpdated = True
            'Statistics returned correctly
        End If

        ' Each recognised line supplies its last space-separated word. Lines that mention CPU are
        ' skipped for the serial number, which is also kept in serialNum.
        For i = 0 To lines.Length - 1
            If lines(i).Contains("Model number") Then
                'This is the modelname
                Dim words() As String
                words = lines(i).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim modelname As String
                modelname = words(words.Length - 1)
                Me.SetStatisticValue("ModelName", modelname)
            ElseIf lines(i).Contains("Serial number") And Not lines(i).Contains("CPU") Then
                ' This is the serial number
                Dim words() As String
                words = lines(i).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim serialnumber As String
                serialnumber = words(words.Length - 1)
                serialNum = serialnumber
                Me.SetStatisticValue("SerialNumber", serialnumber)
            ElseIf lines(i).Contains("Revision") Then
                ' This is the Firmware Revision
                Dim words() As String
                words = lines(i).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim revision As String
                revision = words(words.Length - 1)
                Me.SetStatisticValue("FirmwareRevision", revision)
            ElseIf lines(i).Contains("Power on time") Then
                Dim words() As String
                words = lines(i).Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim hours As String
                ' The reported value is treated as minutes and rounded to hours with banker's
                ' rounding: 90 gives 1.5 and then 2, and 150 gives 2.5 and then 2.
                hours = Convert.ToInt32(Single.Parse(words(words.Length - 1)) / 60.0).ToString
                Me.SetStatisticValue("HoursPoweredCount", hours)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each retrieval overload queries the device only until one query succeeds, then defers to the
    ''' base class store.
    ''' </summary>
    Public Overrides Function RetrieveStatistics() As String
        writer.WriteOther(getTimeNowString() + ": RetrieveStatistics" + System.Environment.NewLine)
        If Not statisticsUpdated Then
            updateStatisticsValues()
        End If
        Return MyBase.RetrieveStatistics()
    End Function

    Public Overrides Function RetrieveStatistics(ByVal statistics() As String) As String
        writer.WriteOther(getTimeNowString() + ": RetrieveStatistics: " + statistics.ToString() + System.Environment.NewLine)
        If Not statisticsUpdated Then
            updateStatisticsValues()
        End If
        Return MyBase.RetrieveStatistics(statistics)
    End Function

    Public Overrides Function RetrieveStatistics(ByVal statistics As StatisticCategories) As String
        writer.WriteOther(getTimeNowString() + ": RetrieveStatistics: " + statistics.ToString() + System.Environment.NewLine)
        If Not statisticsUpdated Then
            updateStatisticsValues()
        End If
        Return MyBase.RetrieveStatistics(statistics)
    End Function

    Public Overrides Function RetrieveStatistic(ByVal statistic As String) As String
        writer.WriteOther(getTimeNowString() + ": RetrieveStatistic: " + statistic.ToString() + System.Environment.NewLine)
        If Not statisticsUpdated Then
            updateStatisticsValues()
        End If
        Return MyBase.RetrieveStatistic(statistic)
    End Function
#End Region

#Region "UpdateStatistics"
    Public Overrides Sub UpdateStatistic(ByVal name As String, ByVal value As Object)
        ' Each update overload ignores its arguments and queries the device again, overwriting the
        ' stored device values.
        updateStatisticsValues()
    End Sub

    Public Overrides Sub UpdateStatistics(ByVal statistics As StatisticCategories, ByVal value As Object)
        updateStatisticsValues()
    End Sub

    Public Overrides Sub UpdateStatistics(ByVal statistics() As Statistic)
        updateStatisticsValues()
    End Sub
#End Region

End Class

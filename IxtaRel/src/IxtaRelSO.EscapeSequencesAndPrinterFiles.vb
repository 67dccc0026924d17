' Reads escape sequences, printer status text and the printer's stored file list, and keeps the
' service object's shared state in step with them. parseEscapeSequence dispatches on the
' terminator of an EscapeData. Formatting terminators change shared state such as currentFont,
' reverseVideo, scaleX/scaleY and textJustification. If text follows the terminator, that text is
' printed with PrintNormal and the earlier value is put back; if not, the change stays for later
' output. updateFilesLists asks the printer for its files, rebuilds the font and bitmap lists, and
' writes them to the registry through updateFilesInRegistry; updateFilesFromRegistry loads them
' back. ParsePrinterResponse turns printer status text into receipt properties and events while
' the device is enabled, and into a stored claimStatusException while it is not.
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports Microsoft.PointOfService.BasicServiceObjects

Partial Public Class IxtaRelSO
    Inherits PosPrinterBase

#Region "DorbeTra Specific Methods"

    ''' <summary>
    ''' Parse Escape Sequences.
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Private Sub parseEscapeSequence(ByVal data As EscapeData)

        ' Any exception from any branch is caught below and reported as an event and a log line,
        ' so bad escape data does not reach the caller.
        Try

            ' "E" passes the text after the terminator unchanged to DirectIO command 1.
            If (data.terminator = "E") Then
                DirectIO(0, 1, data.dataAfterTerminator)
            ElseIf (data.terminator = "fT") Then
                'Font Typeface
                Dim newFontNum As Integer = CInt(data.decimalData)
                ' Font numbers count from 1, so with three typefaces "2" selects index 1. Zero, a
                ' negative number or anything above the list length falls back to index 0. A
                ' non-numeric value makes CInt throw, which the outer Catch reports.
                If Not ((newFontNum > 0) And (newFontNum <= FontTypefaceList.Length)) Then
                    currentFont = FontTypefaceList(0)
                Else
                    currentFont = FontTypefaceList(newFontNum - 1)
                End If

            ElseIf (data.terminator = "rvC") Then
                'Reverse Video Color
                Dim oldReverseVideoSetting As Boolean = reverseVideo
                ' The new setting comes from data.enabled. If text follows, only that text uses it
                ' and the old setting comes back; with no text the new setting stays in force.
                reverseVideo = data.enabled
                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    reverseVideo = oldReverseVideoSetting
                End If
            ElseIf (data.terminator = "bC") Then
                'Bold Color
                Dim oldFont As String = currentFont

                ' Only names that contain an underscore are switched, with the part after the
                ' first underscore kept as the size suffix; other fonts leave currentFont as it
                ' is.
                If currentFont.Contains("_") Then
                    Dim suffix As String = currentFont.Split(New Char() {"_"})(1)
                    ' Example: with currentFont "@normal_24" and enabled true, newFont is
                    ' "@bold_24" and fBoldSize is "@bold_12"; with enabled false, both use
                    ' "@normal_".
                    Dim prefix As String = "@bold_"
                    If (Not data.enabled) Then
                        prefix = "@normal_"
                    End If
                    Dim newFont As String = prefix + suffix
                    Dim fBoldSize As String = prefix & 12

                    Dim newFontLoc As Integer = -1
                    Dim fBoldSizeLoc As Integer = -1
                    Dim probableBoldLoc As Integer = -1

                    Dim ii As Integer
                    ' An exact prefix-plus-suffix match wins and ends the scan. Otherwise the
                    ' prefix in size 12 is used, and last comes the last name containing the
                    ' prefix seen before the scan stopped.
                    For ii = 0 To FontTypefaceList.Length - 1
                        If FontTypefaceList(ii).Contains(prefix) Then
                            probableBoldLoc = ii
                        End If
                        If FontTypefaceList(ii).Equals(fBoldSize) Then
                            fBoldSizeLoc = ii
                        End If
                        If FontTypefaceList(ii).Equals(newFont) Then
                            newFontLoc = ii
                            Exit For
                        End If
                    Next ii

                    If newFontLoc > -1 Then
                        currentFont = FontTypefaceList(newFontLoc)
                    ElseIf fBoldSizeLoc > -1 Then
                        currentFont = FontTypefaceList(fBoldSizeLoc)
                    ElseIf probableBoldLoc > -1 Then
                        currentFont = FontTypefaceList(probableBoldLoc)
                    Else
                        ' No font carries the prefix, so currentFont is left unchanged and the
                        ' exception goes to the outer Catch.
                        If (data.enabled) Then
                            Throw New PosControlException("There are no bold fonts.")
                        Else
                            Throw New PosControlException("There are no normal fonts.")
                        End If
                    End If
                End If

                ' oldFont is put back after the trailing text even when the lookup found no
                ' replacement.
                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    currentFont = oldFont
                End If

            ElseIf (data.terminator = "C") Then
                'Font Scale
                Dim oldScaleX As Integer = scaleX
                Dim oldScaleY As Integer = scaleY
                ' Codes 1 to 4 set fixed x-by-y scales. Any other code leaves the scales as they
                ' are, but trailing text is still printed and the old scales are set again.
                If (data.decimalData = "1") Then
                    '1 x 1
                    setScales(1, 1)
                ElseIf (data.decimalData = "2") Then
                    '2 x 1
                    setScales(2, 1)
                ElseIf (data.decimalData = "3") Then
                    '1 x 2
                    setScales(1, 2)
                ElseIf (data.decimalData = "4") Then
                    '2 x 2
                    setScales(2, 2)
                End If



                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    setScales(oldScaleX, oldScaleY)
                End If
            ElseIf (data.terminator = "hC") Then
                'Font Horizontal Scale
                Dim oldScaleX As Integer
                oldScaleX = scaleX

                ' CInt throws on non-numeric data, and the value is passed on without a range
                ' check.
                setScaleX(CInt(data.decimalData))

                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    setScaleX(oldScaleX)
                End If

            ElseIf (data.terminator = "vC") Then
                'Font Vertical Scale
                Dim oldScaleY As Integer
                oldScaleY = scaleY

                setScaleY(CInt(data.decimalData))

                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    setScaleY(oldScaleY)
                End If

            ElseIf (data.terminator = "cA") Then
                'Center Alignment
                Dim oldTextJustification As String = textJustification
                ' Justification is held as a code string: "11" for left, "12" for centre and "13"
                ' for right. The three alignment branches differ only in this code.
                textJustification = "12"

                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    textJustification = oldTextJustification
                End If
            ElseIf (data.terminator = "lA") Then
                'Left Alignment
                Dim oldTextJustification As String = textJustification
                textJustification = "11"

                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    textJustification = oldTextJustification
                End If
            ElseIf (data.terminator = "rA") Then
                'Right Alignment
                Dim oldTextJustification As String = textJustification
                textJustification = "13"

                If (data.dataAfterTerminator.Length > 0) Then
                    PrintNormal(PrinterStation.Receipt, data.dataAfterTerminator)
                    textJustification = oldTextJustification
                End If
            ElseIf (data.terminator.EndsWith("P")) Then
                'Cut Paper
                Dim percentage As Integer = 100
                ' Any terminator ending in "P" cuts. Empty data cuts at 100 percent and a number
                ' cuts at that percentage. Non-numeric data fails TryParse, so no cut is made.
                If (data.decimalData = "" OrElse Int32.TryParse(data.decimalData, percentage)) Then
                    CutPaper(percentage)
                End If
            ElseIf (data.terminator = "B") Then
                'Print Bitmap
                Dim bitmapNumber As Integer = 1
                ' The number is mapped to a name through bitmapNumbers, and the name is then found
                ' in bitmapNames. If the name is not in the list, newIndex stays 0 and the first
                ' bitmap is printed. Non-numeric data prints nothing.
                If (Int32.TryParse(data.decimalData, bitmapNumber)) Then
                    Dim name As String = bitmapNumbers(bitmapNumber)
                    Dim newIndex As Integer = 0
                    Dim ii As Integer
                    For ii = 0 To bitmapNames.Count - 1
                        If (name.Equals(bitmapNames(ii))) Then
                            newIndex = ii
                            Exit For
                        End If
                    Next

                    Dim width As Integer = 0
                    If bitmapComments(newIndex).StartsWith("WWA:") Then
                        ' The comment is split on single spaces after "WWA:" is removed, and
                        ' token 0 is ignored. So "WWA: 40 c d" gives "", "40", "c" and "d": width
                        ' = 40 in dots, converted to MapMode, with alignment = -2. Fewer than four
                        ' tokens throws IndexOutOfRange, which the outer Catch reports.
                        Dim commentArray() As String = bitmapComments(newIndex).Replace("WWA:", "").Split(" ")
                        ' If the width token is not numeric, nothing is printed.
                        If Int32.TryParse(commentArray(1), width) Then
                            ' Alignment stays -1 unless the third token is "c" (-2) or "r" (-3).
                            Dim alignment As Integer = -1
                            If commentArray(2) = "c" Then
                                alignment = -2
                            ElseIf commentArray(2) = "r" Then
                                alignment = -3
                            End If
                            ' The unit letter picks the unit of the given width: "d" for dots, "e"
                            ' for English, "m" for metric, and any other letter for twips. The
                            ' width is then converted into the current MapMode.
                            If commentArray(3) = "d" Then
                                width = LDS2POSUnitConverter.POSToPOS(width, Microsoft.PointOfService.MapMode.Dots, MapMode)
                            ElseIf commentArray(3) = "e" Then
                                width = LDS2POSUnitConverter.POSToPOS(width, Microsoft.PointOfService.MapMode.English, MapMode)
                            ElseIf commentArray(3) = "m" Then
                                width = LDS2POSUnitConverter.POSToPOS(width, Microsoft.PointOfService.MapMode.Metric, MapMode)
                            Else
                                width = LDS2POSUnitConverter.POSToPOS(width, Microsoft.PointOfService.MapMode.Twips, MapMode)
                            End If
                            PrintBitmap(PageModeStation, bitmapNames(newIndex), width, alignment)
                        End If
                    Else
                        ' A bitmap whose comment has no "WWA:" prefix is printed with width -11
                        ' and alignment -1.
                        PrintBitmap(PageModeStation, bitmapNames(newIndex), -11, -1)
                    End If
                End If
            ElseIf (data.terminator = "tL") Then
                ' The logo branches print the stored logo text and ignore any data after the
                ' terminator.
                PrintNormal(PrinterStation.Receipt, topLogo)
            ElseIf (data.terminator = "bL") Then
                PrintNormal(PrinterStation.Receipt, bottomLogo)
            ElseIf (data.terminator = "R") Then
                ' The payload is a run of fields that each start with a letter, in the order s, h,
                ' w, a, t, d, and each value runs up to the next letter. Example:
                ' "s101h50w2a1t2d12345;" gives symbology 101, height 50, width 2, alignment 1,
                ' text position 2 and data "12345". The last character of the payload is never
                ' part of the data.
                Dim values As String = data.dataAfterTerminator
                Dim sym As String = values.Substring(values.IndexOf("s") + 1, values.IndexOf("h") - values.IndexOf("s") - 1)
                values = values.Substring(values.IndexOf("h"))
                Dim height As String = values.Substring(1, values.IndexOf("w") - 1)
                values = values.Substring(values.IndexOf("w"))
                Dim width As String = values.Substring(1, values.IndexOf("a") - 1)
                values = values.Substring(values.IndexOf("a"))
                Dim alignment As String = values.Substring(1, values.IndexOf("t") - 1)
                values = values.Substring(values.IndexOf("t"))
                Dim textPosition As String = values.Substring(1, values.IndexOf("d") - 1)
                values = values.Substring(values.IndexOf("d"))
                Dim barCodeData As String = values.Substring(1, values.Length - 2)

                ' A missing field letter makes Substring throw, and a non-numeric field makes
                ' Convert.ToInt32 throw; both go to the outer Catch.
                PrintBarCode(PrinterStation.Receipt, barCodeData, Convert.ToInt32(sym), Convert.ToInt32(height), Convert.ToInt32(width), Convert.ToInt32(alignment), Convert.ToInt32(textPosition))

            End If
        Catch ex As Exception
            ' The full exception text is sent to the application as DirectIO event 5 and also
            ' written to the log.
            QueueEvent(New DirectIOEventArgs(5, 0, ex.ToString()))
            writer.WriteOther(getTimeNowString() & ": Exception in ParseEscapeSequence: " & ex.ToString() & Environment.NewLine)
        End Try

    End Sub

    ''' <summary>
    ''' This has been replaced.  This does not use bitmapIndex like its replacement.  The replacement function takes in an EscapeData object.
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Private Sub parseEscapeSequence(ByVal data As [String])
        Throw New Exception("This function has been replaced.  This does not use bitmapIndex like its replacement.  The replacement function takes in an EscapeData object.")
    End Sub

    ''' <summary>
    ''' Rebuilds the printer's font and bitmap lists from its reply and saves them to the registry.
    ''' Returns the bitmap names in a DirectIOData with 0.
    ''' </summary>
    Private Function updateFilesLists() As DirectIOData
        writer.WriteOther(getTimeNowString() & ": updateFilesLists" & Environment.NewLine)
        ' In-line printing is paused during the query, and the start time is stamped again and the
        ' usual timeout restored before returning, so the in-line idle time counts from the end.
        timeOfLastInLine = System.Environment.TickCount
        inLineTransactionTimeout = pauseInLineTransactionTimeout
        ' The reply is split into records on ">". A record containing "<" has its name before the
        ' "<", comma field 1 as the comment and comma field 2 as the type. Example: "logo1<x,WWA:
        ' 40 c d,graphic" adds bitmap "logo1" with comment "WWA: 40 c d".
        Dim result As String = DirectIO(0, 2, "1000:^D341)").Object.ToString

        Dim resultArray() As String = result.Split(">")

        'add bitmapped fonts to FontTypefaceList
        Dim fontList As New List(Of String)
        ' New lists are created, so entries from an earlier call are dropped rather than added to.
        bitmapNames = New List(Of String)
        bitmapComments = New List(Of String)
        Dim ii As Integer
        For ii = 0 To resultArray.Length - 1
            If resultArray(ii).Contains("<") Then
                ' A record with fewer than three comma fields throws on innerArray(2) and is
                ' skipped; records that are neither fonts nor graphics are ignored.
                Try
                    Dim innerArray() As String = resultArray(ii).Split(",")
                    If innerArray(2).Contains("bitmapped font") Then
                        fontList.Add(resultArray(ii).Split("<")(0))
                    ElseIf innerArray(2).Contains("graphic") Then
                        bitmapNames.Add(resultArray(ii).Split("<")(0))
                        bitmapComments.Add(innerArray(1))
                    End If
                Catch ex As Exception
                    'do nothing.. an error occurred
                End Try
            End If
        Next
        ' FontTypefaceList now holds only the bitmapped fonts found in this reply.
        Properties.FontTypefaceList = fontList.ToArray()

        ' This call must come after the lists are rebuilt, because it saves FontTypefaceList,
        ' bitmapNames and bitmapComments as they stand.
        updateFilesInRegistry()

        Dim returnValue As New DirectIOData(0, bitmapNames)

        timeOfLastInLine = System.Environment.TickCount
        inLineTransactionTimeout = usualInLineTransactionTimeout
        Return returnValue
    End Function

    ''' <summary>
    ''' This resets the rotation.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub resetRotation()
        writer.WriteOther(getTimeNowString() & ": resetRotation" & Environment.NewLine)
        rotation = 0
        includeBarCodesInRotation = False
        includeBitmapsInRotation = False
    End Sub

    ''' <summary>
    ''' This clears any bitmaps created.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub clearTemporaryImages()
        writer.WriteOther(getTimeNowString() & ": clearTemporaryImages" & Environment.NewLine)
        ' Temporary images are named temp0 up to temp(temporaryImageCount - 1). The count is
        ' reset only after every delete has run, so a throw partway through leaves it unchanged.
        For ii As Integer = 0 To temporaryImageCount - 1
            writer.WriteOther(getTimeNowString() & ": clearTemporaryImages: ^D342)temp" & ii.ToString() & Environment.NewLine)
            DirectIO(0, 1, "^D342)temp" & ii.ToString())
        Next
        temporaryImageCount = 0
    End Sub

    ''' <summary>
    ''' Set the size of the Page Mode Area.
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Public Sub setPageModeArea(ByVal x As Integer, ByVal y As Integer)
        writer.WriteOther(getTimeNowString() + ": setPageModeArea: " + x.ToString() + "," + y.ToString() + Environment.NewLine)
        ' x and y are stored unchanged as a Point; no unit conversion happens here.
        Properties.PageModeArea = New System.Drawing.Point(x, y)
    End Sub

    ''' <summary>
    ''' Turn a bitmap to a byte array.
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ImageToByte(ByVal img As System.Drawing.Image) As Byte()
        ' ImageConverter returns the image encoded as a saved image file, not raw pixel rows.
        Dim imageConverter As New System.Drawing.ImageConverter
        Return DirectCast(imageConverter.ConvertTo(img, GetType(Byte())), Byte())
    End Function

    ''' <summary>
    ''' Turn a bitmap into a 1 bpp array of bytes.
    ''' </summary>
    ''' <param name="bitmap"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ImageToByte(ByVal bitmap As System.Drawing.Bitmap) As Byte()
        ' A bitmap that is already 1 bpp is encoded directly; any other format is first copied
        ' into a 1 bpp bitmap by Clone.
        If bitmap.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
            Return ImageToByte(DirectCast(bitmap, System.Drawing.Image))
        End If

        Dim rect As New System.Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height)
        ' The Using block disposes the converted copy once its bytes are taken; the caller's
        ' bitmap is not changed.
        Using clone As System.Drawing.Bitmap = bitmap.Clone(rect, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
            Return ImageToByte(DirectCast(clone, System.Drawing.Image))
        End Using
    End Function

    ''' <summary>
    ''' Set the Horizontal Scale for Font
    ''' </summary>
    ''' <param name="newScale"></param>
    ''' <remarks></remarks>
    Private Sub setScaleX(ByVal newScale As Integer)
        scaleX = newScale
    End Sub

    ''' <summary>
    ''' Set the Vertical Scale for Font
    ''' </summary>
    ''' <param name="newScale"></param>
    ''' <remarks></remarks>
    Private Sub setScaleY(ByVal newScale As Integer)
        scaleY = newScale
    End Sub

    ''' <summary>
    ''' Set the Horizontal and Vertical Scales for Font
    ''' </summary>
    ''' <param name="newScaleX"></param>
    ''' <param name="newScaleY"></param>
    ''' <remarks></remarks>
    Private Sub setScales(ByVal newScaleX As Integer, ByVal newScaleY As Integer)
        setScaleX(newScaleX)
        setScaleY(newScaleY)
    End Sub

    ''' <summary>
    ''' Parse the response from the printer.
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Private Sub ParsePrinterResponse(ByVal response As String)
        writer.WriteOther(getTimeNowString() & ": ParsePrinterResponse: " & response & Environment.NewLine)

        ' Each status phrase is tested on its own, so one response can trigger several branches,
        ' and the later branch wins. For example, "READY" together with "STOCK OUT" ends with
        ' RecEmpty True and State Error.
        If DeviceEnabled Then

            ' "INPUT 1" marks paper near end. The READY and STOCK OUT branches set RecNearEnd from
            ' the same test again, so the flag always matches the latest response.
            If response.Contains("INPUT 1") Then
                Properties.CapRecNearEndSensor = True
                Properties.RecNearEnd = True
            End If

            If response.Contains("READY") Then
                If (Not response.Contains("INPUT 1")) Then
                    Properties.CapRecNearEndSensor = True
                    Properties.RecNearEnd = False
                Else
                    Properties.CapRecNearEndSensor = True
                    Properties.RecNearEnd = True
                End If
                Properties.CapRecEmptySensor = True
                Properties.RecEmpty = False
                Properties.State = ControlState.Idle
                QueueEvent(New StatusUpdateEventArgs(1001))
            End If

            If response.Contains("STOCK OUT") Then
                If (Not response.Contains("INPUT 1")) Then
                    Properties.CapRecNearEndSensor = True
                    Properties.RecNearEnd = False
                Else
                    Properties.CapRecNearEndSensor = True
                    Properties.RecNearEnd = True
                End If
                ' The covered-distance count starts again from 0 when stock runs out.
                distanceCovered = 0
                Properties.CapRecEmptySensor = True
                Properties.RecEmpty = True
                Properties.State = ControlState.Error
                QueueEvent(New StatusUpdateEventArgs(24))
            End If

            ' In async mode these faults become a recoverable device error event with a retry
            ' response. Otherwise the exception reaches the caller, and the firmware check below
            ' is skipped for that response.
            If response.Contains("STOCK JAMMED") OrElse response.Contains("CUTTER ERROR") OrElse response.Contains("CUTTER JAMMED") OrElse response.Contains("CUTTER INOPERATIVE") OrElse response.Contains("PRESENTER ERROR") Then
                Properties.State = ControlState.Error
                If AsyncMode Then
                    Properties.ErrorLevel = PrinterErrorLevel.Recoverable
                    Properties.ErrorString = "Error Detected in Printer Response, """ + response + """"
                    Properties.ErrorStation = PrinterStation.Receipt
                    QueueEvent(New Microsoft.PointOfService.DeviceErrorEventArgs(ErrorCode.Failure, 0, ErrorLocus.Output, ErrorResponse.Retry))
                Else
                    Throw New PosControlException("Error Detected in Printer Response, """ + response + """")
                End If
            End If

            If firmwareUpdateInProgress Then
                ' Either phrase ends the update only while the flag is set. Clearing the flag
                ' means the completion event is queued only once.
                If response.Contains("PRESENTER DONE") OrElse response.Contains("RESTARTED") Then
                    QueueEvent(New DirectIOEventArgs(12, 0, "Firmware Update Complete"))
                    writer.WriteOther(getTimeNowString() & ": Firmware Update Complete" & Environment.NewLine)
                    firmwareUpdateInProgress = False
                End If
            End If

        Else
            ' While the device is disabled, events are not queued; the code starts at 114 and adds
            ' one bit per fault class. "STOCK OUT" adds 128, "STOCK JAMMED" 256, "PRESENTER ERROR"
            ' 512 and any cutter fault 1024. Example: "STOCK OUT" with "CUTTER JAMMED" gives 1266
            ' and the text "STOCK OUT, CUTTER ERROR".
            Dim result As Integer = 114
            Dim textResponse As String = ""
            If response.Contains("READY") Then
                Properties.State = ControlState.Idle
            End If

            If response.Contains("STOCK OUT") Then
                Properties.State = ControlState.Error
                result += (1 << 7)
                textResponse += "STOCK OUT"
            End If

            If response.Contains("STOCK JAMMED") Then
                Properties.State = ControlState.Error
                result += (1 << 8)
                If (textResponse.Length > 0) Then
                    textResponse += ", "
                End If
                textResponse += "STOCK JAMMED"
            End If

            If response.Contains("PRESENTER ERROR") Then
                Properties.State = ControlState.Error
                result += (1 << 9)
                If (textResponse.Length > 0) Then
                    textResponse += ", "
                End If
                textResponse += "PRESENTER ERROR"
            End If

            If response.Contains("CUTTER ERROR") OrElse response.Contains("CUTTER JAMMED") OrElse response.Contains("CUTTER INOPERATIVE") Then
                Properties.State = ControlState.Error
                result += (1 << 10)
                If (textResponse.Length > 0) Then
                    textResponse += ", "
                End If
                textResponse += "CUTTER ERROR"
            End If

            ' This runs on every disabled-state response and replaces any earlier value, even with
            ' no fault found (code 114, empty text).
            claimStatusException = New PosControlException(textResponse, CType(result, Microsoft.PointOfService.ErrorCode))
        End If
    End Sub


    ''' <summary>
    ''' This updates the registry with the files and fonts.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub updateFilesInRegistry()

        writer.WriteOther(getTimeNowString() & ": updateFilesInRegistry: " & Environment.NewLine)

        Dim D200 As String = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\TelviVel\" + DevicePath & "\" & serialNum, "D200", ""))
        D200 = getD200FromConfigurationProperties()
        ' Nothing is replaced by an empty string so that the later SetValue always writes a
        ' string.
        If D200 Is Nothing Then
            D200 = ""
        End If

        Try
            ' Deleting the device-path key removes the subkeys for every serial number under it. A
            ' failure here, such as the key not existing, is ignored.
            My.Computer.Registry.CurrentUser.DeleteSubKeyTree("TelviVel\" + DevicePath)
        Catch ex As Exception
            'do nothing.
        End Try


        ' The format is fonts, "::", bitmap names, "::", comments, each list joined by commas.
        ' Example: fonts A and B with bitmap "logo" and comment "WWA: 40 c d" give
        ' "A,B::logo::WWA: 40 c d". Three empty lists give "::::".
        Dim filesValue As String = ""
        Dim ii As Integer
        For ii = 0 To FontTypefaceList.Length - 1
            filesValue += FontTypefaceList(ii)
            If ii < FontTypefaceList.Length - 1 Then
                filesValue += ","
            End If
        Next
        filesValue += "::"
        For ii = 0 To bitmapNames.Count - 1
            filesValue += bitmapNames(ii)
            If ii < bitmapNames.Count - 1 Then
                filesValue += ","
            End If
        Next
        filesValue += "::"
        For ii = 0 To bitmapComments.Count - 1
            filesValue += bitmapComments(ii)
            If ii < bitmapComments.Count - 1 Then
                filesValue += ","
            End If
        Next

        ' SetValue creates the key again, since it was deleted above.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\TelviVel\" + DevicePath & "\" & serialNum, "Files", filesValue)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\TelviVel\" + DevicePath & "\" & serialNum, "D200", D200)
        ' The configuration properties are applied again from the same D200 value that was just
        ' saved.
        setConfigurationPropertiesFromD200(D200)
    End Sub


    ''' <summary>
    ''' This updates the files from the registry.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub updateFilesFromRegistry()
        writer.WriteOther(getTimeNowString() & ": updateFilesFromRegistry" & Environment.NewLine)
        ' Registry.GetValue returns Nothing when the key is absent and the default "" when only
        ' the value is missing.
        Dim result As String = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\TelviVel\" + DevicePath & "\" & serialNum, "Files", ""))
        ' In VB, comparing a String with Nothing treats Nothing as empty, so an empty value as
        ' well as a missing one leads to an empty value being written.
        If result = Nothing Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\TelviVel\" + DevicePath & "\" & serialNum, "Files", "")
            result = ""
        End If

        ' Values of four characters or fewer, such as "::::" from empty lists, are skipped. "::"
        ' is replaced by character 31 so that a single-character Split can cut the value into
        ' fonts, names and comments.
        If (result.Length > 4) Then
            Dim sections() As String = result.Replace("::", ChrW(31)).Split(ChrW(31))
            Dim rawFontTypeFaceArray() As String = sections(0).Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Properties.FontTypefaceList = rawFontTypeFaceArray
            Dim rawGraphicFiles() As String = sections(1).Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim ii As Integer
            For ii = 0 To rawGraphicFiles.Length - 1
                ' Names are added to the existing bitmapNames, so entries already there stay.
                bitmapNames.Add(rawGraphicFiles(ii))
            Next
            ' Empty comments are kept, so each name takes the comment at its own index.
            Dim rawComments() As String = sections(2).Split(",".ToCharArray())
            ' The loop runs over the number of names, so extra comments are ignored.
            For ii = 0 To rawGraphicFiles.Length - 1
                bitmapComments.Add(rawComments(ii))
            Next

        End If
    End Sub

    ''' <summary>
    ''' Returns true only when the stored Files value is longer than seven characters. "::::" (4)
    ''' returns false and "Font1::::" (9) returns true. A missing key gives Nothing, which is
    ''' treated as empty and returns false.
    ''' </summary>
    Public Function doesFilesRegistryExist() As Boolean
        writer.WriteOther(getTimeNowString() & ": doesFilesRegistryExist" & Environment.NewLine)
        Dim result As String = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\TelviVel\" + DevicePath & "\" & serialNum, "Files", ""))
        If result Is Nothing Then
            result = ""
        End If
        Return (result.Length > 7)
    End Function
#End Region

End Class

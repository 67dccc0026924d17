' Turns POS barcode and ruled-line requests into entries on the shared LDS2 script, converting POS
' sizes and positions into LDS2 units along the way. PrintBarCode picks a rotation and finds the
' anchor point, either from the page-mode print area or from the transaction page position and
' alignment. It then adds a barcode entry specific to the symbology, plus optional human-readable
' text, and grows the transaction page. DrawRuledLine splits a position list and hands each entry
' to DrawOneLine, which emits one or more rectangles for the line style and returns the line's
' extent along Y so the caller can grow the transaction page. Both public methods take the
' asyncModeMutex in synchronous mode or reserve an output ID in asynchronous mode, and release it
' in a Finally block. They read and update shared state such as TransactionPagePosition,
' TransactionPageSize, rotation and the inline-transaction flags.
Option Strict Off
Option Explicit On
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports System.Drawing

Partial Public Class IxtaRelSO
    Inherits PosPrinterBase

#Region "Device Overridden Methods"

#Region "Output Methods"

    ''' <summary>
    ''' Places one barcode in the script. In page mode the anchor comes from the rotated cursor and
    ''' ignores alignment. In transaction mode, alignment -1, -2 and -3 anchor the symbol at the
    ''' left edge, the centre and the right edge of the transaction page, and any other alignment
    ''' value leaves X at 0.
    ''' </summary>
    Public Overrides Sub PrintBarCode(ByVal station As PrinterStation, ByVal data As String, ByVal symbology As BarCodeSymbology, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textPosition As BarCodeTextPosition)
        ' The log entry is written before any lock is taken, so a call that then waits on the
        ' mutex is already recorded.
        writer.WriteOther(getTimeNowString() & ": PrintBarCode: " & data.ToString() & "," & symbology.ToString() & "," & height.ToString() & "," & width.ToString() & "," & alignment.ToString() & "," & textPosition.ToString() & Environment.NewLine)
        ' widthX collects the per-character weights used for Codabar, and widthDots is the
        ' whole-dot module width that the linear symbologies derive from their weights.
        Dim newData As String = "", outputID As Integer = -1, widthX As Integer, widthDots As Integer
        Dim X, Y As Single, widthLDS2, heightLDS2 As Single
        Try
            ' In synchronous mode the mutex is held for the whole call. In asynchronous mode an
            ' output ID is taken instead. The Finally block always undoes whichever was taken,
            ' even when an exception is passed on to the caller. Script entries added before
            ' such an exception stay in place.
            If Not AsyncMode Then asyncModeMutex.WaitOne() Else outputID = incrementAndGetOutputIDSemaphored()
            timeOfLastInLine = Environment.TickCount
            ' inLineTemp records the inline mode for this call. An inline-mode call opens an
            ' inline transaction first when none is active, and the inLineAndTransaction branches
            ' below then shift the placement.
            inLineTemp = inLineMode : If inLineTemp AndAlso Not inLineAndTransaction Then startInLineTransaction()
            ' Only page mode and transaction mode add anything to the script. In any other state
            ' the call just takes and releases the lock and updates the timestamps.
            If (inPageMode) Or (inTransactionMode) Then
                Dim thisBarCodesRotation As Integer = 0
                ' The symbology branches below overwrite heightLDS2 with the same conversion.
                ' widthLDS2 and heightLDS2 are later used to offset the human-readable text.
                heightLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, height) : widthLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, width) : X = 0 : Y = 0
                newData = data
                ' With includeBarCodesInRotation the symbol follows the general rotation.
                ' Otherwise only RotateSpecial counts: Left90 maps to 90, Right90 to 270 and
                ' Rotate180 to 180 degrees, and any other value keeps 0.
                If includeBarCodesInRotation Then
                    thisBarCodesRotation = rotation
                Else
                    If RotateSpecial = PrinterRotation.Left90 Then
                        thisBarCodesRotation = 90
                    ElseIf RotateSpecial = PrinterRotation.Right90 Then
                        thisBarCodesRotation = 270
                    ElseIf RotateSpecial = PrinterRotation.Rotate180 Then
                        thisBarCodesRotation = 180
                    End If
                End If
                If inPageMode Then
                    ' X is the rotated cursor plus the print area's left edge. Y is the rotated
                    ' cursor plus the print area's top, passed through FromTopToFromBottom against
                    ' the page area's Y before conversion.
                    X = LDS2POSUnitConverter.ToLDS2Units(Me, rotatedX + PageModePrintArea.X) : Y = LDS2POSUnitConverter.ToLDS2Units(Me, CInt(LDS2POSUnitConverter.FromTopToFromBottom(rotatedY + PageModePrintArea.Y, PageModeArea.Y)))
                ElseIf inTransactionMode Then
                    ' The page width is held in dots, hence ToLDS2UnitsFrom with MapMode.Dots.
                    ' Left alignment starts X at 0, centre at half the page width and right at the
                    ' full page width.
                    If alignment = -1 Then
                        X = 0
                    ElseIf alignment = -2 Then
                        X = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, TransactionPageSize.Width, MapMode.Dots) / 2
                    ElseIf alignment = -3 Then
                        X = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, TransactionPageSize.Width, MapMode.Dots)
                    End If
                    ' The symbol's Y is the current transaction position less the barcode height,
                    ' before the per-rotation corrections below are applied.
                    Y = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, TransactionPagePosition, MapMode.Dots) - LDS2POSUnitConverter.ToLDS2Units(Me, height)
                    ' For each rotation, these corrections shift the anchor so that the aligned
                    ' edge of the rotated symbol, and room for its text, land where the alignment
                    ' asks. Example at 0 degrees, centred: with a converted page width of 600 and
                    ' a barcode width of 200, X = 300 - 100 = 200.
                    If thisBarCodesRotation = 0 Then
                        If textPosition = BarCodeTextPosition.Above Then Y -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        If alignment = -1 Then
                        ElseIf alignment = -2 Then
                            X -= LDS2POSUnitConverter.ToLDS2Units(Me, width) / 2
                        ElseIf alignment = -3 Then
                            X -= LDS2POSUnitConverter.ToLDS2Units(Me, width)
                        End If
                    ElseIf thisBarCodesRotation = 90 Then
                        ' At 90 degrees width and height trade places in the placement: Y gives
                        ' back the height it lost and drops by the width instead. X moves right by
                        ' the full height for left alignment or by half of it for centre
                        ' alignment.
                        Y += LDS2POSUnitConverter.ToLDS2Units(Me, height) : Y -= LDS2POSUnitConverter.ToLDS2Units(Me, width)
                        If alignment = -1 Then
                            X += LDS2POSUnitConverter.ToLDS2Units(Me, height)
                            If textPosition = BarCodeTextPosition.Above Then X += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        ElseIf alignment = -2 Then
                            X += LDS2POSUnitConverter.ToLDS2Units(Me, height) / 2
                            If textPosition = BarCodeTextPosition.Above Then
                                X += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing) / 2
                            ElseIf textPosition = BarCodeTextPosition.Below Then
                                X -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing) / 2
                            End If
                        ElseIf alignment = -3 Then
                            If textPosition = BarCodeTextPosition.Below Then X -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        End If
                    ElseIf thisBarCodesRotation = 180 Then
                        Y += LDS2POSUnitConverter.ToLDS2Units(Me, height)
                        If textPosition = BarCodeTextPosition.Below Then Y -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        If alignment = -1 Then X += LDS2POSUnitConverter.ToLDS2Units(Me, width)
                        If alignment = -2 Then X += LDS2POSUnitConverter.ToLDS2Units(Me, width) / 2
                        If alignment = -3 Then
                        End If
                    ElseIf thisBarCodesRotation = 270 Then
                        Y += LDS2POSUnitConverter.ToLDS2Units(Me, height)
                        If alignment = -1 Then
                            If textPosition = BarCodeTextPosition.Below Then X += LDS2POSUnitConverter.ToLDS2Units(Me, CInt(RecLineSpacing * 1.4))
                        ElseIf alignment = -2 Then
                            X -= LDS2POSUnitConverter.ToLDS2Units(Me, height) / 2
                            If textPosition = BarCodeTextPosition.Above Then
                                X -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing) / 2
                            ElseIf textPosition = BarCodeTextPosition.Below Then
                                X += LDS2POSUnitConverter.ToLDS2Units(Me, CInt(RecLineSpacing * 1.4)) / 2
                            End If
                        ElseIf alignment = -3 Then
                            X -= LDS2POSUnitConverter.ToLDS2Units(Me, height)
                            If textPosition = BarCodeTextPosition.Above Then X -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        End If
                    End If
                    ' In an inline transaction, Y is pushed back by the symbol's extent. That
                    ' extent is the height at 0 and 180 degrees, plus a line spacing when text is
                    ' shown, or the width at 90 and 270 degrees.
                    If inLineAndTransaction Then
                        If thisBarCodesRotation = 0 Then
                            Y += LDS2POSUnitConverter.ToLDS2Units(Me, height)
                            If textPosition = BarCodeTextPosition.Above OrElse textPosition = BarCodeTextPosition.Below Then Y += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        ElseIf thisBarCodesRotation = 90 Then
                            Y += LDS2POSUnitConverter.ToLDS2Units(Me, width)
                        ElseIf thisBarCodesRotation = 180 Then
                            Y += LDS2POSUnitConverter.ToLDS2Units(Me, height)
                            If textPosition = BarCodeTextPosition.Above OrElse textPosition = BarCodeTextPosition.Below Then Y += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        ElseIf thisBarCodesRotation = 270 Then
                            Y += LDS2POSUnitConverter.ToLDS2Units(Me, width)
                        End If
                    End If
                End If
                ' Only the low nine bits are compared for the two 2D branches. The full symbology
                ' value is passed to the LDS2POSBarCodeConverter helpers, which read dimensions,
                ' scales and options from it.
                Dim symbologyMask As Integer = &H1FF
                If symbology = BarCodeSymbology.Codabar Then
                    ' Only uppercase A, B, C and D are stripped, and only for the human-readable
                    ' text; the barcode itself receives the unchanged data.
                    newData = data.Replace("A", "").Replace("B", "").Replace("C", "").Replace("D", "")
                    widthX = 0
                    ' Each character adds a weight of 25 if it is A to D or one of . / : +, and 22
                    ' otherwise. Example: "A123B" gives 25 + 22 + 22 + 22 + 25 = 116, and a width
                    ' of 600 dots yields 600 / 116 = 5.17, stored as a module width of 5.
                    For D As Integer = 0 To data.Length - 1
                        If data.Chars(D) = "A"c Or data.Chars(D) = "B"c Or data.Chars(D) = "C"c Or data.Chars(D) = "D"c Or data.Chars(D) = "."c Or data.Chars(D) = "/"c Or data.Chars(D) = ":"c Or data.Chars(D) = "+"c Then
                            widthX += 25
                        Else
                            widthX += 22
                        End If
                    Next D
                    ' Assigning the division to an Integer rounds it to the nearest whole dot. A
                    ' result below 1, as from a very narrow requested width, is raised to 1.
                    widthDots = LDS2POSUnitConverter.POSToDots(width, MapMode) / widthX
                    If widthDots < 1 Then widthDots = 1
                    heightLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, height)
                    Const labelsOFF As String = "5:2"
                    script.AddBarCode(data, X, Y, "@codabar", CStr(widthDots), CStr(heightLDS2), labelsOFF, "", thisBarCodesRotation, "")
                ElseIf symbology = BarCodeSymbology.Code128 Then
                    ' The converted text is drawn with automatic code-set selection, while the
                    ' human-readable string is built from the original data. The module size stays
                    ' a Single here, so it is neither rounded nor raised to 1 as in the other
                    ' linear branches.
                    newData = LDS2POSBarCodeConverter.Code128HumanReadable(data)
                    Dim text As String = LDS2POSBarCodeConverter.POSToLDS2Code128(data)
                    Dim moduleDots As Single = LDS2POSUnitConverter.POSToDots(width, MapMode) / LDS2POSBarCodeConverter.DotsOfCode128Data(data)
                    heightLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, height)
                    script.AddBarCode(text, X, Y, "@code128auto", CStr(moduleDots), CStr(heightLDS2), "", "", thisBarCodesRotation, "")
                ElseIf symbology = BarCodeSymbology.Code128Parsed Then
                    newData = LDS2POSBarCodeConverter.Code128HumanReadable(data)
                    ' A barcode is added only when the data begins with a {A, {B or {C selector.
                    ' For other data no barcode is added, but the human-readable text set just
                    ' above can still be added by the text step.
                    If data.StartsWith("{A") Or data.StartsWith("{B") Or data.StartsWith("{C") Then
                        Dim text As String = LDS2POSBarCodeConverter.POSToLDS2Code128(data)
                        Dim moduleDots As Single = LDS2POSUnitConverter.POSToDots(width, MapMode) / LDS2POSBarCodeConverter.DotsOfCode128Data(data)
                        heightLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, height)
                        script.AddBarCode(text, X, Y, "@code128", CStr(moduleDots), CStr(heightLDS2), "", "", thisBarCodesRotation, "")
                    End If
                ElseIf symbology = BarCodeSymbology.Code39 Then
                    newData = data.Replace("*", "")
                    ' The asterisks are removed, and two characters are counted back for them,
                    ' each character weighted 13. Example: "*123*" gives 3 + 2 = 5 characters, or
                    ' 65 units, so 650 dots yield a module width of 10.
                    Dim len As Integer = data.Replace("*", "").Length + 2
                    Dim widthLDS2w As Integer = len * 13
                    widthDots = LDS2POSUnitConverter.POSToDots(width, MapMode) / widthLDS2w : If widthDots < 1 Then widthDots = 1
                    heightLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, height)
                    Const labelsOFF As String = "2:1"
                    script.AddBarCode(data.Replace("*", ""), X, Y, "@code39", CStr(widthDots), CStr(heightLDS2), labelsOFF, "", thisBarCodesRotation, "")
                ElseIf symbology = BarCodeSymbology.Itf Then
                    Dim Len As Integer = data.Length
                    ' An odd digit count is rounded up to the next even one, and then 7 units per
                    ' digit plus 8 are counted. Example: "12345" counts as 6 digits, giving 6 * 7
                    ' + 8 = 50, so 500 dots yield a module width of 10.
                    If Len Mod 2 = 1 Then Len += 1
                    Dim widthLDS2w As Integer = Len * 7 + 8
                    widthDots = LDS2POSUnitConverter.POSToDots(width, MapMode) / widthLDS2w : If widthDots < 1 Then widthDots = 1
                    heightLDS2 = LDS2POSUnitConverter.ToLDS2Units(Me, height)
                    script.AddBarCode(data, X, Y, "@i25", CStr(widthDots), CStr(heightLDS2), "2:1", "", thisBarCodesRotation, "")
                ElseIf (symbology And symbologyMask) = &HCB Then
                    ' newData is cleared, so the text step adds no human-readable text for this
                    ' symbology.
                    newData = ""
                    Dim dimensions As String = ""
                    Dim moduleSize As String = "4"
                    Dim encodingScheme As String = "auto"
                    ' Values above &H1F5 supply explicit dimensions and an encoding scheme. Unless
                    ' both dimensions are positive, the dimensions stay empty and the module size
                    ' stays 4.
                    If symbology > &H1F5 Then
                        Dim leftDimension As Integer = LDS2POSBarCodeConverter.DataMatrixLeftDimension(symbology)
                        Dim rightDimension As Integer = LDS2POSBarCodeConverter.DataMatrixRightDimension(symbology)
                        encodingScheme = LDS2POSBarCodeConverter.DataMatrixEncodingScheme(symbology)
                        If (leftDimension > 0 And rightDimension > 0) Then
                            dimensions = leftDimension.ToString & "X" & rightDimension.ToString
                            Dim p As Integer = 4
                            ' The module size is the width in dots divided by the right dimension.
                            ' When width is not positive, it is the height in dots divided by the
                            ' left dimension instead. Example: 200 dots wide with a right
                            ' dimension of 20 gives a module size of 10.
                            If width > 0 Then
                                Dim sizeDots As Single = LDS2POSUnitConverter.POSToDots(width, MapMode)
                                p = sizeDots / rightDimension
                            ElseIf height > 0 Then
                                Dim sizeDots As Single = LDS2POSUnitConverter.POSToDots(height, MapMode)
                                p = sizeDots / leftDimension
                            End If
                            If p < 1 Then p = 1
                            moduleSize = p.ToString
                        End If
                    End If
                    ' Right alignment in transaction mode pulls the anchor back by 40 dots,
                    ' converted to LDS2 units.
                    If inTransactionMode AndAlso alignment = -3 Then
                        X -= LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, 40, MapMode.Dots)
                    End If
                    ' An inline transaction adds corrections for this symbology, per rotation, on
                    ' top of the shared inline placement above.
                    If inLineAndTransaction Then
                        If thisBarCodesRotation = 0 Then
                            If textPosition = BarCodeTextPosition.Below Then Y += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        ElseIf thisBarCodesRotation = 90 Then
                            X -= LDS2POSUnitConverter.ToLDS2Units(Me, height)
                            If textPosition = BarCodeTextPosition.Above Then X += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        ElseIf thisBarCodesRotation = 180 Then
                            Y -= LDS2POSUnitConverter.ToLDS2Units(Me, height)
                            X -= LDS2POSUnitConverter.ToLDS2Units(Me, width) - LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, 40, MapMode.Dots)
                            If textPosition = BarCodeTextPosition.Above Then Y += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        ElseIf thisBarCodesRotation = 270 Then
                            Y -= LDS2POSUnitConverter.ToLDS2Units(Me, width)
                            If textPosition = BarCodeTextPosition.Below Then X += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        End If
                    End If
                    script.AddDataMatrix(data, X, Y, dimensions, encodingScheme, moduleSize, (LDS2POSBarCodeConverter.DataMatrixTilde(symbology)).ToString, thisBarCodesRotation)
                ElseIf (symbology And symbologyMask) = &HC9 Then
                    newData = ""
                    Dim codewordCount As String = ""
                    Dim moduleRatio As String = "1:3"
                    Dim errorCorrection As String = ""
                    ' Row and column scales below 1 are raised to 1, and a codeword count outside
                    ' 1 to 30 falls back to 3.
                    Dim rows As Integer = LDS2POSBarCodeConverter.PDF417VerticalScale(symbology)
                    If rows < 1 Then rows = 1
                    Dim columns As Integer = LDS2POSBarCodeConverter.PDF417HorizontalScale(symbology)
                    If columns < 1 Then columns = 1
                    Dim codeword As Integer = LDS2POSBarCodeConverter.PDF417Codewords(symbology)
                    If codeword < 1 Or codeword > 30 Then codeword = 3
                    codewordCount = codeword.ToString
                    Dim ECC As Integer = LDS2POSBarCodeConverter.PDF417ECCNumber(symbology)
                    ' An error-correction number above 8 leaves errorCorrection empty, so the
                    ' script entry gets no explicit level.
                    If ECC <= 8 Then errorCorrection = ECC.ToString
                    ' Len counts 68 units plus 17 per codeword. The module width is the width in
                    ' dots divided by Len, and the module height is three times the module width.
                    ' Example: 3 codewords give 119, so 476 dots yield a ratio of 4 and a
                    ' moduleRatio of "4:12".
                    Dim Len As Integer = (4 * 17) + (codeword * 17)
                    Dim heightLDS2w As Integer = 3
                    Dim ratio As Integer = LDS2POSUnitConverter.POSToDots(width, MapMode) / Len : If ratio < 1 Then ratio = 1
                    If heightLDS2w < 3 * ratio Then heightLDS2w = 3 * ratio
                    moduleRatio = ratio.ToString & ":" & heightLDS2w.ToString
                    ' At 0 and 180 degrees, an inline transaction with text gives back the line
                    ' spacing that the shared inline step added for the text.
                    If thisBarCodesRotation = 0 OrElse thisBarCodesRotation = 180 Then
                        If textPosition = BarCodeTextPosition.Above OrElse textPosition = BarCodeTextPosition.Below Then
                            If inLineAndTransaction Then Y -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                        End If
                    End If
                    script.AddBarCode(data, X, Y, "@pdf417", moduleRatio, CStr(columns), CStr(rows), codewordCount, thisBarCodesRotation, errorCorrection)
                ElseIf LDS2POSBarCodeConverter.IsPostnet(symbology) Then
                    ' newData keeps the original data as the text. widthLDS2 becomes 20 dots per
                    ' character plus 40, and heightLDS2 becomes 0.25 in the current LDS2 units.
                    ' These values only feed the text offsets below, and the script entry itself
                    ' gets no size.
                    widthLDS2 = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, 20 * data.Length + 40, MapMode.Dots)
                    heightLDS2 = LDS2POSUnitConverter.LDS2ToLDS2(0.25F, lds2Units)
                    script.AddBarCode(data, X, Y, "@postnet", "", "", "", "", thisBarCodesRotation, "")
                End If

                ' The text starts at the barcode anchor and is moved in the direction that matches
                ' the rotation. Text below moves by one line spacing. Text above moves past the
                ' symbol's extent plus the difference between line spacing and line height.
                Dim textX As Single = X, textY As Single = Y
                If textPosition <> BarCodeTextPosition.None Then
                    If textPosition = BarCodeTextPosition.Below Then
                        If symbology And symbologyMask = &HCB Then
                            If thisBarCodesRotation = 0 Then
                                textY -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                            ElseIf thisBarCodesRotation = 90 Then
                                textX += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing) + widthLDS2
                            ElseIf thisBarCodesRotation = 180 Then
                                textY += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing) + widthLDS2 : textX += widthLDS2
                            ElseIf thisBarCodesRotation = 270 Then
                                textX -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing) : textY += widthLDS2
                            End If
                        Else
                            If thisBarCodesRotation = 0 Then
                                textY -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                            ElseIf thisBarCodesRotation = 90 Then
                                textX += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                            ElseIf thisBarCodesRotation = 180 Then
                                textY += LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                            ElseIf thisBarCodesRotation = 270 Then
                                textX -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing)
                            End If
                        End If
                    ElseIf textPosition = BarCodeTextPosition.Above Then
                        If (symbology And symbologyMask) = &HCB Then
                            If thisBarCodesRotation = 0 Then
                                textY += widthLDS2 + LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            ElseIf thisBarCodesRotation = 90 Then
                                textX -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            ElseIf thisBarCodesRotation = 180 Then
                                textY -= LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight) : textX += widthLDS2
                            ElseIf thisBarCodesRotation = 270 Then
                                textY += widthLDS2 : textX += widthLDS2 + LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            End If
                        Else
                            If thisBarCodesRotation = 0 Then
                                textY += heightLDS2 + LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            ElseIf thisBarCodesRotation = 90 Then
                                textX -= heightLDS2 + LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            ElseIf thisBarCodesRotation = 180 Then
                                textY -= heightLDS2 + LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            ElseIf thisBarCodesRotation = 270 Then
                                textX += heightLDS2 + LDS2POSUnitConverter.ToLDS2Units(Me, RecLineSpacing - RecLineHeight)
                            End If
                        End If
                    End If
                    ' Text is added only when newData is not empty, so the 2D symbologies and
                    ' empty data add none. It uses the current font and the symbol's rotation.
                    If newData.Length > 0 Then script.AddText(newData, textX, textY, currentFont, 1, 1, thisBarCodesRotation, "", "")
                End If

                If inTransactionMode Then
                    ' The page grows by 10 dots, plus the negated position, plus the symbol's
                    ' footprint in dots. In an inline transaction, the position is the one from
                    ' before that transaction started. Example at 0 degrees, with a position of
                    ' -100 and, after conversion, a height of 50 and text with a line spacing of
                    ' 30: 10 + 100 + 50 + 30 = 190.
                    Dim newPageSizeY As Integer = 10 + (0 - TransactionPagePosition)
                    If inLineAndTransaction Then
                        newPageSizeY = 10 + (0 - TransactionPagePositionBeforeInLineTransaction)
                    End If
                    If thisBarCodesRotation = 0 Or thisBarCodesRotation = 180 Then
                        newPageSizeY += LDS2POSUnitConverter.POSToPOS(height, MapMode, MapMode.Dots)
                        If textPosition <> BarCodeTextPosition.None Then newPageSizeY += LDS2POSUnitConverter.POSToPOS(RecLineSpacing, MapMode, MapMode.Dots)
                    ElseIf thisBarCodesRotation = 90 Or thisBarCodesRotation = 270 Then
                        newPageSizeY += LDS2POSUnitConverter.POSToPOS(width, MapMode, MapMode.Dots)
                    End If
                    TransactionPageSize = New Rectangle(TransactionPageSize.X, TransactionPageSize.Y, TransactionPageSize.Width, TransactionPageSize.Height + newPageSizeY)
                End If
                ' In an inline transaction the position moves to the new page height, so the next
                ' inline output is placed from there.
                If inLineAndTransaction Then TransactionPagePosition = TransactionPageSize.Height
            ElseIf inLineMode Then
            End If
            timeOfLastInLine = Environment.TickCount
        Finally
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(outputID)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds one ruled line to the script as a run of rectangles. It returns the line's extent along
    ''' Y in LDS2 units, which is the thickness for a horizontal line and the length for a vertical
    ''' one. position offsets the line's start along X.
    ''' </summary>
    Private Function DrawOneLine(ByVal position As Integer, ByVal length As Integer, ByVal direction As LineDirection, ByVal lineWidth As Integer, ByVal style As LineStyle) As Single
        Dim Len As Single = LDS2POSUnitConverter.ToLDS2Units(Me, length)
        ' D is the segment count: 2.5 per LDS2 unit of length plus 2.5, rounded when stored as an
        ' Integer. The style branches below adjust or replace it.
        Dim D As Integer = Len * 2.5 + (2.5)
        Dim widthLDS2w As Integer = 4
        Dim ratio As Single = 1.0F
        ' A solid line is one rectangle of the full length. A double solid line is also a single
        ' rectangle, drawn twice as thick.
        If style = LineStyle.SingleSolid Or style = LineStyle.DoubleSolid Then
            D = 1
        ElseIf style = LineStyle.Broken Then
            ' A broken line draws D dashes, each two units long with a two-unit gap, where a unit
            ' is Len / (4D - 2), so the last dash ends exactly at Len. Example: Len 2 gives D = 8
            ' and a unit of 2/30, so dashes of 0.133 repeat every 0.267 and the eighth dash ends
            ' at 2.0.
            widthLDS2w = D * 4
            ratio = widthLDS2w / (widthLDS2w - 2)
        ElseIf style = LineStyle.Chain Then
            ' A chain line alternates long dashes of three units with short dashes of one unit,
            ' separated by two-unit gaps, where a unit is Len / (4D - 1). D is forced odd so the
            ' run starts and ends with a long dash, and the last one ends exactly at Len.
            If (D Mod 2 = 0) Then D += 1
            widthLDS2w = D * 4
            ratio = widthLDS2w / (widthLDS2w - 1)
        End If

        Dim widthLDS2 As Single = LDS2POSUnitConverter.ToLDS2Units(Me, lineWidth) : If style = LineStyle.DoubleSolid Then widthLDS2 *= 2

        Dim width As Single = Len * ratio / widthLDS2w
        Dim widthoflength1 As Single = 4 * width, widthoflength2 As Single = 0
        Dim widthlength1 As Single = widthLDS2, widthlength2 As Single = widthLDS2
        Dim width1 As Single = 0
        If style = LineStyle.Chain Then
            widthoflength1 = width * 3
            widthoflength2 = width
            width1 = width
        ElseIf style = LineStyle.Broken Then
            widthoflength1 = width * 2
            widthoflength2 = width * 2
        End If

        ' Each loop step advances four units along the line. These defaults describe a horizontal
        ' line and are moved onto the Y axis for vertical lines.
        Dim stepX As Single = width * 4, stepY As Single = 0
        Dim xline As Single = Len, yline As Single = widthLDS2
        Dim xwidth1 As Single = width1, ywidth1 As Single = 0

        ' For a vertical line the roles swap: the segment lengths go to the Y size and the
        ' thickness to the X size, and both the step and the chain's short-dash offset move to Y.
        If direction = LineDirection.Vertical Then
            widthlength1 = widthoflength1
            widthlength2 = widthoflength2
            widthoflength1 = widthLDS2
            widthoflength2 = widthLDS2
            stepX = 0
            stepY = width * 4
            xline = widthLDS2
            yline = Len
            xwidth1 = 0 : ywidth1 = width1
        End If

        Dim xstart As Single, ystart As Single
        ' Page mode starts from the print area and the rotated cursor, with Y flipped against the
        ' page area's Y. Transaction mode takes X from position and Y from the current transaction
        ' position in dots. In any other mode both stay 0.
        If inPageMode Then
            xstart = LDS2POSUnitConverter.ToLDS2Units(Me, PageModePrintArea.X + rotatedX + position)
            ystart = LDS2POSUnitConverter.ToLDS2Units(Me, PageModeArea.Y - (PageModePrintArea.Y + rotatedY))
        ElseIf inTransactionMode Then
            xstart = LDS2POSUnitConverter.ToLDS2Units(Me, position)
            ystart = LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, TransactionPagePosition, MapMode.Dots)
        End If

        ' For rotations 180 and 270 the start moves back by the line's X extent, and for rotations
        ' 0 and 270 it moves down by its Y extent.
        If rotation = 180 Or rotation = 270 Then xstart -= xline
        If rotation = 0 Or rotation = 270 Then ystart -= yline

        Dim x As Single = xstart, y As Single = ystart

        Dim width1X As Single = widthoflength1, width1Y As Single = widthlength1
        Dim width2X As Single = widthoflength2, width2Y As Single = widthlength2

        Dim nextX As Single = 0, nextY As Single = 0
        Dim tempX As Single, tempY As Single
        ' This first swap zeroes the offset for the first segment and parks the chain's one-unit
        ' offset in nextX and nextY. Long dashes therefore start at each step point and short
        ' dashes one unit after it. For the other styles both offsets are 0.
        tempX = nextX : tempY = nextY : nextX = xwidth1 : nextY = ywidth1 : xwidth1 = tempX : ywidth1 = tempY

        Dim temp As Single
        ' Each pass adds one rectangle, then swaps the two segment sizes and the two offsets, so
        ' the segments alternate between their two forms. Chain example with unit w: a long dash
        ' runs from 0 to 3w, a short one from 5w to 6w, and the next long one starts at 8w.
        For counter As Integer = 0 To D - 1
            script.AddLine(Me, x + xwidth1, y + ywidth1, width1X, width1Y)
            temp = width1X : width1X = width2X : width2X = temp
            temp = width1Y : width1Y = width2Y : width2Y = temp
            tempX = nextX : tempY = nextY : nextX = xwidth1 : nextY = ywidth1 : xwidth1 = tempX : ywidth1 = tempY

            x += stepX : y += stepY
        Next

        Return yline
    End Function

    ''' <summary>
    ''' Draws the lines in positionList, whose entries are separated by semicolons and are either
    ''' "x,length" or just "length" with x taken as 0. The per-entry Try blocks skip any entry that
    ''' is empty or fails to parse. Example: "0,200;100,300;;50" draws three lines, starting at x 0,
    ''' 100 and 0.
    ''' </summary>
    Public Overrides Sub DrawRuledLine(ByVal station As PrinterStation, ByVal positionList As String, ByVal direction As LineDirection, ByVal lineWidth As Integer, ByVal style As LineStyle, ByVal lineColor As Integer)
        writer.WriteOther(getTimeNowString() & ": DrawRuledLine: " & positionList & "," & direction.ToString() & "," & lineWidth.ToString() & "," & style.ToString() & Environment.NewLine)
        Dim outputID As Integer = -1, restoreTransactionPosition As Integer
        Try
            ' The locking matches PrintBarCode: the Finally block releases the mutex or completes
            ' the reserved output ID.
            If Not AsyncMode Then asyncModeMutex.WaitOne() Else outputID = incrementAndGetOutputIDSemaphored()
            timeOfLastInLine = Environment.TickCount
            ' The transaction position is saved and, outside an inline transaction, zeroed so that
            ' DrawOneLine places the lines from 0. The saved value is put back after drawing.
            restoreTransactionPosition = TransactionPagePosition
            If Not inLineAndTransaction Then TransactionPagePosition = 0
            inLineTemp = inLineMode : If inLineTemp AndAlso Not inLineAndTransaction Then startInLineTransaction()
            If inPageMode Or inTransactionMode Then
                Dim thisArray() As String = positionList.Split(";"c), posy As Single, widthx As Integer, singleLength As Single
                ' Before any line is drawn, a first pass finds the tallest entry in dots. A
                ' horizontal line counts its width, doubled for double solid, and a vertical line
                ' counts its length. For rotations 0 and 270 the position then advances by that
                ' amount.
                If inLineAndTransaction Then
                    Dim maxLength As Integer = 0, lineWidthDots As Integer = LDS2POSUnitConverter.POSToPOS(lineWidth, MapMode, MapMode.Dots), replace As Integer = 0
                    If style = LineStyle.DoubleSolid Then lineWidthDots = lineWidthDots * 2
                    For counter As Integer = 0 To thisArray.Length - 1
                        Try
                            Dim spaceLength As Integer = 0
                            If thisArray(counter).Contains(",") Then
                                spaceLength = LDS2POSUnitConverter.POSToPOS(Integer.Parse(thisArray(counter).Split(","c)(1)), MapMode, MapMode.Dots)
                            Else : If thisArray(counter) = "" Then Continue For
                                spaceLength = LDS2POSUnitConverter.POSToPOS(Integer.Parse(thisArray(counter)), MapMode, MapMode.Dots)
                            End If
                            replace = lineWidthDots
                            If direction = LineDirection.Vertical Then replace = spaceLength
                            If ((rotation = 0 Or rotation = 270) AndAlso replace > maxLength) Then maxLength = replace
                        Catch ex As Exception
                        End Try
                    Next counter
                    If rotation = 0 Or rotation = 270 Then TransactionPagePosition += maxLength
                End If
                posy = 0
                ' The second pass draws each entry and keeps the largest Y extent that DrawOneLine
                ' returns, counted only for rotations 0 and 270.
                For counter As Integer = 0 To thisArray.Length - 1
                    Try
                        singleLength = 0
                        If thisArray(counter).Contains(",") Then
                            Dim currentX As Integer = Integer.Parse(thisArray(counter).Split(","c)(0))
                            Dim currentLength As Integer = Integer.Parse(thisArray(counter).Split(","c)(1))
                            singleLength = DrawOneLine(currentX, currentLength, direction, lineWidth, style)
                            If (rotation = 0 Or rotation = 270) AndAlso singleLength > posy Then posy = singleLength
                        Else : If thisArray(counter) = "" Then Continue For
                            Dim currentLength As Integer = Integer.Parse(thisArray(counter))
                            singleLength = DrawOneLine(0, currentLength, direction, lineWidth, style)
                            If (rotation = 0 Or rotation = 270) AndAlso singleLength > posy Then posy = singleLength
                        End If
                    Catch ex As Exception
                    End Try
                Next counter
                ' The largest extent is converted back to dots and added to the page height once,
                ' so the page grows by the tallest line rather than by the sum of all lines.
                widthx = LDS2POSUnitConverter.ToDots(Me, posy)
                If (rotation = 0 Or rotation = 270) AndAlso posy > 0 Then
                    TransactionPageSize = New Rectangle(TransactionPageSize.X, TransactionPageSize.Y, TransactionPageSize.Width, TransactionPageSize.Height + widthx)
                ElseIf (rotation = 90 Or rotation = 180) AndAlso Not inLineAndTransaction Then
                    widthx = -1 * TransactionPagePosition
                    TransactionPageSize = New Rectangle(TransactionPageSize.X, TransactionPageSize.Y, TransactionPageSize.Width, TransactionPageSize.Height + widthx)
                End If
            End If
            ' The saved position is restored, except that an inline transaction then continues
            ' from the new page height instead.
            TransactionPagePosition = restoreTransactionPosition
            If inLineAndTransaction Then TransactionPagePosition = TransactionPageSize.Height
            timeOfLastInLine = Environment.TickCount
        Finally
            If Not AsyncMode Then
                asyncModeMutex.ReleaseMutex()
            Else
                completeOutput(outputID)
            End If
        End Try
    End Sub

#End Region

#End Region

End Class

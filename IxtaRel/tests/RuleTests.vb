Imports System.IO
Imports Microsoft.PointOfService
Imports Xunit

''' <summary>
''' The rules the jobs rest on that need no printer: unit and barcode conversion, the printer
''' script, and the log writer.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Resolution used by every conversion here. Each converting test sets the shared
    ''' LDS2POSUnitConverter.dpi field itself rather than relying on its current value.
    ''' </summary>
    Private Const Dpi As Single = 203.2F

    ''' <summary>A service object created by the host from a configuration file, not opened.</summary>
    Private Shared Function UnopenedPrinter() As IxtaRelSO
        ' The file names a port where nothing listens. CreateInstance makes the object without
        ' opening it, which is enough for script methods that only read or update its properties.
        Dim file As String = Path.GetFullPath("unopened.xml")
        PrinterRig.WriteConfiguration(file, "COM99")
        ' The shared dpi is set before creation, so the object's ^D200 sizes turn into dots at
        ' 203.2. For example, 3.000 by 2.000 inches become a 610 by 406 page area.
        LDS2POSUnitConverter.dpi = Dpi
        Return DirectCast(PosHost.CreateInstance(file, "Label"), IxtaRelSO)
    End Function

    Private Shared Function NewScript(Optional presenterMode As String = "0") As LDS2Script
        ' The first argument becomes the ^D740 value. The last six become the ^D672 values, each
        ' followed by an index from 70 to 75: "11" gives "1170" and "15" gives "1575".
        Return New LDS2Script("1", presenterMode, "11", "11", "11", "20", "40", "15")
    End Function

#Region "LDS2POSUnitConverter"
    <Fact>
    Public Sub MapModesConvertIntoEachOtherAndRoundToWholeUnits()
        LDS2POSUnitConverter.dpi = Dpi
        ' At 203.2 dots an inch, 100 dots are 0.4921 inch. That is 492 thousandths (English), 12.5
        ' mm or 1250 hundredths (Metric), and 708.7 twips, rounded to 709.
        Assert.Equal(492, LDS2POSUnitConverter.POSToPOS(100, MapMode.Dots, MapMode.English))
        Assert.Equal(1250, LDS2POSUnitConverter.POSToPOS(100, MapMode.Dots, MapMode.Metric))
        Assert.Equal(709, LDS2POSUnitConverter.POSToPOS(100, MapMode.Dots, MapMode.Twips))
        ' Going the other way, 1000 thousandths are one inch, 203.2 dots, rounded to 203. 127
        ' hundredths of a millimetre are 0.05 inch, 50 English. 9 twips are 0.15875 mm, 15.875
        ' rounded to 16 Metric.
        Assert.Equal(203, LDS2POSUnitConverter.POSToPOS(1000, MapMode.English, MapMode.Dots))
        Assert.Equal(50, LDS2POSUnitConverter.POSToPOS(127, MapMode.Metric, MapMode.English))
        Assert.Equal(16, LDS2POSUnitConverter.POSToPOS(9, MapMode.Twips, MapMode.Metric))
        Assert.Equal(1440, LDS2POSUnitConverter.POSToPOS(1000, MapMode.English, MapMode.Twips))
        ' The same mode returns the value unchanged. A map mode outside the enumeration gives -1
        ' instead of throwing.
        Assert.Equal(77, LDS2POSUnitConverter.POSToPOS(77, MapMode.Metric, MapMode.Metric))
        Assert.Equal(-1, LDS2POSUnitConverter.POSToPOS(77, MapMode.Metric, CType(9, MapMode)))
        ' A dot count this large is expected to throw OverflowException in the conversion to
        ' Metric rather than wrap.
        Assert.Throws(Of OverflowException)(Function() LDS2POSUnitConverter.DotsToPOSMetric(900000))
    End Sub

    <Fact>
    Public Sub PrinterUnitsConvertFromAndToMapModes()
        LDS2POSUnitConverter.dpi = Dpi
        ' Conversions into inches are exact from English, Metric and Twips. 406 dots are 1.998
        ' inches, which is why the dot cases pass a precision.
        Assert.Equal(1.5F, LDS2POSUnitConverter.ToInchesFrom(1500, MapMode.English))
        Assert.Equal(1.0F, LDS2POSUnitConverter.ToInchesFrom(2540, MapMode.Metric))
        Assert.Equal(1.0F, LDS2POSUnitConverter.ToInchesFrom(1440, MapMode.Twips))
        Assert.Equal(2.0F, LDS2POSUnitConverter.ToInchesFrom(406, MapMode.Dots), 2)
        ' 406 dots are 50.75 mm, which equals 50.8 at one decimal.
        Assert.Equal(50.8F, LDS2POSUnitConverter.ToMillimetersFrom(406, MapMode.Dots), 1)
        Assert.Equal(25.4F, LDS2POSUnitConverter.ToMillimetersFrom(1000, MapMode.English), 3)
        ' An unknown map mode gives -1.0 here as well.
        Assert.Equal(-1.0F, LDS2POSUnitConverter.ToInchesFrom(1, CType(9, MapMode)))
        ' Printer units become whole dots: 2 inches are 406.4 dots, rounded to 406, and 10 mm are
        ' exactly 80 dots.
        Assert.Equal(406, LDS2POSUnitConverter.ToDotsFrom(2.0F, LDS2POSUnitConverter.LDS2Measurement.Inches))
        Assert.Equal(80, LDS2POSUnitConverter.ToDotsFrom(10.0F, LDS2POSUnitConverter.LDS2Measurement.Millimeters))
        ' 2 mm are 78.74 thousandths of an inch, giving 79. 1 mm is 56.7 twips, giving 57. 0.1
        ' inch is 2.54 mm, giving 254 hundredths.
        Assert.Equal(79, LDS2POSUnitConverter.ToPOSEnglishFrom(2.0F, LDS2POSUnitConverter.LDS2Measurement.Millimeters))
        Assert.Equal(57, LDS2POSUnitConverter.ToTWIPSFrom(1.0F, LDS2POSUnitConverter.LDS2Measurement.Millimeters))
        Assert.Equal(254, LDS2POSUnitConverter.ToPOSMetricFrom(0.1F, LDS2POSUnitConverter.LDS2Measurement.Inches))
        ' LDS2ToLDS2 converts into the unit it is given, so 1 inch becomes 25.4 millimetres and
        ' 25.4 millimetres become 1 inch.
        Assert.Equal(25.4F, LDS2POSUnitConverter.LDS2ToLDS2(1.0F, LDS2POSUnitConverter.LDS2Measurement.Millimeters), 4)
        Assert.Equal(1.0F, LDS2POSUnitConverter.LDS2ToLDS2(25.4F, LDS2POSUnitConverter.LDS2Measurement.Inches), 4)
        ' 30 measured from the top of a span of 100 is 70 from the bottom.
        Assert.Equal(70.0F, LDS2POSUnitConverter.FromTopToFromBottom(30, 100))
    End Sub
#End Region

#Region "LDS2POSBarCodeConverter"
    <Fact>
    Public Sub Code128DataIsWrittenInThePrintersCodes()
        ' Braced codes become the printer's #-codes: start A "{A" is "#7", and a doubled brace
        ' "{{" is one literal brace.
        Assert.Equal("#712{3", LDS2POSBarCodeConverter.POSToLDS2Code128("{A12{{3"))
        ' An odd run of subset C digits gets a leading zero.
        Assert.Equal("#90123#4AB", LDS2POSBarCodeConverter.POSToLDS2Code128("{C123{BAB"))
        ' Start codes and mid-data switches get different numbers: start B is "#8", start C "#9",
        ' a switch to B "#4" and a switch to C "#3". The odd run "123" becomes "0123" in either
        ' position.
        Assert.Equal("#8AB#30123", LDS2POSBarCodeConverter.POSToLDS2Code128("{BAB{C123"))
        ' "{1" becomes "#6", "{S" becomes "#2" and "{3" becomes "#0".
        Assert.Equal("#8x#6y#2z#0", LDS2POSBarCodeConverter.POSToLDS2Code128("{Bx{1y{Sz{3"))
        ' A literal # in the data is written twice, which keeps it apart from the #-codes. "{4"
        ' becomes "#4".
        Assert.Equal("AB##C#4", LDS2POSBarCodeConverter.POSToLDS2Code128("AB#C{4"))
        ' Empty data has no start code and is expected to throw.
        Assert.ThrowsAny(Of Exception)(Function() LDS2POSBarCodeConverter.POSToLDS2Code128(""))
        ' Width follows Code 128's 11 modules per symbol and 13 for the stop, at one dot per
        ' module. "{C1234" is start, 12, 34 and a check: 4 × 11 + 13 = 57. "{A123{C45" is start,
        ' three digits, the switch, 45 and a check: 7 × 11 + 13 = 90.
        Assert.Equal(57, LDS2POSBarCodeConverter.DotsOfCode128Data("{C1234"))
        Assert.Equal(90, LDS2POSBarCodeConverter.DotsOfCode128Data("{A123{C45"))
    End Sub

    <Fact>
    Public Sub Code128HumanReadableTextDropsTheCodes()
        ' Readable text keeps only the data. Codes are dropped, "{{" prints as one brace, and a
        ' brace left at the very end stays as it is.
        Assert.Equal("12{3", LDS2POSBarCodeConverter.Code128HumanReadable("{A12{{3"))
        Assert.Equal("123456", LDS2POSBarCodeConverter.Code128HumanReadable("{C1234{B56"))
        Assert.Equal("12{", LDS2POSBarCodeConverter.Code128HumanReadable("12{"))
    End Sub

    <Fact>
    Public Sub SymbologyBitFieldsCarryTheTwoDimensionalSettings()
        ' Data Matrix settings are packed above the type 203: the left dimension from bit 24, the
        ' right dimension from bit 16, the encoding scheme from bit 13 (2 reads as "C40") and the
        ' tilde flag at bit 12.
        Dim dataMatrix As BarCodeSymbology = CType((24 << 24) Or (36 << 16) Or (2 << 13) Or (1 << 12) Or 203, BarCodeSymbology)
        Assert.Equal(24, LDS2POSBarCodeConverter.DataMatrixLeftDimension(dataMatrix))
        Assert.Equal(36, LDS2POSBarCodeConverter.DataMatrixRightDimension(dataMatrix))
        Assert.Equal("C40", LDS2POSBarCodeConverter.DataMatrixEncodingScheme(dataMatrix))
        ' With no encoding bits set, the scheme is "auto".
        Assert.Equal("auto", LDS2POSBarCodeConverter.DataMatrixEncodingScheme(CType(203, BarCodeSymbology)))
        Assert.Equal(1, LDS2POSBarCodeConverter.DataMatrixTilde(dataMatrix))
        Assert.True(LDS2POSBarCodeConverter.IsDataMatrix(dataMatrix))

        ' PDF417 packs the vertical scale from bit 25, the horizontal scale from bit 18, the
        ' codeword count from bit 13 and the ECC level from bit 9, all above the type 201.
        Dim pdf417 As BarCodeSymbology = CType((100 << 25) Or (7 << 18) Or (30 << 13) Or (8 << 9) Or 201, BarCodeSymbology)
        Assert.Equal(100, LDS2POSBarCodeConverter.PDF417VerticalScale(pdf417))
        Assert.Equal(7, LDS2POSBarCodeConverter.PDF417HorizontalScale(pdf417))
        Assert.Equal(30, LDS2POSBarCodeConverter.PDF417Codewords(pdf417))
        Assert.Equal(8, LDS2POSBarCodeConverter.PDF417ECCNumber(pdf417))
        Assert.True(LDS2POSBarCodeConverter.IsPDF417(pdf417))
        Assert.False(LDS2POSBarCodeConverter.IsDataMatrix(pdf417))

        Assert.True(LDS2POSBarCodeConverter.IsPostnet(CType(504, BarCodeSymbology)))
        ' 504 alone is Postnet, but 504 with bit 9 also set is not, so IsPostnet does not ignore
        ' the higher bits.
        Assert.False(LDS2POSBarCodeConverter.IsPostnet(CType(504 Or 512, BarCodeSymbology)))
        Assert.True(LDS2POSBarCodeConverter.IsMSI0(CType(501, BarCodeSymbology)))
    End Sub
#End Region

#Region "LDS2Script"
    <Fact>
    Public Sub AScriptHoldsItsPartsInOrderWithPresenterCommandsWhenThePresenterIsOn()
        Dim script As LDS2Script = NewScript()
        ' An FN block added as written keeps its own id 5. The full script is "^A)", the DN list,
        ' the elements, the ^D300 trailer and "^Z)", each on its own line.
        script.AddFN("^F5)0,0,@normal_12,1,1,0,1,0,11" & Environment.NewLine & "^T5)X")
        Dim nl As String = Environment.NewLine
        Assert.Equal("^A)" & nl & "^D740)1" & nl & "^D575)0" & nl & "^F5)0,0,@normal_12,1,1,0,1,0,11" & nl & "^T5)X" & nl & "^D300)1" & nl & "^Z)" & nl, script.GetFullScript())
        ' Presenter mode "3" writes "^D575)3" and appends the six ^D672 settings. The mode "0"
        ' script above has none of them.
        Assert.Equal({"^D740)1", "^D575)3", "^D672)1170", "^D672)1171", "^D672)1172", "^D672)2073", "^D672)4074", "^D672)1575"},
                     NewScript("3").GetDNlist().Select(Function(d) d.Trim()))
    End Sub

    <Fact>
    Public Sub SetupCommandsAreKeptOnceAndD300ReplacesTheTrailer()
        Dim printer As IxtaRelSO = UnopenedPrinter()
        Dim script As LDS2Script = NewScript()
        ' A DN of a kind already present replaces it, so "^D740)0" takes the place of the
        ' constructor's "^D740)1".
        script.AddDN("^D740)0", printer)
        ' ^D300 is not kept in the DN list. It replaces the trailer written before "^Z)".
        script.AddDN("^D300)2", printer)
        ' ^D200 also updates the printer object. 3 by 2 inches at 203.2 dpi are 609.6 by 406.4
        ' dots, rounded to 610 by 406, and the command is kept as lastD200.
        script.AddDN("^D200)3.000,2.000,0.1,0,6,1,0,0", printer)
        Assert.Equal(1, script.GetDNlist().Where(Function(d) d.StartsWith("^D740)")).Count())
        Assert.Contains("^D740)0", script.GetFullScript())
        Assert.Contains("^D300)2", script.GetFullScript())
        Assert.DoesNotContain("^D300)2", String.Join("", script.GetDNlist()))
        Assert.Equal(New Drawing.Point(610, 406), printer.PageModeArea)
        Assert.StartsWith("^D200)3.000,2.000", printer.lastD200)
        ' Removing by prefix drops the trailer itself. A prefix that matches nothing leaves the
        ' three entries ^D740, ^D575 and ^D200.
        script.RemoveDN("^D300)")
        Assert.DoesNotContain("^D300)", script.GetFullScript())
        script.RemoveDN("no bracket")
        Assert.Equal(3, script.GetDNlist().Count)
    End Sub

    <Fact>
    Public Sub D564SwitchesUnitsAndConvertsTheElements()
        Dim printer As IxtaRelSO = UnopenedPrinter()
        printer.RecLineSpacing = 50
        Dim script As LDS2Script = NewScript()
        script.AddText("Text", 1.0F, 2.0F, "@normal_12", 1, 1, 0, "11", "0")
        ' ^D564)2 switches the printer object's units to millimetres and rewrites positions
        ' already in the script, so 1 and 2 inches become 25.4 and 50.8.
        script.AddDN("^D564)2", printer)
        Assert.Equal(LDS2POSUnitConverter.LDS2Measurement.Millimeters, printer.lds2Units)
        Assert.Contains("^F2)25.4,50.8,", script.GetFullScript())
        ' Sending the unit already in use converts nothing, so positions are not scaled twice.
        script.AddDN("^D564)2", printer)
        Assert.Contains("^F2)25.4,50.8,", script.GetFullScript())
        ' Switching back to inches restores 1 and 2, written without trailing zeros.
        script.AddDN("^D564)1", printer)
        Assert.Equal(LDS2POSUnitConverter.LDS2Measurement.Inches, printer.lds2Units)
        Assert.Contains("^F2)1,2,", script.GetFullScript())
    End Sub

    <Fact>
    Public Sub ElementsTakeFreeIdsAndAreRemovedByThem()
        Dim script As LDS2Script = NewScript()
        ' The given FN holds id 2, so the next element added is numbered 3.
        script.AddFN("^F2)0,0,@normal_12,1,1,0,1,0,11" & Environment.NewLine & "^T2)Given")
        ' The F line takes the arguments in this order: x, y, the lower-cased font, horizontal and
        ' vertical scale, reverse "2", a fixed 1, rotation 90 and justification "12".
        script.AddText("Next", 0, 1, "@Bold_12", 2, 1, 90, "12", "2")
        Assert.Contains("^F3)0,1,@bold_12,2,1,2,1,90,12" & Environment.NewLine & "^T3)Next", script.GetFullScript())
        ' A bitmap element names its graphic in lower case in the font field, while its text line
        ' keeps the name as given.
        script.AddBitmap(0, 0, "Logo", 2, 2, 0, "11")
        Assert.Contains("^F4)0,0,logo,2,2,0,1,0,11" & Environment.NewLine & "^T4)Logo", script.GetFullScript())
        ' removeFN drops both lines of element 3 and leaves the others.
        script.removeFN("^F3)")
        Assert.DoesNotContain("Next", script.GetFullScript())
        Assert.Contains("Given", script.GetFullScript())

        ' Measures are written with a decimal point whatever the culture.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, which in these comma-separated lines would split one
        ' measure into two fields.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            script.AddText("Comma", 0.5F, 1.25F, "@normal_12", 1, 1, 0, "11", "0")
            Assert.Contains(")0.5,1.25,@normal_12,", script.GetFullScript())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub TransactionPageSizeGrowsTheLabelAndMovesTheElementsUp()
        Dim printer As IxtaRelSO = UnopenedPrinter()
        Dim script As LDS2Script = NewScript()
        ' The label is 4 inches wide and 1 high, with the text half an inch up.
        script.AddDN("^D200)4,1,0.1,0,6,1,0,0", printer)
        script.AddText("Text", 0, 0.5F, "@normal_12", 1, 1, 0, "11", "0")
        ' Growing the label to 3 inches with True moves elements up by the 2 inches added, so y
        ' 0.5 becomes 2.5. The later call with False grows it to 4 but leaves positions as they
        ' are.
        script.SetTransactionPageSize(printer, 3, True)
        Assert.Contains("^D200)4,3,0.1,0,6,1,0,0", script.GetFullScript())
        Assert.Contains("^F2)0,2.5,", script.GetFullScript())
        script.SetTransactionPageSize(printer, 4, False)
        Assert.Contains("^F2)0,2.5,", script.GetFullScript())

        ' The detection value is the sixth ^D200 field: 1 before, 0 after.
        script.setDetectionValue("0")
        Assert.Contains("^D200)4,4,0.1,0,6,0,0,0", script.GetFullScript())
        ' Turning the cutter off leaves exactly one ^D740, now with value 0.
        script.setCutterEnabled(False)
        Assert.Equal({"^D740)0"}, script.GetDNlist().Where(Function(d) d.StartsWith("^D740)")).Select(Function(d) d.Trim()))
    End Sub

    <Fact>
    Public Sub LinesShareOneTemplateAndAreClippedToThePage()
        Dim printer As IxtaRelSO = UnopenedPrinter()
        Dim script As LDS2Script = NewScript()
        ' The label is 2 inches wide.
        script.AddDN("^D200)2,1,0,0,6,1,0,0", printer)
        ' A line starting left of the page is cut at x 0, so -0.5 with length 1.5 becomes 0 with
        ' 1. The line starting at 3, past the 2-inch width, is dropped, and the one inside is
        ' kept.
        script.AddLine(printer, -0.5F, 0.2F, 1.5F, 0.1F)
        script.AddLine(printer, 3.0F, 0.2F, 1.0F, 0.1F)
        script.AddLine(printer, 0.5F, 0.5F, 1.0F, 0.1F)
        ' All lines share element 1: a single "^T1)line" template, then one F line per segment.
        Dim lines As String() = script.GetFullScript().Split(ChrW(10)).Where(Function(l) l.StartsWith("^F1)") OrElse l.StartsWith("^T1)")).ToArray()
        Assert.Equal({"^T1)line", "^F1)0,0.2,@line,1,0.1", "^F1)0.5,0.5,@line,1,0.1"}, lines.Select(Function(l) l.Trim()))
    End Sub
#End Region

#Region "LogWriter"
    <Fact>
    Public Sub LoggingModesSwitchTheTwoLogsAndAreSaved()
        Dim folder As String = Path.GetFullPath("logs")
        Directory.CreateDirectory(folder)
        ' With both logs off, writes are dropped and no log file is created.
        Dim writer As New LogWriter(folder, False, False)
        Dim log As String = folder & "\OPOS log"
        Dim settings As String = folder & "\OPOS Logger Enabled"
        writer.WriteCommunication("lost")
        Assert.False(File.Exists(log))
        Assert.False(writer.isLoggingAtAll())

        ' Mode 2 turns on only the communication log and saves both switches to the settings file
        ' straight away.
        writer.setLoggingMode(2)
        Assert.Equal("logging communication:True" & Environment.NewLine & "logging other:False", File.ReadAllText(settings))
        writer.WriteCommunication("sent ")
        ' The "other" write is dropped while that log is off. Byte writes append their bytes as
        ' characters, with no separator, after the earlier text.
        writer.WriteOther("lost")
        writer.WriteCommunication(New Byte() {1, 2, 10})
        Assert.Equal("sent " & ChrW(1) & ChrW(2) & ChrW(10), File.ReadAllText(log))

        ' Mode 3 keeps only the other log. An unknown mode such as 9 leaves the switches as they
        ' were, 4 turns both on and 1 turns both off, each saved again.
        writer.setLoggingMode(3)
        Assert.False(writer.loggingCommunication)
        Assert.True(writer.loggingOther)
        writer.setLoggingMode(9)
        Assert.True(writer.loggingOther)
        writer.setLoggingMode(4)
        Assert.True(writer.loggingCommunication AndAlso writer.loggingOther)
        writer.setLoggingMode(1)
        Assert.False(writer.isLoggingAtAll())
        Assert.Equal("logging communication:False" & Environment.NewLine & "logging other:False", File.ReadAllText(settings))
        Directory.Delete(folder, True)
        File.Delete(log)
        File.Delete(settings)

        ' A log that cannot be written fails the call and leaves the lock free for other threads.
        Dim broken As New LogWriter(Path.GetFullPath("missing/logs"), True, True)
        Dim working As New LogWriter(folder, True, True)
        Directory.CreateDirectory(folder)
        ' Each of the four write paths must throw and then let go of the lock. The task on another
        ' thread finishing its write within five seconds shows this.
        For Each write As Action In {Sub() broken.WriteCommunication("x"), Sub() broken.WriteCommunication(New Byte() {1}), Sub() broken.WriteOther("x"), Sub() broken.WriteOther(New Byte() {1})}
            Assert.ThrowsAny(Of IOException)(write)
            Assert.True(Task.Run(Sub() working.WriteOther("y")).Wait(5000))
        Next
        Directory.Delete(folder, True)
        File.Delete(log)
        File.Delete(settings)
    End Sub
#End Region
End Class

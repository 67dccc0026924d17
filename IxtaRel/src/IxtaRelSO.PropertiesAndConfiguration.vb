Imports System.Threading
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports System.IO
Imports System.Net

Partial Public Class IxtaRelSO
    Inherits PosPrinterBase


    ''' <summary>
    ''' Initializes all of the PosPrint propieties by setting their proper values or defaults.
    ''' </summary>
    ''' <param name="dotCount">The number of printable region dots.</param>
    ''' <remarks></remarks>
    Public Sub initializeProperties(ByVal dotCount As Integer)
        writer.WriteOther(getTimeNowString() & ": InitializeProperties" & Environment.NewLine)
        ' Issues a DirectIO query to the printer, so the device must already accept DirectIO when
        ' this runs.
        updateLDS2Units() 'This updates LDS2 with measurement units.
        currentFont = "@normal_12"

        Me.AsyncMode = False 'Synchronous

        'Printer Properties
        Me.Properties.CharacterSetList = New Integer() {CharacterSetCapability.Ascii}       ' indicate that foreign language features are not supported.
        Me.Properties.CapCharacterSet = CharacterSetCapability.Ascii
        Me.Properties.CapConcurrentJrnRec = False
        Me.Properties.CapConcurrentJrnSlp = False
        Me.Properties.CapConcurrentPageMode = False
        Me.Properties.CapConcurrentRecSlp = False   ' concurrent receipt and slip operations
        Me.Properties.CapCoverSensor = False
        Me.Properties.CapJrn2Color = False
        Me.Properties.CapJrnBold = False
        Me.Properties.CapJrnCartridgeSensor = 0
        Me.Properties.CapJrnColor = 0
        Me.Properties.CapJrnDHigh = False
        Me.Properties.CapJrnDWide = False
        Me.Properties.CapJrnDWideDHigh = False
        Me.Properties.CapJrnEmptySensor = False
        Me.Properties.CapJrnItalic = False
        Me.Properties.CapJrnNearEndSensor = False
        Me.Properties.CapJrnPresent = False   ' indicate presence of the journal
        Me.Properties.CapJrnUnderline = False
        Me.Properties.CapMapCharacterSet = False
        Me.Properties.CapRec2Color = False
        Me.Properties.CapRecBarCode = True
        Me.Properties.CapRecBitmap = True
        Me.Properties.CapRecBold = True
        Me.Properties.CapRecCartridgeSensor = 0
        Me.Properties.CapRecColor = PrinterColors.Primary  ' indicate only the basic printer color is supported.

        ' No support for any colors except default.
        Me.Properties.CapRecDHigh = True
        Me.Properties.CapRecDWide = True
        Me.Properties.CapRecDWideDHigh = True
        Me.Properties.CapRecEmptySensor = True
        Me.Properties.CapRecItalic = False
        Me.Properties.CapRecLeft90 = True
        Me.Properties.CapRecMarkFeed = 0
        Me.Properties.CapRecNearEndSensor = False
        Me.Properties.CapRecPageMode = True
        Me.Properties.CapRecPaperCut = True
        Me.Properties.CapRecPresent = True  ' Supports the Present command.
        Me.Properties.CapRecRight90 = True
        Me.Properties.CapRecRotate180 = True
        ' -1 has every bit set, so every ruled-line direction flag is reported.
        Me.Properties.CapRecRuledLine = CType(-1, LineDirection)
        Me.Properties.CapRecStamp = False
        Me.Properties.CapRecUnderline = False
        Me.Properties.CapSlp2Color = False
        Me.Properties.CapSlpBarCode = False
        Me.Properties.CapSlpBitmap = False
        Me.Properties.CapSlpBold = False
        Me.Properties.CapSlpBothSidesPrint = False  ' no both sides
        Me.Properties.CapSlpCartridgeSensor = 0
        Me.Properties.CapSlpColor = 0
        Me.Properties.CapSlpDHigh = False
        Me.Properties.CapSlpDWide = False
        Me.Properties.CapSlpDWideDHigh = False
        Me.Properties.CapSlpEmptySensor = False
        Me.Properties.CapSlpFullSlip = False
        Me.Properties.CapSlpItalic = False
        Me.Properties.CapSlpLeft90 = False
        Me.Properties.CapSlpNearEndSensor = False
        Me.Properties.CapSlpPageMode = False
        Me.Properties.CapSlpPresent = False
        Me.Properties.CapSlpRight90 = False
        Me.Properties.CapSlpRotate180 = False
        Me.Properties.CapSlpRuledLine = 0
        Me.Properties.CapSlpUnderline = False
        Me.Properties.CapTransaction = True
        ' 998 is the only entry in CharacterSetList, so the selected set must stay in that list.
        CharacterSet = CharacterSetCapability.Ascii       ' chose default
        Me.Properties.CoverOpen = False       ' cover is open?
        Me.Properties.ErrorLevel = PrinterErrorLevel.None
        ' main error is okay
        Me.Properties.ErrorStation = PrinterStation.None
        Me.Properties.ErrorString = ""    ' error description

        Me.Properties.FlagWhenIdle = False

        JrnCurrentCartridge = PrinterColors.None   ' current active printer cartridge is not yet valid.

        Me.Properties.JrnEmpty = False         ' there is paper in the journal station.
        JrnLetterQuality = False   ' no letter quality is selctable.

        Me.Properties.JrnLineCharsList = New Integer() {1}   ' only one characters-per-line value is supported.
        ' Must be a value from JrnLineCharsList.
        JrnLineChars = 1           ' one characters-per-line is set for all subsequent printing.
        JrnLineHeight = 0          ' line-height control is notselect-able.

        JrnLineSpacing = 0         ' line-spacing control is not select-able.

        Me.Properties.JrnLineWidth = 0         ' individual line width is no applicable.

        Me.Properties.JrnNearEnd = False       ' journal near end switch appears to be off; not paper.
        Me.Properties.MapCharacterSet = False
        MapMode = MapMode.Dots     ' default mapping formats selected..

        PageModeStation = PrinterStation.Receipt

        ' These lists match CapRecLeft90, CapRecRight90 and CapRecRotate180 being True. The slip
        ' lists below are empty to match the slip capabilities being False.
        Me.Properties.RecBarCodeRotationList = New Rotation() {Microsoft.PointOfService.Rotation.Left90, Microsoft.PointOfService.Rotation.Normal, Microsoft.PointOfService.Rotation.Right90, Microsoft.PointOfService.Rotation.Rotate180}
        Me.Properties.RecBitmapRotationList = New Rotation() {Microsoft.PointOfService.Rotation.Left90, Microsoft.PointOfService.Rotation.Normal, Microsoft.PointOfService.Rotation.Right90, Microsoft.PointOfService.Rotation.Rotate180}
        RecCurrentCartridgeVal = PrinterColors.None    ' valid receipt cartridge color.

        Me.Properties.RecEmpty = False        ' paper is present in the receipt station.
        Me.Properties.RecLetterQuality = False    ' sort of.
        Me.Properties.RecLineHeight = 40             ' default line-height is used in all dimension calculations.

        Me.Properties.JrnCartridgeState = PrinterCartridgeStates.Unknown
        Me.Properties.RecCartridgeState = PrinterCartridgeStates.Unknown
        CartridgeNotify = PrinterCartridgeNotify.Disabled

        Me.Properties.RecLineSpacing = 50

        ' Runs after MapMode is set above, so the width is expressed in the mode just chosen.
        Me.Properties.RecLineWidth = LDS2POSUnitConverter.POSToPOS(dotCount, MapMode.Dots, MapMode)
        ' Must follow the RecLineWidth and RecLineHeight assignments, because the line-character
        ' limit is derived from both.
        resetLineChars() 'This can now be reset to max.

        Me.Properties.RecNearEnd = False         ' receipt near the end is off.
        Me.Properties.RecSidewaysMaxChars = 0    ' sideways printing not supported.
        Me.Properties.RecSidewaysMaxLines = 0          ' sideways printing not supported.

        Me.Properties.SlpBarCodeRotationList = New Rotation() {}
        Me.Properties.SlpBitmapRotationList = New Rotation() {}
        Me.Properties.SlpCartridgeState = PrinterCartridgeStates.Unknown
        Me.Properties.SlpCurrentCartridge = PrinterColors.None  ' valid color
        Me.Properties.SlpEmpty = False        ' no slip is present
        Me.Properties.SlpLetterQuality = False     ' default letter-quality is used.
        Me.Properties.SlpLineChars = 0       ' number of characters is zero when no line is present.
        Me.Properties.SlpLineCharsList = New Integer() {0}   ' no fonts supported
        Me.Properties.SlpLineHeight = 0    ' no line-height customization
        Me.Properties.SlpLinesNearEndToEnd = 0       ' no vertical scale is supported.

        Me.Properties.SlpLineSpacing = 0       ' no line-spacing control is allowed
        Me.Properties.SlpLineWidth = 0      ' width of slip.
        Me.Properties.SlpMaxLines = 0      ' no customized line control is possible (e.g. 1/2 line feed).
        Me.Properties.SlpNearEnd = False        ' no slip near the end if printing stops there.

        Me.Properties.SlpPrintSide = 0   ' no side is currently selected.
        Me.Properties.SlpSidewaysMaxChars = 0      ' no sideways printing is supported
        Me.Properties.SlpSidewaysMaxLines = 0      ' no sideways printing is supported
        Me.Properties.PageModeDescriptor = CType(31, PageModeDescriptors)

        'Common Properties
        Me.Properties.CapCompareFirmwareVersion = False
        Me.Properties.CapPowerReporting = PowerReporting.Standard
        Me.Properties.CapStatisticsReporting = True
        Me.Properties.CapUpdateFirmware = True
        Me.Properties.CapUpdateStatistics = True
        Me.Properties.ServiceObjectVersion = New Version(1, 14, 0, 20)
        Me.Properties.ServiceObjectDescription = "Raltefen Corporation Service Object"
        Me.Properties.DeviceName = "Raltefen Corporation Printer"
        Me.Properties.DeviceDescription = "Raltefen Corporation Printer"

    End Sub

    Public Sub completeOutput(ByVal idCompleted As Integer)
        writer.WriteOther(getTimeNowString() & ": completeOutput" & Environment.NewLine)
        ' The id is passed through unchanged, so it must be the id handed out for that output
        ' request.
        QueueEvent(New OutputCompleteEventArgs(idCompleted))
    End Sub

    ''' <summary>
    ''' The mode in which printing is occurring: "Line Mode,"  "Transaction Mode," or "Page Mode" in the order of most likely to least likely.
    ''' </summary>
    ''' <returns>"Page Mode," "Transaction Mode," or "Line Mode" depending on what print mode we are in at the time of asking.</returns>
    ''' <remarks></remarks>
    Public Function getPrintMode() As String
        ' Page mode is checked first, so it is reported even if transaction mode is also set.
        If inPageMode Then
            Return "Page Mode"
        ElseIf inTransactionMode Then
            Return "Transaction Mode"
        Else
            Return "Line Mode"
        End If
    End Function

    Public Sub startInLineTransaction()
        writer.WriteOther(getTimeNowString() & ": startInLineTransaction" & Environment.NewLine)
        'In-Line transaction
        TransactionPrint(PrinterStation.Receipt, PrinterTransactionControl.Transaction) 'Start an empty receipt output
        updateFNLocations = False
        ' The page position is saved before being zeroed so it can be restored once the in-line
        ' transaction ends.
        TransactionPagePositionBeforeInLineTransaction = TransactionPagePosition
        TransactionPagePosition = 0
        inLineAndTransaction = True
        'Start timer
        Dim myThread As New Thread(AddressOf InLineAndTransactionTimer)
        myThread.Start()
    End Sub

    ''' <summary>
    ''' The current time as a formatted string.
    ''' </summary>
    ''' <returns>The current time in the format "yyyy-MM-dd HH:mm:ss.fff"</returns>
    ''' <remarks></remarks>
    Public Function getTimeNowString() As String
        ' UTC and the invariant culture give the same sortable format on every machine, whatever
        ' the locale or time zone.
        Return DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    'Tries by standard API to get the bytes from a bitmap filepath.
    Public Function attemptToGetBitmapData(ByVal filepath As String) As Byte()
        Try
            Return File.ReadAllBytes(filepath)
        Catch ex As Exception
            Try
                Dim wc As New WebClient
                Return wc.DownloadData(filepath)
            Catch ex2 As Exception
                Try
                    Dim wc As New WebClient
                    Return wc.DownloadData("http://" & filepath)
                Catch ex3 As Exception
                    Try
                        Dim wc As New WebClient
                        Return wc.DownloadData("https://" & filepath)
                    Catch ex4 As Exception
                        QueueEvent(New DirectIOEventArgs(13, 0, "Bitmap file path could not be read or downloaded."))
                        Return Nothing
                    End Try
                End Try
            End Try
        End Try
    End Function


    ''' <summary>
    ''' This resets the Recieve Line Characters List
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub resetLineChars()
        ' Convert.ToInt32 rounds, so 28.8 becomes 29.
        Dim lineCharsLimit = Convert.ToInt32(getLineCharsLimit())
        Properties.RecLineCharsList = New Integer(199) {} 'Can print a max of 200 line chars
        For z = 0 To 199
            Properties.RecLineCharsList(z) = z + 1
        Next
        If lineCharsLimit > 0 Then
            RecLineChars = lineCharsLimit
        End If
    End Sub

    ''' <summary>
    ''' Gets the total number of printable characters on the line, given the set line height. This is mainly
    ''' for keeping track of "unit' movement.
    ''' </summary>
    ''' <returns>A float representing the number of characters on the line.</returns>
    ''' <remarks></remarks>
    Private Function getLineCharsLimit() As Single
        ' Nothing converts to 0 for a Single, so resetLineChars sees 0 and keeps the current
        ' RecLineChars.
        If RecLineHeight <= 0 Then Return Nothing
        ' Characters are taken as half the line height wide. Example: width 576, height 40 gives
        ' 576 / 20 = 28.8.
        Return ((RecLineWidth) / (RecLineHeight / 2))
    End Function

    ''' <summary>
    ''' Updates LDS2 with measuremnet units.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub updateLDS2Units()
        'Attempt to get measurement units from the printer.
        lds2Units = LDS2POSUnitConverter.LDS2Measurement.Inches 'This is the default setting

        'Check units and convert if necessary
        Dim returnedUnits = DirectIO(0, 2, "2:^D564").Object.ToString
        ' Any reply containing "2" selects millimeters; every other reply keeps inches.
        If returnedUnits.Contains("2") Then
            lds2Units = LDS2POSUnitConverter.LDS2Measurement.Millimeters
        Else
            lds2Units = LDS2POSUnitConverter.LDS2Measurement.Inches
        End If
    End Sub

    ''' <summary>
    ''' Takes currently saved configuration information and builds either a command for printing or returning the command.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function getD200FromConfigurationProperties() As String
        Dim x As String = xDefault
        Try
            x = GetConfigurationProperty("labelWidth")
            ' A missing property (exception) and an empty one both fall back to the default. The
            ' same rule applies to every field below.
            If x.Length < 1 Then x = xDefault
        Catch ex As Exception
            x = xDefault
        End Try
        Dim y As String = yDefault
        Try
            y = GetConfigurationProperty("labelHeight")
            If y.Length < 1 Then y = yDefault
        Catch ex As Exception
            y = yDefault
        End Try
        Dim gap As String = gapDefault
        Try
            gap = GetConfigurationProperty("gapHeight")
            If gap.Length < 1 Then gap = gapDefault
        Catch ex As Exception
            gap = gapDefault
        End Try
        Dim drm As String = drmDefault
        Try
            drm = GetConfigurationProperty("distanceToRegistrationMark")
            If drm.Length < 1 Then drm = drmDefault
        Catch ex As Exception
            drm = drmDefault
        End Try
        Dim speed As String = speedDefault
        Try
            speed = GetConfigurationProperty("speed")
            If speed.Length < 1 Then speed = speedDefault
        Catch ex As Exception
            speed = speedDefault
        End Try
        Dim det As String = detDefault
        Try
            ' Detection is stored by name and sent as a number; the reverse conversion happens
            ' when a D200 is read back.
            det = detectionPropertyToNumber(GetConfigurationProperty("detectionMethod"))
            If det.Length < 1 Then det = detDefault
        Catch ex As Exception
            det = detDefault
        End Try
        Dim xOff As String = xOffDefault
        Try
            xOff = GetConfigurationProperty("xOffset")
            If xOff.Length < 1 Then xOff = xOffDefault
        Catch ex As Exception
            xOff = xOffDefault
        End Try
        Dim yOff As String = yOffDefault
        Try
            yOff = GetConfigurationProperty("yOffset")
            If yOff.Length < 1 Then yOff = yOffDefault
        Catch ex As Exception
            yOff = yOffDefault
        End Try
        ' Field order must match the indexes read in setConfigurationPropertiesFromD200ParamsArray
        ' (0 width through 7 yOffset). The result ends in a newline, which
        ' setConfigurationPropertiesFromD200 trims off.
        Return "^D200)" & x & "," & y & "," & gap & "," & drm & "," & speed & "," & det & "," & xOff & "," & yOff & Environment.NewLine
    End Function

    Public Sub setConfigurationPropertiesFromD200ParamsArray(ByVal D200Params() As String)
        Try
            ' A D200 with fewer than eight fields throws IndexOutOfRange for the missing ones, and
            ' those get their default. A failure to store the default is ignored.
            SetConfigurationProperty("labelWidth", D200Params(0))
        Catch ex As Exception
            Try
                SetConfigurationProperty("labelWidth", xDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            SetConfigurationProperty("labelHeight", D200Params(1))
        Catch ex As Exception
            Try
                SetConfigurationProperty("labelHeight", yDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            SetConfigurationProperty("gapHeight", D200Params(2))
        Catch ex As Exception
            Try
                SetConfigurationProperty("gapHeight", gapDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            SetConfigurationProperty("distanceToRegistrationMark", D200Params(3))
        Catch ex As Exception
            Try
                SetConfigurationProperty("distanceToRegistrationMark", drmDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            SetConfigurationProperty("speed", D200Params(4))
        Catch ex As Exception
            Try
                SetConfigurationProperty("speed", speedDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            Dim detectionNumber As Integer = 0
            ' A non-numeric detection field leaves detectionNumber at 0, so "0" is converted rather
            ' than the default being used. Only an exception falls back to detDefault.
            Integer.TryParse(D200Params(5), detectionNumber)
            SetConfigurationProperty("detectionMethod", detectionNumberToProperty(detectionNumber.ToString))
        Catch ex As Exception
            Try
                SetConfigurationProperty("detectionMethod", detDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            SetConfigurationProperty("xOffset", D200Params(6))
        Catch ex As Exception
            Try
                SetConfigurationProperty("xOffset", xOffDefault)
            Catch ex2 As Exception

            End Try
        End Try
        Try
            SetConfigurationProperty("yOffset", D200Params(7))
        Catch ex As Exception
            Try
                SetConfigurationProperty("yOffset", yOffDefault)
            Catch ex2 As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' D200 Command from printer.
    ''' </summary>
    ''' <param name="D200">Should be a D200 command.</param>
    ''' <remarks></remarks>
    Public Sub setConfigurationPropertiesFromD200(ByVal D200 As String)
        ' Trim drops the trailing newline from getD200FromConfigurationProperties. Replace removes
        ' the prefix, leaving only the comma-separated fields.
        setConfigurationPropertiesFromD200ParamsArray(D200.Trim.Replace("^D200)", "").Split(","c))
    End Sub

    ''' <summary>
    ''' Returns the c command parameter for the cutter with D573 in mind. Currently turned off for D575 because it has its own configuration toggle
    ''' present.
    ''' </summary>
    ''' <returns> Returns "0" if disabled and "1" if enabled.</returns>
    ''' <remarks>Preferred method if you want to access the cutter in case of possible D575 updates.</remarks>
    Public Function getCutterParameterFromConfiguration() As String
        'If cutterParameter is nothing, construct it by checking the D575 config property.
        If Not (cutterParameter = "") Then Return cutterParameter
        'If we are using a D575, this variable should be ignored.
        If getPresenterD575ModeParameterFromConfiguration() > 0 Then
            cutterParameter = "1"
            Return cutterParameter
        End If
        Dim cutterProperty As String = GetConfigurationProperty("cutterMode")
        If cutterProperty.ToLower = "disabled" Then
            cutterParameter = "0"
            Return cutterParameter
        Else
            cutterParameter = "1" 'As long as it isn't "disabled" we just use it since that's the safest thing to do.
            Return cutterParameter
        End If
    End Function

    ''' <summary>
    ''' The value that, if present, will be used in place of any w/d subcommands regarding D575 presenter commands.
    ''' </summary>
    ''' <returns>-1 if unset, the numeric value found if set.</returns>
    ''' <remarks>Note that while present, the presenter commands should fully replace all subcommand invocations,
    ''' replacing the subcommand with the full command.</remarks>
    Public Function getPresenterD575ModeParameterFromConfiguration() As Integer
        ' -1 means not yet computed. Once a value is cached, later changes to the configuration
        ' are not seen until the field is reset to -1.
        If presenterD575ModeParameter > -1 Then Return presenterD575ModeParameter
        Dim presenterMode As String = GetConfigurationProperty("presenterMode").ToLower
        If presenterMode = "disabled" Then
            presenterD575ModeParameter = 0
            Return 0
        End If
        Dim presenterPaperPath As String = GetConfigurationProperty("presenterPaperPath").ToLower
        ' "new page" wins over the paper path setting and always gives base mode 5. The base modes
        ' are 1, 3 and 5; disabled looping below adds one, giving 2, 4 or 6.
        If getEjectWaitForFromConfiguration() = "new page" Then
            presenterD575ModeParameter = 5
        ElseIf presenterPaperPath = "Present Out Front, Eject Out Bottom".ToLower Then
            presenterD575ModeParameter = 1
        ElseIf presenterPaperPath = "Present Out Bottom, Eject Out Front".ToLower Then
            presenterD575ModeParameter = 3
        Else
            presenterD575ModeParameter = 5
        End If
        Dim labelLooping As String = GetConfigurationProperty("labelLooping").ToLower
        If labelLooping = "disabled" Then
            presenterD575ModeParameter += 1
        End If
        ' Mode 7 replaces 6 only when the take-label timeout halves to below 1 (a timeout under
        ' 2), the eject waits for "timeout", and looping is disabled on the "new page" or default
        ' paper path. Single.Parse throws on a non-numeric timeout, and the exception leaves this
        ' method.
        If (Single.Parse(GetConfigurationProperty("presenterTakeLabelTimeout")) / 2) < 1 AndAlso
                getEjectWaitForFromConfiguration() = "timeout" AndAlso presenterD575ModeParameter = 6 Then
            presenterD575ModeParameter = 7
        End If
        Return presenterD575ModeParameter
    End Function


    ''' <summary>
    ''' If blank, performs a presentBehavior if not, then returns what "new page" or "timeout" 
    ''' depending on the configuration..
    ''' </summary>
    ''' <returns>Returns a blank string if the property is already set, else
    ''' "new page" or "timeout" depending on how it's set.</returns>
    ''' <remarks>Meant to be invoked only within a presentBehavior if as a sub-method.</remarks>
    Public Function getEjectWaitForFromConfiguration() As String
        ' The value is cached lowercased, so callers must compare against lowercase "new page" and
        ' "timeout". An empty property is read again on every call because the cache stays empty.
        If ejectWaitForParameter = "" Then
            ejectWaitForParameter = GetConfigurationProperty("ejectWaitFor").ToLower
        End If
        Return ejectWaitForParameter
    End Function

    Public Function getPresentDistanceFromConfiguration() As String
        If presentDistanceParameter = "" Then
            ' Single.Parse throws on a missing or non-numeric value, and nothing here catches it.
            ' The same holds for the other cached presenter getters below.
            presentDistanceParameter = convertPresentDistanceToTableParameter(Single.Parse(GetConfigurationProperty("maximumPresentDistance"))).ToString
        End If
        Return presentDistanceParameter
    End Function

    Public Function convertPresentDistanceToTableParameter(presentDistance As Single) As Integer
        ' Tenths of a unit clamped to 1..254. Example: 12.5 gives 125, and 30 gives 300, clamped
        ' to 254.
        Dim toReturn As Integer = Convert.ToInt32(presentDistance * 10)
        If toReturn < 1 Then toReturn = 1
        If toReturn > 254 Then toReturn = 254
        Return toReturn
    End Function

    Public Function getLoopLengthFromConfiguration() As String
        If loopLengthParameter = "" Then
            loopLengthParameter = convertLoopLengthToTableParameter(Single.Parse(GetConfigurationProperty("loopLength"))).ToString
        End If
        Return loopLengthParameter
    End Function

    Public Function convertLoopLengthToTableParameter(loopLength As Single) As Integer
        ' Same scaling with a floor of 40. Example: 3.2 gives 32, raised to 40.
        Dim toReturn As Integer = Convert.ToInt32(loopLength * 10)
        If toReturn < 40 Then toReturn = 40
        If toReturn > 254 Then toReturn = 254
        Return toReturn
    End Function

    Public Function getPrefeedSpeedFromConfiguration() As String
        If prefeedSpeedParameter = "" Then
            prefeedSpeedParameter = convertPresenterSpeedToTableParameter(Single.Parse(GetConfigurationProperty("prefeedSpeed"))).ToString
        End If
        Return prefeedSpeedParameter
    End Function


    Public Function getPresentSpeedFromConfiguration() As String
        If presentSpeedParameter = "" Then
            presentSpeedParameter = convertPresenterSpeedToTableParameter(Single.Parse(GetConfigurationProperty("presentSpeed"))).ToString
        End If
        Return presentSpeedParameter
    End Function

    Public Function getRetractSpeedFromConfiguration() As String
        If retractSpeedParameter = "" Then
            retractSpeedParameter = convertPresenterSpeedToTableParameter(Single.Parse(GetConfigurationProperty("retractSpeed"))).ToString
        End If
        Return retractSpeedParameter
    End Function

    Public Function convertPresenterSpeedToTableParameter(speed As Single) As Integer
        ' Maps speed s to 2s - 5, clamped to 0..26. Example: 8 gives 11, 2 gives 0, and 20 gives
        ' 35, clamped to 26.
        Dim toReturn As Single = speed
        toReturn *= 2
        toReturn -= 5
        If toReturn < 0 Then toReturn = 0
        If toReturn > 26 Then toReturn = 26
        Return Convert.ToInt32(toReturn)
    End Function

    Public Function getTakeLabelTimeoutFromConfiguration() As String
        If takeLabelTimeoutParameter = "" Then
            takeLabelTimeoutParameter = convertTakeLabelTimeoutToTableParameter(Single.Parse(GetConfigurationProperty("presenterTakeLabelTimeout"))).ToString
        End If
        Return takeLabelTimeoutParameter
    End Function

    Public Function convertTakeLabelTimeoutToTableParameter(timeout As Single) As Integer
        Dim toReturn As Single = timeout
        toReturn /= 2
        ' "new page" forces 0 whatever the timeout. Otherwise the half-timeout is clamped to
        ' 1..254, so 30 gives 15 and 1 gives 0.5, raised to 1.
        If getEjectWaitForFromConfiguration() = "new page" Then
            toReturn = 0
        ElseIf toReturn < 1 Then
            toReturn = 1
        ElseIf toReturn > 254 Then
            toReturn = 254
        End If
        Return Convert.ToInt32(toReturn)
    End Function

    Public Function getLoggingCommunicationFromConfiguration() As Boolean
        Try
            ' Only "enabled" (any case) turns logging on. Any error reading the property gives
            ' False.
            Return GetConfigurationProperty("loggingCommunication").ToLower = "enabled"
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getLoggingOtherFromConfiguration() As Boolean
        Try
            Return GetConfigurationProperty("loggingOther").ToLower = "enabled"
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

' Stand-in for the POS for .NET host framework: the property store behind PosPrinterBase. The
' service object sets these directly; the base class's properties read and write them.
Namespace Microsoft.PointOfService.BaseServiceObjects

    Public Class PosPrinterProperties
        Public Property State As ControlState = ControlState.Closed
        Public Property Claimed As Boolean
        Public Property DeviceEnabled As Boolean
        Public Property AsyncMode As Boolean
        Public Property PowerNotify As PowerNotification
        Public Property MapMode As MapMode = MapMode.Dots
        Public Property CharacterSet As Integer
        Public Property CharacterSetList As Integer()
        Public Property MapCharacterSet As Boolean
        Public Property FlagWhenIdle As Boolean
        Public Property CoverOpen As Boolean
        Public Property ErrorLevel As PrinterErrorLevel
        Public Property ErrorStation As PrinterStation
        Public Property ErrorString As String
        Public Property FontTypefaceList As String() = New String() {}
        Public Property RotateSpecial As PrinterRotation = PrinterRotation.Normal
        Public Property DeviceName As String
        Public Property DeviceDescription As String
        Public Property ServiceObjectDescription As String
        Public Property ServiceObjectVersion As Version

        Public Property CapCharacterSet As CharacterSetCapability
        Public Property CapCompareFirmwareVersion As Boolean
        Public Property CapConcurrentJrnRec As Boolean
        Public Property CapConcurrentJrnSlp As Boolean
        Public Property CapConcurrentPageMode As Boolean
        Public Property CapConcurrentRecSlp As Boolean
        Public Property CapCoverSensor As Boolean
        Public Property CapMapCharacterSet As Boolean
        Public Property CapPowerReporting As PowerReporting
        Public Property CapStatisticsReporting As Boolean
        Public Property CapTransaction As Boolean
        Public Property CapUpdateFirmware As Boolean
        Public Property CapUpdateStatistics As Boolean

        Public Property CapJrn2Color As Boolean
        Public Property CapJrnBold As Boolean
        Public Property CapJrnCartridgeSensor As Integer
        Public Property CapJrnColor As PrinterColors
        Public Property CapJrnDHigh As Boolean
        Public Property CapJrnDWide As Boolean
        Public Property CapJrnDWideDHigh As Boolean
        Public Property CapJrnEmptySensor As Boolean
        Public Property CapJrnItalic As Boolean
        Public Property CapJrnNearEndSensor As Boolean
        Public Property CapJrnPresent As Boolean
        Public Property CapJrnUnderline As Boolean
        Public Property JrnCartridgeState As PrinterCartridgeStates
        Public Property JrnCurrentCartridge As PrinterColors
        Public Property JrnEmpty As Boolean
        Public Property JrnLetterQuality As Boolean
        Public Property JrnLineChars As Integer
        Public Property JrnLineCharsList As Integer()
        Public Property JrnLineHeight As Integer
        Public Property JrnLineSpacing As Integer
        Public Property JrnLineWidth As Integer
        Public Property JrnNearEnd As Boolean

        Public Property CapRec2Color As Boolean
        Public Property CapRecBarCode As Boolean
        Public Property CapRecBitmap As Boolean
        Public Property CapRecBold As Boolean
        Public Property CapRecCartridgeSensor As Integer
        Public Property CapRecColor As PrinterColors
        Public Property CapRecDHigh As Boolean
        Public Property CapRecDWide As Boolean
        Public Property CapRecDWideDHigh As Boolean
        Public Property CapRecEmptySensor As Boolean
        Public Property CapRecItalic As Boolean
        Public Property CapRecLeft90 As Boolean
        Public Property CapRecMarkFeed As PrinterMarkFeeds
        Public Property CapRecNearEndSensor As Boolean
        Public Property CapRecPageMode As Boolean
        Public Property CapRecPaperCut As Boolean
        Public Property CapRecPresent As Boolean
        Public Property CapRecRight90 As Boolean
        Public Property CapRecRotate180 As Boolean
        Public Property CapRecRuledLine As LineDirection
        Public Property CapRecStamp As Boolean
        Public Property CapRecUnderline As Boolean
        Public Property RecBarCodeRotationList As Rotation()
        Public Property RecBitmapRotationList As Rotation()
        Public Property RecCartridgeState As PrinterCartridgeStates
        Public Property RecEmpty As Boolean
        Public Property RecLetterQuality As Boolean
        Public Property RecLineChars As Integer
        Public Property RecLineCharsList As Integer()
        Public Property RecLineHeight As Integer
        Public Property RecLineSpacing As Integer
        Public Property RecLineWidth As Integer
        Public Property RecLinesToPaperCut As Integer
        Public Property RecNearEnd As Boolean
        Public Property RecSidewaysMaxChars As Integer
        Public Property RecSidewaysMaxLines As Integer

        Public Property CapSlp2Color As Boolean
        Public Property CapSlpBarCode As Boolean
        Public Property CapSlpBitmap As Boolean
        Public Property CapSlpBold As Boolean
        Public Property CapSlpBothSidesPrint As Boolean
        Public Property CapSlpCartridgeSensor As Integer
        Public Property CapSlpColor As PrinterColors
        Public Property CapSlpDHigh As Boolean
        Public Property CapSlpDWide As Boolean
        Public Property CapSlpDWideDHigh As Boolean
        Public Property CapSlpEmptySensor As Boolean
        Public Property CapSlpFullSlip As Boolean
        Public Property CapSlpItalic As Boolean
        Public Property CapSlpLeft90 As Boolean
        Public Property CapSlpNearEndSensor As Boolean
        Public Property CapSlpPageMode As Boolean
        Public Property CapSlpPresent As Boolean
        Public Property CapSlpRight90 As Boolean
        Public Property CapSlpRotate180 As Boolean
        Public Property CapSlpRuledLine As LineDirection
        Public Property CapSlpUnderline As Boolean
        Public Property SlpBarCodeRotationList As Rotation()
        Public Property SlpBitmapRotationList As Rotation()
        Public Property SlpCartridgeState As PrinterCartridgeStates
        Public Property SlpCurrentCartridge As PrinterColors
        Public Property SlpEmpty As Boolean
        Public Property SlpLetterQuality As Boolean
        Public Property SlpLineChars As Integer
        Public Property SlpLineCharsList As Integer()
        Public Property SlpLineHeight As Integer
        Public Property SlpLineSpacing As Integer
        Public Property SlpLineWidth As Integer
        Public Property SlpLinesNearEndToEnd As Integer
        Public Property SlpMaxLines As Integer
        Public Property SlpNearEnd As Boolean
        Public Property SlpPrintSide As Integer
        Public Property SlpSidewaysMaxChars As Integer
        Public Property SlpSidewaysMaxLines As Integer

        Public Property PageModeArea As Point
        Public Property PageModeDescriptor As PageModeDescriptors
        Public Property PageModeHorizontalPosition As Integer
        Public Property PageModePrintArea As Rectangle
        Public Property PageModePrintDirection As PageModePrintDirection
        Public Property PageModeStation As PrinterStation
        Public Property PageModeVerticalPosition As Integer
    End Class

End Namespace

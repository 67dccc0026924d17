' Stand-in for the POS for .NET host framework: the enumerations the service object uses, with
' their UnifiedPOS numeric values.
Namespace Microsoft.PointOfService

    Public Enum ErrorCode
        Success = 0
        Closed = 101
        Claimed = 102
        NotClaimed = 103
        NoService = 104
        Disabled = 105
        Illegal = 106
        NoHardware = 107
        Offline = 108
        NoExist = 109
        Exists = 110
        Failure = 111
        Timeout = 112
        Busy = 113
        Extended = 114
    End Enum

    Public Enum ControlState
        Closed = 1
        Idle = 2
        Busy = 3
        [Error] = 4
    End Enum

    Public Enum PowerState
        Unknown = 2000
        Online = 2001
        Off = 2002
        Offline = 2003
        OffOffline = 2004
    End Enum

    Public Enum PowerNotification
        Disabled = 0
        Enabled = 1
    End Enum

    Public Enum PowerReporting
        None = 0
        Standard = 1
        Advanced = 2
    End Enum

    Public Enum HealthCheckLevel
        Internal = 1
        External = 2
        Interactive = 3
    End Enum

    Public Enum PrinterStation
        None = 0
        Journal = 1
        Receipt = 2
        Slip = 4
    End Enum

    Public Enum PrinterTransactionControl
        Transaction = 11
        Normal = 12
    End Enum

    Public Enum PageModePrintControl
        PageMode = 1
        PrintSave = 2
        Normal = 3
        Cancel = 4
    End Enum

    Public Enum PageModePrintDirection
        None = 0
        LeftToRight = 1
        BottomToTop = 2
        RightToLeft = 3
        TopToBottom = 4
    End Enum

    <Flags>
    Public Enum PageModeDescriptors
        None = 0
        Bitmap = 1
        BarCode = 2
        BitImage = 4
        Rotation = 8
        RuledLine = 16
    End Enum

    <Flags>
    Public Enum PrintRotation
        Normal = &H1
        Right90 = &H101
        Left90 = &H102
        Rotate180 = &H103
        Barcode = &H1000
        Bitmap = &H2000
    End Enum

    Public Enum Rotation
        Normal = &H1
        Right90 = &H101
        Left90 = &H102
        Rotate180 = &H103
    End Enum

    Public Enum PrinterRotation
        Normal = &H1
        Right90 = &H101
        Left90 = &H102
        Rotate180 = &H103
    End Enum

    ''' <summary>
    ''' Only five symbologies are defined here, each with its UnifiedPOS value. The POS for .NET
    ''' BarCodeSymbology also lists others, such as Upca and Ean13, so code that names those builds
    ''' only against the real library.
    ''' </summary>
    Public Enum BarCodeSymbology
        Itf = 106
        Codabar = 107
        Code39 = 108
        Code128 = 110
        Code128Parsed = 123
    End Enum

    Public Enum BarCodeTextPosition
        None = -11
        Above = -12
        Below = -13
    End Enum

    <Flags>
    Public Enum LineDirection
        Horizontal = 1
        Vertical = 2
    End Enum

    Public Enum LineStyle
        SingleSolid = 1
        DoubleSolid = 2
        Broken = 3
        Chain = 4
    End Enum

    Public Enum MapMode
        Dots = 1
        Twips = 2
        English = 3
        Metric = 4
    End Enum

    Public Enum PrinterLogoLocation
        Top = 1
        Bottom = 2
    End Enum

    Public Enum PrinterColors
        None = 0
        Primary = 1
    End Enum

    Public Enum PrinterCartridgeNotify
        Disabled = 0
        Enabled = 1
    End Enum

    ''' <summary>
    ''' Only Unknown is defined here, while UnifiedPOS also defines cartridge states for removed,
    ''' empty, near-end, cleaning and OK.
    ''' </summary>
    Public Enum PrinterCartridgeStates
        Unknown = &H10000000
    End Enum

    Public Enum PrinterErrorLevel
        None = 1
        Recoverable = 2
        Fatal = 3
    End Enum

    Public Enum ErrorLocus
        Output = 1
        Input = 2
        InputData = 3
    End Enum

    Public Enum ErrorResponse
        Retry = 11
        Clear = 12
        ContinueInput = 13
    End Enum

    Public Enum CharacterSetCapability
        Ascii = 998
    End Enum

    <Flags>
    Public Enum PrinterMarkFeeds
        ToTakeUp = 1
        ToCutter = 2
        ToCurrentTopOfForm = 4
        ToNextTopOfForm = 8
    End Enum

    Public Enum StatisticCategories
        All = 0
        Upos = 1
        Manufacturer = 2
    End Enum

End Namespace

''' <summary>
''' Converts lengths between the printer's LDS2 units (inches or millimetres) and the four
''' point-of-service map modes, and between map modes directly. Wrappers that take an IxtaRelSO read
''' its lds2Units or MapMode and hand them to the matching ...From function, which picks a formula
''' by unit. POSToPOS routes by target mode and then by source mode to one pairwise converter. Every
''' dots conversion reads the shared dpi field, so it must be set first. Most functions return -1
''' for an unrecognised unit, while the POSToX dispatchers pass the input through unchanged.
''' </summary>
Public Module LDS2POSUnitConverter

    ''' <summary>
    ''' A single value is shared by all callers and starts at 0. At 0, the dots divisions yield
    ''' infinity or NaN, converting those to Integer throws an OverflowException, and the dots
    ''' multiplications yield 0.
    ''' </summary>
    Public dpi As Single

    'Depends on LDS2 Units!
    Public Function ToLDS2UnitsFrom(ByVal _printer As IxtaRelSO, ByVal POSMeasurement As Integer, ByVal fromMapMode As Microsoft.PointOfService.MapMode) As Single
        ' Returns an unrounded Single, because LDS2 lengths are fractional inches or millimetres.
        If _printer.lds2Units = LDS2Measurement.Inches Then
            Return LDS2POSUnitConverter.ToInchesFrom(POSMeasurement, fromMapMode)
        Else
            Return LDS2POSUnitConverter.ToMillimetersFrom(POSMeasurement, fromMapMode)
        End If
    End Function


    'Depends on LDS2 Unit.
    Public Function ToLDS2Units(ByVal _printer As IxtaRelSO, ByVal POSMeasurement As Integer) As Single
        Return ToLDS2UnitsFrom(_printer, POSMeasurement, _printer.MapMode)
    End Function

    Public Function ToMillimetersFrom(ByVal POSMeasurement As Integer, ByVal fromMapMode As Microsoft.PointOfService.MapMode) As Single

        If fromMapMode = Microsoft.PointOfService.MapMode.Dots Then
            Dim inch As Single = 25.4F
            ' Example: at dpi 254 there are 10 dots per millimetre, so 100 dots gives 10 mm.
            Dim pointsPerMillimeter As Single = LDS2POSUnitConverter.dpi / inch

            Return CType(POSMeasurement, Single) / pointsPerMillimeter
        ElseIf fromMapMode = Microsoft.PointOfService.MapMode.English Then
            ' English mode counts thousandths of an inch, so 1000 gives 25.4 mm.
            Return CType(POSMeasurement, Single) / 1000 * 25.4
        ElseIf fromMapMode = Microsoft.PointOfService.MapMode.Metric Then
            ' Metric mode counts hundredths of a millimetre, so 250 gives 2.5 mm.
            Return CType(POSMeasurement, Single) / 100
        ElseIf fromMapMode = Microsoft.PointOfService.MapMode.Twips Then
            'Not sure about this one.
            Return CType(POSMeasurement, Single) / 1440 * 25.4
        Else
            ' -1 marks a MapMode with no branch here.
            Return -1
        End If
    End Function

    Public Function ToMillimeters(ByVal _printer As IxtaRelSO, ByVal POSMeasurement As Integer) As Single
        Return ToMillimetersFrom(POSMeasurement, _printer.MapMode)
    End Function

    Public Function ToInchesFrom(ByVal POSMeasurement As Integer, ByVal fromMapMode As Microsoft.PointOfService.MapMode) As Single
        If fromMapMode = Microsoft.PointOfService.MapMode.Dots Then
            Return CType(POSMeasurement, Single) / LDS2POSUnitConverter.dpi
        ElseIf fromMapMode = Microsoft.PointOfService.MapMode.English Then
            Return CType(POSMeasurement, Single) / 1000
        ElseIf fromMapMode = Microsoft.PointOfService.MapMode.Metric Then
            ' 2540 hundredths of a millimetre, like 1440 twips, make one inch. For example, 2540
            ' Metric gives 1.0 inch.
            Return CType(POSMeasurement, Single) / 2540
        ElseIf fromMapMode = Microsoft.PointOfService.MapMode.Twips Then
            Return CType(POSMeasurement, Single) / 1440
        Else
            Return -1
        End If
    End Function

    Public Function ToInches(ByVal _printer As IxtaRelSO, ByVal POSMeasurement As Integer) As Single
        Return ToInchesFrom(POSMeasurement, _printer.MapMode)

    End Function

    'This will convert the units.
    Public Function ToPOSUnitsFrom(ByVal _printer As IxtaRelSO, ByVal LDS2Measurement As Single, ByVal fromMapMode As LDS2Measurement) As Integer
        ' The result is in the printer's MapMode; the input is taken to be in fromMapMode.
        If _printer.MapMode = Microsoft.PointOfService.MapMode.Dots Then
            ' Each target converter returns an Integer. The Single-to-Integer conversion rounds to
            ' nearest, with halves going to even.
            Return LDS2POSUnitConverter.ToDotsFrom(LDS2Measurement, fromMapMode)
        ElseIf _printer.MapMode = Microsoft.PointOfService.MapMode.English Then
            Return LDS2POSUnitConverter.ToPOSEnglishFrom(LDS2Measurement, fromMapMode)
        ElseIf _printer.MapMode = Microsoft.PointOfService.MapMode.Metric Then
            Return LDS2POSUnitConverter.ToPOSMetricFrom(LDS2Measurement, fromMapMode)
        ElseIf _printer.MapMode = Microsoft.PointOfService.MapMode.Twips Then
            Return LDS2POSUnitConverter.ToTWIPSFrom(LDS2Measurement, fromMapMode)
        Else
            Return -1
        End If
    End Function

    'Return value for objects
    Public Function ToPOSUnits(ByVal _printer As IxtaRelSO, ByVal LDS2MeasureMent As Single) As Integer
        Return ToPOSUnitsFrom(_printer, LDS2MeasureMent, _printer.lds2Units)
    End Function

    'These are to be used internally.
    Public Function ToDotsFrom(ByVal LDS2MeasurementValue As Single, ByVal fromMapMode As LDS2POSUnitConverter.LDS2Measurement) As Integer
        If fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Inches Then
            ' Example: at dpi 300, 0.5 inch gives 150 dots.
            Return CType(LDS2MeasurementValue * LDS2POSUnitConverter.dpi, Integer)
        ElseIf fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Millimeters Then
            Dim inch As Single = 25.4
            Dim pointsPerMillimeter As Single = LDS2POSUnitConverter.dpi / inch
            ' Example: at dpi 254, 2.5 mm × 10 gives 25 dots.
            Return CType(LDS2MeasurementValue * pointsPerMillimeter, Integer)
        Else
            Return -1
        End If
    End Function

    Public Function ToDots(ByVal _printer As IxtaRelSO, ByVal LDS2Measurement As Single) As Integer
        Return ToDotsFrom(LDS2Measurement, _printer.lds2Units)
    End Function

    'From LDS2 units to POS, always an integer.  Used to convert
    'from LDS units to whatever mapMode is active.
    Public Function ToPOSEnglishFrom(ByVal LDS2MeasurementValue As Single, ByVal fromMapMode As LDS2POSUnitConverter.LDS2Measurement) As Integer
        If fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Inches Then
            Return CType(LDS2MeasurementValue * 1000, Integer)
        ElseIf fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Millimeters Then
            ' Example: 12.7 mm is 0.5 inch, which gives 500.
            Return CType((LDS2MeasurementValue / 25.4) * 1000, Integer)
        Else
            Return -1
        End If
    End Function


    Public Function ToPOSEnglish(ByVal _printer As IxtaRelSO, ByVal LDS2Measurement As Single) As Integer
        Return ToPOSEnglishFrom(LDS2Measurement, _printer.lds2Units)
    End Function

    Public Function ToPOSMetricFrom(ByVal LDS2MeasurementValue As Single, ByVal fromMapMode As LDS2POSUnitConverter.LDS2Measurement) As Integer
        If fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Inches Then
            Return CType(LDS2MeasurementValue * 25.4 * 100, Integer)
        ElseIf fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Millimeters Then
            ' Example: 0.125 mm × 100 = 12.5, which rounds to 12 (half to even), while 0.375 mm
            ' gives 37.5 and rounds to 38.
            Return CType(LDS2MeasurementValue * 100, Integer)
        Else
            Return -1
        End If
    End Function
    Public Function ToPOSMetric(ByVal _printer As IxtaRelSO, ByVal LDS2Measurement As Single) As Integer
        Return ToPOSMetricFrom(LDS2Measurement, _printer.lds2Units)
    End Function
    Public Function ToTWIPSFrom(ByVal LDS2MeasurementValue As Single, ByVal fromMapMode As LDS2POSUnitConverter.LDS2Measurement) As Integer
        If fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Inches Then
            ' Example: 0.5 inch gives 720 twips, as does 12.7 mm through the millimetre branch.
            Return CType(LDS2MeasurementValue * 1440, Integer)
        ElseIf fromMapMode = LDS2POSUnitConverter.LDS2Measurement.Millimeters Then
            Return CType((LDS2MeasurementValue / 25.4) * 1440, Integer)
        Else
            Return -1
        End If
    End Function

    Public Function ToTWIPS(ByVal _printer As IxtaRelSO, ByVal LDS2Measurement As Single) As Integer
        Return ToTWIPSFrom(LDS2Measurement, _printer.lds2Units)
    End Function
    Public Enum LDS2Measurement
        Inches = 0
        Millimeters = 1
    End Enum


    'Dangerous method, used to convert from LDS units to whatever.
    Public Function LDS2ToLDS2(ByVal LDS2MeasurementValue As Single, ByVal newUnits As LDS2Measurement) As Single
        ' The input is taken to be in the opposite unit, and nothing checks this, so a value
        ' already in newUnits is still rescaled. For example, 1 with Millimeters gives 25.4, and
        ' 25.4 with Inches gives 1.
        If newUnits = LDS2Measurement.Millimeters Then
            Return LDS2MeasurementValue * 25.4
        ElseIf newUnits = LDS2Measurement.Inches Then
            Return LDS2MeasurementValue / 25.4
        Else
            Return -1
        End If
    End Function
    'Converts from a Microsoft.PointOfService.MapMode to a Microsoft.PointOfService.MapMode
    Public Function POSToPOS(ByVal POSMeasurement As Integer, ByVal oldUnits As Microsoft.PointOfService.MapMode, ByVal newUnits As Microsoft.PointOfService.MapMode) As Integer
        ' Dispatch happens in two steps: this function selects by target mode, and each POSToX
        ' function selects by source mode.
        If newUnits = Microsoft.PointOfService.MapMode.Dots Then
            Return POSToDots(POSMeasurement, oldUnits)
        ElseIf newUnits = Microsoft.PointOfService.MapMode.English Then
            Return POSToPOSEnglish(POSMeasurement, oldUnits)
        ElseIf newUnits = Microsoft.PointOfService.MapMode.Metric Then
            Return POSToPOSMetric(POSMeasurement, oldUnits)
        ElseIf newUnits = Microsoft.PointOfService.MapMode.Twips Then
            Return POSToTWIPS(POSMeasurement, oldUnits)
        Else
            'This should never happen if I'm in control of input parms...
            Return -1
        End If
    End Function
    Public Function POSToDots(ByVal POSMeasurement As Integer, ByVal oldUnits As Microsoft.PointOfService.MapMode) As Integer
        If oldUnits = Microsoft.PointOfService.MapMode.English Then
            Return POSEnglishToDots(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.Metric Then
            Return POSMetricToDots(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.Twips Then
            Return TWIPSToDots(POSMeasurement)
        Else
            ' A matching source mode, or any unlisted one, returns the input unchanged instead of
            ' -1.
            Return POSMeasurement
        End If
    End Function

    'Converts from a Microsoft.PointOfService.MapMode to Microsoft.PointOfService.MapMode English
    Public Function POSToPOSEnglish(ByVal POSMeasurement As Integer, ByVal oldUnits As Microsoft.PointOfService.MapMode) As Integer
        If oldUnits = Microsoft.PointOfService.MapMode.Dots Then
            Return DotsToPOSEnglish(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.Metric Then
            Return POSMetricToPOSEnglish(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.Twips Then
            Return TWIPSToPOSEnglish(POSMeasurement)
        Else
            Return POSMeasurement
        End If
    End Function
    Public Function POSToPOSMetric(ByVal POSMeasurement As Integer, ByVal oldUnits As Microsoft.PointOfService.MapMode) As Integer
        If oldUnits = Microsoft.PointOfService.MapMode.Dots Then
            Return DotsToPOSMetric(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.English Then
            Return POSEnglishToPOSMetric(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.Twips Then
            Return TWIPSToPOSMetric(POSMeasurement)
        Else
            Return POSMeasurement
        End If
    End Function
    Public Function POSToTWIPS(ByVal POSMeasurement As Integer, ByVal oldUnits As Microsoft.PointOfService.MapMode) As Integer
        If oldUnits = Microsoft.PointOfService.MapMode.Dots Then
            Return DotsToTWIPS(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.English Then
            Return POSEnglishToTWIPS(POSMeasurement)
        ElseIf oldUnits = Microsoft.PointOfService.MapMode.Metric Then
            Return POSMetricToTWIPS(POSMeasurement)
        Else
            Return POSMeasurement
        End If
    End Function

    'These convert between the individual map modes.
    Public Function DotsToPOSEnglish(ByVal POSMeasurement As Integer) As Integer
        ' VB's "/" always divides in floating point, so nothing is truncated before the final
        ' rounding. Example: at dpi 200, 50 dots gives 250.
        Return CType(POSMeasurement * 1000 / LDS2POSUnitConverter.dpi, Integer)
    End Function
    Public Function DotsToPOSMetric(ByVal POSMeasurement As Integer) As Integer
        Return CType(POSMeasurement * 2540 / LDS2POSUnitConverter.dpi, Integer)
    End Function
    Public Function DotsToTWIPS(ByVal POSMeasurement As Integer) As Integer
        Return CType(POSMeasurement * 1440 / LDS2POSUnitConverter.dpi, Integer)
    End Function

    Public Function POSEnglishToDots(ByVal POSMeasurement As Integer) As Integer
        ' Example: at dpi 200, 250 English gives 50 dots, the inverse of DotsToPOSEnglish.
        Return CType((POSMeasurement * LDS2POSUnitConverter.dpi / 1000), Integer)
    End Function
    Public Function POSEnglishToPOSMetric(ByVal POSMeasurement As Integer) As Integer
        ' Example: 1000 English gives 2540 Metric.
        Return CType(POSMeasurement * 2540 / 1000, Integer)
    End Function
    Public Function POSEnglishToTWIPS(ByVal POSMeasurement As Integer) As Integer
        Return CType(POSMeasurement * 1440 / 1000, Integer)
    End Function
    Public Function POSMetricToDots(ByVal POSMeasurement As Integer) As Integer
        Return CType(POSMeasurement * LDS2POSUnitConverter.dpi / 2540, Integer)
    End Function
    Public Function POSMetricToPOSEnglish(ByVal POSMeasurement As Integer) As Integer
        ' Example: 100 Metric is 39.37, which rounds to 39. Round trips through these functions
        ' can therefore drift by a unit.
        Return CType(POSMeasurement * 1000 / 2540, Integer)
    End Function

    Public Function POSMetricToTWIPS(ByVal POSMeasurement As Integer) As Integer
        ' Example: 100 Metric is 56.69, which rounds to 57 twips.
        Return CType(POSMeasurement * 1440 / 2540, Integer)
    End Function
    Public Function TWIPSToDots(ByVal POSMeasurement As Integer) As Integer
        Return CType(POSMeasurement * LDS2POSUnitConverter.dpi / 1440, Integer)
    End Function
    Public Function TWIPSToPOSEnglish(ByVal POSMeasurement As Integer) As Integer
        ' Example: 720 twips gives 500 English.
        Return CType(POSMeasurement * 1000 / 1440, Integer)
    End Function
    Public Function TWIPSToPOSMetric(ByVal POSMeasurement As Integer) As Integer
        Return CType(POSMeasurement * 2540 / 1440, Integer)
    End Function

    Public Function FromTopToFromBottom(ByVal measurement As Single, ByVal height As Single) As Single
        ' Switches a vertical position between top-relative and bottom-relative. With height 100,
        ' 30 becomes 70, and applying it again restores 30.
        Return height - measurement
    End Function

End Module

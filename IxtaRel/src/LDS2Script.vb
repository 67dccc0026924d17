''' <summary>
''' Builds an LDS2 printer command script in memory. Page-setup D commands go in DNList and element
''' F/T commands go in FNList, and GetFullScript joins them between the ^A) header and the D300/Z
''' print trailer. The constructor seeds cutter and presenter settings. AddText, AddBitmap and
''' AddBarCode take an element id from getSafeN, which scans the assembled script, and then advance
''' n. AddDN keeps one command per D prefix and for some prefixes updates the printer object's page
''' area and units. Several methods edit stored FN entries by parsing the first two comma fields
''' after the ")" and skip entries that don't parse.
''' </summary>
Public Class LDS2Script
    ''' <summary>
    ''' Next candidate element id for ^F/^T pairs. It starts at 2 because AddLine uses id 1 for
    ''' every line, and getSafeN may raise it further before use.
    ''' </summary>
    Private n As Integer = 2
    ''' <summary>
    ''' Script header, always the first command GetFullScript emits.
    ''' </summary>
    Private A As String = "^A)" & Environment.NewLine
    Private DNList As New List(Of String) ' Page formatting commands that are typically sent before anything else
    Private FNList As New List(Of String) ' Element commands that dictate where elements are currently positioned
    ''' <summary>
    ''' AddDN replaces this trailer instead of listing ^D300 in DNList. RemoveDN empties it, and
    ''' then the script ends with Z alone.
    ''' </summary>
    Private D300 As String = "^D300)1" & Environment.NewLine ' print and hard feed
    Private Z As String = "^Z)" & Environment.NewLine ' print only

    ''' <summary>
    ''' Set once the shared ^T1)line text entry has been added, so AddLine emits it only one time
    ''' however many lines are drawn.
    ''' </summary>
    Private containsLine As Boolean = False
    Private updateScriptTransactionPageSize As Boolean = False

    ''' <summary>
    ''' Seeds DNList with the cutter (^D740) and presenter mode (^D575) commands. Presenter mode "0"
    ''' skips the six ^D672 settings. Otherwise each value is written followed by an index 70 to 75;
    ''' for example, prefeed speed "5" gives "^D672)570".
    ''' </summary>
    Public Sub New(ByVal cutterParameter As String, ByVal presenterMode As String, ByVal presenterPrefeedSpeed As String, ByVal presenterPresentSpeed As String, ByVal presenterRetractSpeed As String, ByVal presenterPresentDistance As String, ByVal presenterLoopLength As String, ByVal presenterTakeLabelTimeout As String)
        DNList.Add("^D740)" & cutterParameter & Environment.NewLine)
        DNList.Add("^D575)" & presenterMode & Environment.NewLine)
        If Not "0" = presenterMode Then
            DNList.Add("^D672)" & presenterPrefeedSpeed & "70" & Environment.NewLine)
            DNList.Add("^D672)" & presenterPresentSpeed & "71" & Environment.NewLine)
            DNList.Add("^D672)" & presenterRetractSpeed & "72" & Environment.NewLine)
            DNList.Add("^D672)" & presenterPresentDistance & "73" & Environment.NewLine)
            DNList.Add("^D672)" & presenterLoopLength & "74" & Environment.NewLine)
            DNList.Add("^D672)" & presenterTakeLabelTimeout & "75" & Environment.NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Returns the lowest id, starting from n, for which no "^F"/"^T" text followed by that id
    ''' appears in the full script, and stores it in n. Matching is by substring, so "^F21)" in the
    ''' script also blocks id 2. Example: with ^F2) and ^T2) present and n = 2, the loop stops at 3.
    ''' The whole script is rebuilt for every test, and the id is not reserved; callers advance n
    ''' after adding their entry.
    ''' </summary>
    Public Function getSafeN() As Integer
        Dim script As String = GetFullScript()
        While script.Contains("^F" & n.ToString) Or script.Contains("^T" & n.ToString)
            n += 1
        End While
        Return n
    End Function

    ''' <summary>
    ''' Returns the live list, not a copy, so changes a caller makes show up in the script.
    ''' </summary>
    Public Function GetDNlist() As List(Of String)
        Return DNList
    End Function

    ''' <summary>
    ''' Appends the commands as given, with no same-prefix removal and no newline added, unlike
    ''' AddDN.
    ''' </summary>
    Public Sub AddAllDN(ByVal dns As List(Of String))
        DNList.AddRange(dns)
    End Sub

    ''' <summary>
    ''' Order is fixed: header, DN commands in insertion order, FN entries in insertion order, then
    ''' D300 (possibly empty) and Z.
    ''' </summary>
    Public Function GetFullScript() As String
        Dim fullScript As String = A

        For x = 0 To DNList.Count - 1
            fullScript += DNList(x)
        Next
        For x = 0 To FNList.Count - 1
            fullScript += FNList(x)
        Next
        fullScript += D300
        fullScript += Z

        Return fullScript

    End Function
    ''' <summary>
    ''' Adds a line element in LDS2 units. Every line uses element id 1 and the shared ^T1)line
    ''' text, so lines never consume ids from n.
    ''' </summary>
    Public Sub AddLine(ByVal printer As IxtaRelSO, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        ' Transaction mode is recognized only by this exact mode string.
        Dim inTransactionMode As Boolean = printer.getPrintMode() = "Transaction Mode"

        If Not containsLine Then
            FNList.Add("^T1)line" & Environment.NewLine)
            containsLine = True
        End If
        ' A negative x is clipped at the left edge by shrinking the width. For example, x = -10
        ' and width = 50 become x = 0 and width = 40.
        If x < 0 Then
            width += x
            x = 0
        End If
        ' y is clipped the same way only outside transaction mode. In transaction mode a negative
        ' y is kept as given.
        If Not inTransactionMode Then
            If y < 0 Then
                height += y
                y = 0
            End If
        End If
        ' In transaction mode the line is always emitted, even with zero or negative size.
        ' Otherwise it is dropped unless it still has positive size after clipping and its origin
        ' lies inside the page area converted to LDS2 units.
        If inTransactionMode Or
            (width > 0 AndAlso height > 0 AndAlso
            x < LDS2POSUnitConverter.ToLDS2Units(printer, printer.PageModeArea.X) AndAlso
            y < LDS2POSUnitConverter.ToLDS2Units(printer, printer.PageModeArea.Y)) Then

            ' Invariant culture keeps the decimal point as '.' whatever the system locale, since
            ' commas separate the fields.
            Dim lineText As String = "^F1)" & x.ToString(CultureInfo.InvariantCulture) & "," & y.ToString(CultureInfo.InvariantCulture) & ",@line," & width.ToString(CultureInfo.InvariantCulture) & "," & height.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
            FNList.Add(lineText)
        End If

    End Sub

    ''' <summary>
    ''' Adds one FN entry holding two lines: the ^F field definition and the ^T text for the same
    ''' id. The fields after y are font (lower-cased), scaleX, scaleY, AI, a fixed 1, rotation and
    ''' justification.
    ''' </summary>
    Public Sub AddText(ByVal data As String, ByVal x As Single, ByVal y As Single, ByVal font As String, ByVal scaleX As Integer, ByVal scaleY As Integer, ByVal rotation As Integer, ByVal justification As String, ByVal AI As String)

        Dim id As Integer = getSafeN()
        Dim text As String
        Dim fn As String

        ' Example of some allowed strings:
        ' ^RP)fUc,d6fo,fdefault,1, 1,1,1,0,1,1,24,30,80,1,9,?10?? 
        ' ^F2)193.5,200,@Univers Condensed,3, 4,1,1,0,20,11.250,Userge Test String??
        ' Example of the output given for TEXT command>>  FN3 = ^F2)193.5,200,@Univers Condensed,3, 4,1,1,0 


        fn = "^F" & id.ToString & ")" & x.ToString(CultureInfo.InvariantCulture) & "," & y.ToString(CultureInfo.InvariantCulture) & "," & font.ToLower & "," & scaleX.ToString & "," & scaleY.ToString & "," & AI & ",1," & rotation.ToString & "," & justification & Environment.NewLine
        text = "^T" & id.ToString & ")" & data & Environment.NewLine

        ' Both lines go in a single entry, so removeFN and ClearPrintArea delete the text together
        ' with its field definition.
        FNList.Add(fn & text)
        ' Moves past the id just used so the next getSafeN scan starts after it.
        n += 1

    End Sub

    ''' <summary>
    ''' Uses the same layout as AddText, with the AI slot fixed to 0. The name is lower-cased in the
    ''' ^F line but kept as given in the ^T line.
    ''' </summary>
    Public Sub AddBitmap(ByVal x As Single, ByVal y As Single, ByVal name As String, ByVal scaleX As Integer, ByVal scaleY As Integer, ByVal rotation As Integer, ByVal alignment As String)

        Dim id As Integer = getSafeN()

        Dim bitmap As String
        Dim fn As String

        fn = "^F" & id.ToString & ")" & x.ToString(CultureInfo.InvariantCulture) & "," & y.ToString(CultureInfo.InvariantCulture) & "," & name.ToLower & "," & scaleX.ToString & "," & scaleY.ToString & ",0,1," & rotation.ToString & "," & alignment & Environment.NewLine
        bitmap = "^T" & id.ToString & ")" & name & Environment.NewLine

        FNList.Add(fn & bitmap)
        n += 1

    End Sub

    ''' <summary>
    ''' The field order after y is symbology, SW, SH, AI, DN, rotation and alignment. The string
    ''' values are inserted verbatim, so an empty one leaves an empty field between commas.
    ''' </summary>
    Public Sub AddBarCode(ByVal data As String, ByVal x As Single, ByVal y As Single, ByVal symbology As String, ByVal SW As String, ByVal SH As String, ByVal AI As String, ByVal DN As String, ByVal rotation As Integer, ByVal alignment As String)

        ' ^F6)200,200,@pdf417,200,200, ,2,@linear,0,1,0,machine ???

        Dim id As Integer = getSafeN()
        Dim barcode As String
        Dim fn As String

        fn = "^F" & id.ToString & ")" & x.ToString(CultureInfo.InvariantCulture) & "," & y.ToString(CultureInfo.InvariantCulture) & "," & symbology & "," & SW & "," & SH & "," & AI & "," & DN & "," & rotation.ToString & "," & alignment & Environment.NewLine
        barcode = "^T" & id.ToString & ")" & data & Environment.NewLine

        FNList.Add(fn & barcode)
        n += 1

    End Sub

    Public Sub AddDataMatrix(ByVal data As String, ByVal x As Single, ByVal y As Single, ByVal configuration As String, ByVal encodingScheme As String, ByVal moduleWidth As String, ByVal tilde As String, ByVal rotation As Integer)
        ' Reuses the barcode layout, placing the Data Matrix settings in the SW, SH, AI and DN
        ' slots and leaving alignment empty.
        Me.AddBarCode(data, x, y, "@datamatrix", configuration, encodingScheme, moduleWidth, tilde, rotation, "")
    End Sub

    ''' <summary>
    ''' Adds a D command while keeping at most one per prefix: the old command with the same prefix
    ''' is removed first. Some prefixes also update state on the printer object.
    ''' </summary>
    Public Sub AddDN(ByVal command As String, ByVal _printer As IxtaRelSO)
        ' Ensure only one of each DN command exists
        RemoveDN(command)
        Try
            If Not command.EndsWith(Environment.NewLine) Then
                command += Environment.NewLine
            End If

            ' ^D300 replaces the print trailer rather than joining DNList.
            If command.StartsWith("^D300") Then
                D300 = command
                Return
            End If


            ' For ^D200), the first two comma fields are parsed as LDS2 values, converted to POS
            ' units and stored as the printer's page area; "^D200)100,200,..." sets it to the POS
            ' equivalent of 100 and 200.
            If command.StartsWith("^D200)") Then

                Dim temp() As String = command.Replace("^D200)", "").Split(",")

                Dim x As Integer = LDS2POSUnitConverter.ToPOSUnits(_printer, Single.Parse(temp(0), CultureInfo.InvariantCulture))
                Dim y As Integer = LDS2POSUnitConverter.ToPOSUnits(_printer, Single.Parse(temp(1), CultureInfo.InvariantCulture))

                _printer.setPageModeArea(x, y)
                _printer.lastD200 = command

            ElseIf command.StartsWith("^D564)") Then
                Dim isNewUnit As Boolean = False
                If command.Replace("^D564)", "").Trim() = "2" Then

                    If _printer.lds2Units = LDS2POSUnitConverter.LDS2Measurement.Inches Then
                        isNewUnit = True
                    End If
                    _printer.lds2Units = LDS2POSUnitConverter.LDS2Measurement.Millimeters
                Else
                    If _printer.lds2Units = LDS2POSUnitConverter.LDS2Measurement.Millimeters Then
                        isNewUnit = True
                    End If
                    _printer.lds2Units = LDS2POSUnitConverter.LDS2Measurement.Inches
                End If

                ' On a unit change, distanceCovered and the x and y of every FN entry are
                ' converted to the new unit, so stored positions keep their physical place.
                If isNewUnit Then
                    _printer.distanceCovered = LDS2POSUnitConverter.LDS2ToLDS2(_printer.distanceCovered, _printer.lds2Units)

                    ' Convert all FN coordinates from the old units to the new
                    For x = 0 To FNList.Count - 1
                        Try
                            ' Splits the entry into the "^Fid)" prefix, x, y and the rest. temp
                            ' keeps its leading comma, so the rebuilt entry keeps its separators.
                            ' Entries without two commas, such as "^T1)line", throw here and are
                            ' left unchanged.
                            Dim prefix As String = FNList(x).Substring(0, FNList(x).IndexOf(")") + 1)
                            Dim temp As String = FNList(x).Substring(prefix.Length)
                            Dim xString As String = temp.Substring(0, temp.IndexOf(","))
                            temp = temp.Substring(xString.Length + 1)
                            Dim yString As String = temp.Substring(0, temp.IndexOf(","))
                            temp = temp.Substring(yString.Length)

                            Dim xF As Single = Convert.ToSingle(xString, CultureInfo.InvariantCulture)
                            Dim yF As Single = Convert.ToSingle(yString, CultureInfo.InvariantCulture)

                            xF = LDS2POSUnitConverter.LDS2ToLDS2(xF, _printer.lds2Units)
                            yF = LDS2POSUnitConverter.LDS2ToLDS2(yF, _printer.lds2Units)

                            FNList(x) = prefix & xF.ToString(CultureInfo.InvariantCulture) & "," & yF.ToString(CultureInfo.InvariantCulture) & temp

                        Catch ex As Exception

                        End Try
                    Next
                End If

            End If

            ' Reached only when no step above threw. If parsing fails, the command is not added,
            ' but the old one with the same prefix has already been removed.
            DNList.Add(command)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes the first DN entry that starts with the command's text before ")", for example
    ''' "^D200" for "^D200)400,300"; only one entry is removed. A command without ")" makes
    ''' Substring throw, which is caught, so nothing is removed.
    ''' </summary>
    Public Sub RemoveDN(ByVal command As String)
        Try
            ' ^D300 lives in its own field, so it is emptied rather than searched for.
            If command.StartsWith("^D300") Then
                D300 = ""
                Return
            End If

            Dim search As String = command.Substring(0, command.IndexOf(")"))

            For x = 0 To DNList.Count - 1
                If DNList(x).StartsWith(search) Then
                    DNList.RemoveAt(x)
                    Return
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends a raw FN command. Its id is not tracked in n, but getSafeN still skips it because it
    ''' scans the full script.
    ''' </summary>
    Public Sub AddFN(ByVal command As String)

        Try
            If Not command.EndsWith(Environment.NewLine) Then
                command += Environment.NewLine
            End If
            FNList.Add(command)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes every FN entry that contains the command's text before ")". Matching is by substring
    ''' anywhere in the entry, so "^F3" also removes entries holding "^F30)". Stepping i back after
    ''' a removal re-checks the entry that moved into that slot.
    ''' </summary>
    Public Sub removeFN(ByVal command As String)
        Try
            Dim search As String = command.Substring(0, command.IndexOf(")"))

            Dim i As Integer = 0
            While True
                If i >= FNList.Count Then
                    Return
                End If
                If FNList(i).Contains(search) Then
                    FNList.RemoveAt(i)
                    i -= 1
                End If
                i += 1
            End While

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes every FN entry whose origin lies inside the printer's page-mode print area, edges
    ''' included. The area's y is measured from the opposite edge of the page area: with
    ''' PageModeArea.Y 1000, print area Y 100 and height 200, y is 1000 - 300 = 700 before
    ''' conversion.
    ''' </summary>
    Public Sub ClearPrintArea(ByVal _printer As IxtaRelSO)
        Try
            Dim x As Single = LDS2POSUnitConverter.ToLDS2Units(_printer, _printer.PageModePrintArea.X)
            Dim y As Single = LDS2POSUnitConverter.ToLDS2Units(_printer, _printer.PageModeArea.Y - (_printer.PageModePrintArea.Y + _printer.PageModePrintArea.Height))
            Dim width As Single = LDS2POSUnitConverter.ToLDS2Units(_printer, _printer.PageModePrintArea.Width)
            Dim height As Single = LDS2POSUnitConverter.ToLDS2Units(_printer, _printer.PageModePrintArea.Height)

            ' The For bound is fixed at entry, so the guard below stops the loop once removals
            ' have shortened the list. i -= 1 re-visits the slot that a removal refilled.
            For i = 0 To FNList.Count - 1
                If i >= FNList.Count Then
                    Return
                End If
                ' Entries whose first two fields are not numbers fall into the inner catch and are
                ' kept.
                Try
                    Dim prefix As String = FNList(i).Substring(0, FNList(i).IndexOf(")") + 1)
                    Dim temp As String = FNList(i).Substring(prefix.Length)
                    Dim xString As String = temp.Substring(0, temp.IndexOf(","))
                    temp = temp.Substring(temp.IndexOf(",") + 1)
                    Dim yString As String = temp.Substring(0, temp.IndexOf(","))

                    Dim elementX As Single = Single.Parse(xString, CultureInfo.InvariantCulture)
                    Dim elementY As Single = Single.Parse(yString, CultureInfo.InvariantCulture)

                    If elementX >= x And elementX <= x + width And elementY >= y And elementY <= y + height Then
                        FNList.RemoveAt(i)
                        i -= 1
                    End If

                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

        End Try

    End Sub

    Public Function getUpdateScriptTransactionPageSize() As Boolean
        Return updateScriptTransactionPageSize
    End Function

    ''' <summary>
    ''' Replaces the second field of the first ^D200) command with lds2Size. When updateFNs is set,
    ''' it also shifts every FN entry's y by the size change. Example: "^D200)400,300,..." with
    ''' lds2Size 500 becomes "^D200)400,500,..." and newOriginY = 200, so an entry at y 20 moves to
    ''' 220.
    ''' </summary>
    Public Sub SetTransactionPageSize(ByVal _printer As IxtaRelSO, ByVal lds2Size As Single, ByVal updateFNs As Boolean)

        Dim newOriginY As Single = 0

        ' This loop has no catch, so a ^D200) entry with fewer than two commas makes the method
        ' throw. With no ^D200) present, newOriginY stays 0 and FN y values keep their values.
        For i = 0 To DNList.Count - 1
            If DNList(i).StartsWith("^D200)") Then
                Dim prefix As String = DNList(i).Substring(0, DNList(i).IndexOf(",") + 1)
                Dim temp As String = DNList(i).Substring(prefix.Length)
                Dim y As String = temp.Substring(0, temp.IndexOf(","))
                temp = temp.Substring(y.Length)

                Dim yF As Single = Convert.ToSingle(y, CultureInfo.InvariantCulture)

                newOriginY = lds2Size - yF
                DNList(i) = prefix + lds2Size.ToString(CultureInfo.InvariantCulture) + temp
                Exit For
            End If
        Next
        If updateFNs Then
            For j = 0 To FNList.Count - 1
                Try
                    ' The prefix runs through the first comma, so for "^F2)10,20,..." y is "20".
                    ' Entries without two commas are skipped.
                    Dim prefix As String = FNList(j).Substring(0, FNList(j).IndexOf(",") + 1)
                    Dim temp As String = FNList(j).Substring(prefix.Length)
                    Dim y As String = temp.Substring(0, temp.IndexOf(","))
                    temp = temp.Substring(y.Length)

                    Dim yF As Single = Convert.ToSingle(y, CultureInfo.InvariantCulture)

                    yF += newOriginY
                    FNList(j) = prefix + yF.ToString(CultureInfo.InvariantCulture) + temp

                Catch ex As Exception

                End Try
            Next
        End If

    End Sub

    ''' <summary>
    ''' Overwrites the sixth comma field (index 5) of the first ^D200) command with value. A command
    ''' with fewer than six fields throws IndexOutOfRangeException to the caller.
    ''' </summary>
    Public Sub setDetectionValue(ByVal value As String)
        For i = 0 To DNList.Count - 1
            If DNList(i).Contains("^D200)") Then
                Dim temp As String() = DNList(i).Split(",")
                temp(5) = value
                DNList(i) = ""
                For j = 0 To temp.Length - 1
                    If j > 0 Then
                        DNList(i) += ","
                    End If
                    DNList(i) += temp(j)
                Next
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites the first ^D740) command to 1 or 0, or appends one if none exists, so the script
    ''' holds a cutter setting either way.
    ''' </summary>
    Public Sub setCutterEnabled(ByVal enabled As Boolean)
        Dim found As Boolean = False
        For i = 0 To DNList.Count - 1
            If DNList(i).Contains("^D740)") Then
                found = True
                If enabled Then
                    DNList(i) = "^D740)1" & Environment.NewLine
                Else
                    DNList(i) = "^D740)0" & Environment.NewLine
                End If
                Exit For
            End If
        Next
        If Not found Then
            If enabled Then
                DNList.Add("^D740)1" & Environment.NewLine)
            Else
                DNList.Add("^D740)0" & Environment.NewLine)
            End If
        End If
    End Sub
End Class

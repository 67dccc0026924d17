' Translates bar code requests between point-of-service conventions and the LDS2 printer form.
' Code128 data carries brace-prefixed control codes; it is padded, measured, stripped for display,
' or rewritten into "#"-prefixed codes. POSToLDS2Code128 calls the private padding step first, so
' that subset C runs hold an even number of characters before rewriting. DotsOfCode128Data and
' Code128HumanReadable work on the unpadded brace form on their own. The Data Matrix and PDF417
' readers pull bit fields out of the packed BarCodeSymbology integer. The Is... tests match either
' its low nine bits or an exact whole value.
Imports Microsoft.PointOfService

Public Module LDS2POSBarCodeConverter
    ''' <summary>
    ''' The low nine bits (511) of a symbology value hold its type. IsDataMatrix and IsPDF417
    ''' compare only these bits, which leaves the higher bits free for the packed settings read by
    ''' the other functions.
    ''' </summary>
    Dim symbologyTypeMask As Integer = 511

    'Like it says, adds leading zeros to context c values
    'so the number of characters is an even number.
    Private Function POSCode128AddLeadingZeros(ByVal POSData As String) As String
        Dim tempString As String = POSData
        ' Each entry is a "letter,braceIndex" string, for example "C,4" for a "{C" whose brace is
        ' at index 4. The second loop parses these back apart.
        Dim cListPositions As New List(Of String)
        For i As Integer = 0 To POSData.Length - 1
            If POSData(i) = "{"c Then
                If i + 1 < POSData.Length Then
                    ' Advancing the loop variable here skips the code letter, so it is never
                    ' treated as data. The recorded index is the brace's, one before the letter.
                    i += 1
                    If POSData(i) = "A"c Or POSData(i) = "B"c Or POSData(i) = "C"c Then
                        cListPositions.Add(POSData(i) & "," & i - 1)
                    End If
                End If
            End If
        Next i
        'Loop through the list and count how many c's in a row there are.
        'If an uneven amount of c's exist, add a leading "0" to the first c in the group of c's.
        'Make sure the number is only added to "C" groups in uneven numbers.
        Dim offset As Integer = 0
        For i As Integer = 0 To cListPositions.Count - 1
            If cListPositions(i).Contains("C") Then
                ' A span runs from this switch's brace to the next A/B/C switch's brace, or to the
                ' end. It includes the two characters of "{C", so an odd span means an odd count
                ' of characters after it. Codes such as "{1" are not recorded, so they count
                ' toward the span. Example: "{C12345" gives 7 - 0 = 7, which is odd, so it becomes
                ' "{C012345".
                Dim index1 As Integer = Integer.Parse(cListPositions(i).Split(","c)(1))
                ' The last group runs to the end of the data.
                Dim index2 As Integer = POSData.Length
                If i + 1 < cListPositions.Count Then index2 = Integer.Parse(cListPositions(i + 1).Split(","c)(1))
                Dim Number As Integer = index2 - index1
                If Number Mod 2 = 1 Then
                    ' index1 comes from the unpadded POSData, so offset adds one for each zero
                    ' already inserted to keep positions aligned in tempString. index1 + 2 is the
                    ' first character after "{C".
                    tempString = tempString.Substring(0, index1 + 2 + offset) & "0" & tempString.Substring(index1 + 2 + offset)
                    offset += 1
                End If
            End If
        Next
        Return tempString

    End Function
    'Gives the number of dots the Code128 data is going to print.
    Public Function DotsOfCode128Data(ByVal POSData As String) As Integer
        ' Width of each plain character in the current subset. It starts at 11, so data with no
        ' leading switch is measured as non-C.
        Dim numberOfDots As Single = 11 's for B, A, D
        Dim totalDots As Single = 0
        Dim i As Integer = 0
        Dim foundBrace As Boolean = False

        While i < POSData.Length
            If foundBrace Then
                'Depending on subset, space for a c is 5.5  Else 11 for b, a, d, ect.
                If POSData(i) = "C"c Then
                    numberOfDots = 5.5
                ElseIf POSData(i) = "A"c Or POSData(i) = "B"c Then
                    numberOfDots = 11
                End If
                'A normal character
                foundBrace = False
                i += 1
                ' Every two-character brace code counts as one 11-dot symbol, whatever its letter.
                ' Only A, B and C change the width used for later plain characters.
                totalDots += 11 'LDS2 normal characters are 11 dots
            Else
                ' A "{" as the very last character sets foundBrace, but the loop then ends, so it
                ' adds nothing.
                If POSData(i) = "{"c Then
                    foundBrace = True
                    i += 1
                Else
                    totalDots += numberOfDots
                    i += 1
                End If
            End If
        End While
        ' Example: "{C1234" gives 11 for "{C", plus 4 × 5.5 = 22, plus 24, for 57. The Single
        ' total converts implicitly to the Integer return, rounding halves to even, so "{C123"
        ' gives 51.5 and returns 52.
        totalDots += 24 'Start, stop, check char
        Return totalDots

    End Function


    Public Enum Code128Subset
        A = 0
        B = 1
        C = 2
    End Enum

    Public Function POSToLDS2Code128(ByVal POSData As String) As String
        ' The indexes below walk the padded string, not POSData.
        Dim POSDataModified As String = POSCode128AddLeadingZeros(POSData)
        ' A leading switch sets mySubset, and each later switch changes it.
        Dim mySubset As Code128Subset = Code128Subset.B
        Dim finalResultString As String = ""
        Dim i As Integer = 0
        ' Needs at least one character, and two when the first is "{", since both indexes are read
        ' without a length check.
        If POSDataModified(0) = "{"c Then
            If POSDataModified(1) = "A"c Then
                mySubset = Code128Subset.A
                finalResultString = "#7"
            ElseIf POSDataModified(1) = "B"c Then
                mySubset = Code128Subset.B
                finalResultString = "#8"
            ElseIf POSDataModified(1) = "C"c Then
                mySubset = Code128Subset.C
                finalResultString = "#9"
            End If
            ' Set to 2 even when the second character is not A, B or C, so a leading "{1" emits
            ' nothing.
            i = 2
        Else
            i = 0
        End If

        ' Holds the "{" while its code letter is awaited. The Char default, Chr(0), means no brace
        ' is pending.
        Dim foundSystemArg As Char = Nothing

        'Go through every character in the string.
        For j As Integer = i To POSDataModified.Length - 1
            If foundSystemArg = Nothing Then
                If POSDataModified(j) = "{"c Then
                    foundSystemArg = POSDataModified(j)
                ElseIf POSDataModified(j) = "#"c Then
                    ' A literal "#" is doubled because the output marks control codes with "#"
                    ' followed by a digit.
                    finalResultString += "##"
                Else
                    finalResultString += POSDataModified(j)
                End If
            Else
                ' Mid-data switches emit "#5", "#4" and "#3", unlike the leading-switch codes
                ' "#7", "#8" and "#9". They also update mySubset, which the "{4" case reads.
                If POSDataModified(j) = "A"c Then
                    finalResultString += "#5"
                    mySubset = Code128Subset.A
                ElseIf POSDataModified(j) = "B"c Then
                    finalResultString += "#4"
                    mySubset = Code128Subset.B
                ElseIf POSDataModified(j) = "C"c Then
                    finalResultString += "#3"
                    mySubset = Code128Subset.C
                ElseIf POSDataModified(j) = "1"c Then
                    finalResultString += "#6"
                ElseIf POSDataModified(j) = "2"c Then
                    finalResultString += "#1"
                ElseIf POSDataModified(j) = "3"c Then
                    finalResultString += "#0"
                ElseIf POSDataModified(j) = "4"c Then
                    ' In subset C, "{4" emits nothing at all.
                    If mySubset = Code128Subset.A Then
                        finalResultString += "#5"
                    ElseIf mySubset = Code128Subset.B Then
                        finalResultString += "#4"
                    End If
                ElseIf POSDataModified(j) = "S"c Then
                    finalResultString += "#2"
                ElseIf POSDataModified(j) = "{"c Then
                    ' "{{" yields one literal "{". An unlisted letter matches no branch, so both
                    ' it and its brace are dropped.
                    finalResultString += "{"
                End If
                foundSystemArg = Nothing
            End If
        Next
        Return finalResultString
    End Function

    Public Function DataMatrixLeftDimension(ByVal symbology As BarCodeSymbology) As Integer
        ' The >> here is arithmetic, but the Byte.MaxValue mask removes any copied sign bits,
        ' leaving bits 24 to 31.
        Return (symbology >> 24) And Byte.MaxValue
    End Function

    Public Function DataMatrixRightDimension(ByVal symbology As BarCodeSymbology) As Integer
        Return (symbology >> 16) And Byte.MaxValue
    End Function

    Public Function DataMatrixEncodingScheme(ByVal symbology As BarCodeSymbology) As String
        ' Three bits, 13 to 15. A value of 0, or the unlisted 5, 6 and 7, all stay "auto".
        Dim bits As Integer = (symbology >> 13) And 7
        Dim returnValue As String = "auto"
        If bits = 1 Then
            returnValue = "ASCII"
        ElseIf bits = 2 Then
            returnValue = "C40"
        ElseIf bits = 3 Then
            returnValue = "Text"
        ElseIf bits = 4 Then
            returnValue = "Base256"
        End If
        Return returnValue
    End Function

    Public Function DataMatrixTilde(ByVal symbology As BarCodeSymbology) As Integer
        ' Bit 12 alone, so the result is 0 or 1.
        Return (symbology >> 12) And 1
    End Function

    Public Function PDF417VerticalScale(ByVal symbology As BarCodeSymbology) As Integer
        ' Bits 25 to 31 (mask 127). The horizontal scale uses 18 to 24, codewords 13 to 17 (mask
        ' 31) and the ECC number 9 to 12 (mask 15). That places the ECC field just above the nine
        ' type bits.
        Return (symbology >> 25) And (Math.Pow(2, 7) - 1)
    End Function

    Public Function PDF417HorizontalScale(ByVal symbology As BarCodeSymbology) As Integer
        Return (symbology >> 18) And (Math.Pow(2, 7) - 1)
    End Function
    Public Function PDF417Codewords(ByVal symbology As BarCodeSymbology) As Integer
        Return (symbology >> 13) And (Math.Pow(2, 5) - 1)
    End Function
    Public Function PDF417ECCNumber(ByVal symbology As BarCodeSymbology) As Integer
        Return (symbology >> 9) And (Math.Pow(2, 4) - 1)
    End Function
    Public Function IsMSI0(ByVal symbology As BarCodeSymbology) As Boolean
        ' These four tests compare the whole value with no mask, so any setting bits above the
        ' type make them False.
        Return symbology = CType(501, BarCodeSymbology)
    End Function

    Public Function IsMSI1(ByVal symbology As BarCodeSymbology) As Boolean
        Return symbology = CType(502, BarCodeSymbology)
    End Function

    Public Function IsMSI2(ByVal symbology As BarCodeSymbology) As Boolean
        Return symbology = CType(503, BarCodeSymbology)
    End Function

    Public Function IsPostnet(ByVal symbology As BarCodeSymbology) As Boolean
        Return symbology = CType(504, BarCodeSymbology)
    End Function

    ''' <summary>
    ''' Removes brace control codes to leave printable text. The bound stops one short of the end,
    ''' so the character after a "{" always exists, and a trailing "{" is kept. Example:
    ''' "{B12{{3{C45" becomes "12{345".
    ''' </summary>
    Public Function Code128HumanReadable(ByVal data As String)
        Dim i As Integer = 0
        While i < data.Length - 1
            If data(i) = "{" Then
                i += 1
                If data(i) = "S" Or data(i) = "A" Or data(i) = "B" Or data(i) = "C" Or data(i) = "1" Or data(i) = "2" Or data(i) = "3" Or data(i) = "4" Then
                    data = data.Remove(i - 1, 2)
                    ' Stepping back two and then forward one lands where the brace was. That
                    ' position now holds the next unread character.
                    i -= 2
                ElseIf data(i) = "{" Then
                    ' For "{{", the second brace is removed. Stepping back one and then forward
                    ' one moves past the kept brace, so it is not read as a new code start. A
                    ' brace before any other character is left alone.
                    data = data.Remove(i, 1)
                    i -= 1
                End If
            End If
            i += 1
        End While
        Return data
    End Function
    Public Function IsDataMatrix(ByVal symbology As BarCodeSymbology) As Boolean
        ' Example: a PDF417 value with a nonzero ECC field still passes IsPDF417, because bits 9
        ' and up are masked away.
        Return (symbology And symbologyTypeMask) = 203
    End Function

    Public Function IsPDF417(ByVal symbology As BarCodeSymbology) As Boolean
        Return (symbology And symbologyTypeMask) = 201
    End Function

End Module

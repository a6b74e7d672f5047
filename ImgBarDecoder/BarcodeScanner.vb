' Reads barcodes from a bitmap one pixel row at a time. Each row is locked as 1-bit pixels, copied
' into a byte buffer and turned into runs of one color with their widths. The runs are searched
' for a stretch whose widths group into narrow and wide (in bit-by-bit mode, one to four units),
' and each run is mapped to a letter. A stretch with wide enough white space on both sides goes to
' the barcode definition to decode, and decoded strings collect across all rows. Row state lives
' in member fields that each row overwrites, so scans must not overlap.
Imports System.Drawing
Imports System
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Friend Class BarcodeScanner
    ''' <summary>
    ''' Index 0 holds 128 and index 7 holds 1, so pixel x of a row is read from the most significant
    ''' bit first.
    ''' </summary>
    Private cBitMask() As Byte = New Byte(7) {}
    Private cScanRow() As Byte
    ''' <summary>
    ''' After CalcBars this is the count of runs, and cBarWidth and cBarBlack are parallel arrays
    ''' indexed by run.
    ''' </summary>
    Private nBar As Integer
    Dim cBarWidth() As Integer
    Dim cBarBlack() As Boolean
    Dim cOffset, cLength As Integer
    ''' <summary>
    ''' Narrow and wide widths in pixels, set by CalcNWWidth and read by NWBarType and the white
    ''' space check.
    ''' </summary>
    Dim cNWidth, cWWidth As Integer
    Dim cBCDef As BarcodeDef
    Dim cResult As BarcodesResultCollection
    ''' <summary>
    ''' Flipped on every row scan, so successive rows alternate between the two bit-by-bit
    ''' classification branches of NWBarType.
    ''' </summary>
    Dim BarCodeAlgoritm As Boolean = False

    ReadOnly Property Result() As BarcodesResultCollection
        Get
            ' Scan replaces the collection on each call, so it holds only that bitmap's results
            ' and is Nothing before the first scan.
            Return cResult
        End Get
    End Property

    Friend Sub Scan(ByVal bmp As Bitmap)
        ' Locking as Format1bppIndexed gives every row packed 1-bit pixels, which is the layout
        ' IsBlack expects.
        Dim bmd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed)
        Dim line() As Byte
        Dim x, y As Integer
        Try
            cResult = New BarcodesResultCollection
            ' One buffer of Stride bytes is reused for every row; Stride can exceed Width / 8
            ' because of row padding.
            ReDim line(bmd.Stride - 1)
            For y = 0 To bmp.Height - 1
                For x = 0 To bmd.Stride - 1
                    line(x) = Marshal.ReadByte(bmd.Scan0, bmd.Stride * y + x)
                Next x
                ' Only Width pixels are scanned, so padding bits at the end of the row never
                ' become a run.
                Scan(line, 0, bmp.Width)
            Next
            ' Runs once, after every row has added its decoded strings.
            cResult.Remove((cBCDef.MinHeight))
        Finally
            bmp.UnlockBits(bmd)
        End Try

    End Sub

    Private Sub Scan(ByVal ScanRow() As Byte, ByVal offset As Integer, ByVal Length As Integer)
        cScanRow = ScanRow ' Scan Row auf Membervaribel übertragen
        cLength = Length
        cOffset = offset
        ' Runs must be rebuilt before the search, because the search reads nBar and the run arrays
        ' filled here.
        CalcBars(cBCDef.IsBarcodeBitByBit)
        Scan(cBCDef.IsBarcodeBitByBit)
    End Sub

    Private Sub CalcBars(ByVal ISBitByBit As Boolean)
        Dim x As Integer        'Laufvariable
        Dim nBlack As Boolean   'Zustand des Pixel

        'Initialisieren
        nBar = 0
        ' Slots left unused past nBar stay at 0.
        ReDim cBarWidth(10)
        ReDim cBarBlack(10)
        ' The first pixel sets the color of run 0, so run 0 starts at width 0 and the loop's first
        ' step counts that pixel into it.
        cBarBlack(0) = Me(cOffset)

        For x = 0 To cLength - 1
            ' Suchfeld Vergößern, falls nötig
            If nBar >= cBarWidth.Length - 1 Then
                ' The arrays grow once nBar reaches the last index, so nBar + 1 is always a valid
                ' slot; at nBar 10 they grow to 21 entries.
                ReDim Preserve cBarWidth(nBar * 2)
                ReDim Preserve cBarBlack(nBar * 2)
            End If
            'Zustand des Pixel erfassen
            nBlack = Me(cOffset + x)
            'prüfen, ob neuer Balken beginnt
            If cBarBlack(nBar) = nBlack Then
                'Balken noch nicht zu ende (Farbe stimmt überein)
                cBarWidth(nBar) += 1
            Else
                'Farbe hat gewechselt d.h. neuer Balken
                nBar += 1
                cBarBlack(nBar) = nBlack
                cBarWidth(nBar) = 1
            End If
        Next
        ' Turns the index of the last run into a count; for example pixels black, black, white,
        ' white, white give widths 2 and 3 and nBar 2.
        nBar += 1
    End Sub

    Private Sub Scan(ByVal ISBitByBit As Boolean)

        Dim b As Integer
        Dim x As Integer
        Dim nW As Boolean
        Dim nNW As Integer

        'mindestanzahld der Balken
        cBCDef.MinBarCount = 23

        ' Toggles on every row.
        If BarCodeAlgoritm = False Then
            BarCodeAlgoritm = True
        Else
            BarCodeAlgoritm = False
        End If

        ' Starting at 1 keeps run b - 1 available as the leading white space.
        b = 1

        ' Only starts a search while at least MinBarCount runs remain after b.
        While (b < nBar - cBCDef.MinBarCount)
            ' A code may only start on a black run.
            If cBarBlack(b) Then        'b ist ein N- oder W-Balken
                If CalcNWWidth(b, cBCDef.MinBarCount) Then
                    'codestartsuchen
                    Dim nAnfang As Integer
                    Dim sBuilderTMP As New Text.StringBuilder
                    nAnfang = b
                    ' x follows b, so after the loop and the decrement it points at the last run
                    ' that was classified.
                    x = b

                    'endsuche
                    While (b < nBar)
                        nNW = NWBarType(cBarWidth(b), ISBitByBit, BarCodeAlgoritm)
                        ' A width outside tolerance ends the stretch; b stays on that run, and the
                        ' outer loop resumes from it.
                        If nNW = -1 Then Exit While
                        If nNW = 0 Then sBuilderTMP.Append("n")
                        If nNW = 1 Then sBuilderTMP.Append("w")
                        If nNW = 2 Then sBuilderTMP.Append("v")
                        If nNW = 3 Then sBuilderTMP.Append("m")
                        b += 1
                        x += 1
                    End While
                    x -= 1

                    'prüfen, ob w-space davor und dahinter liegende balken
                    nW = (cBarWidth(nAnfang - 1) >= cBCDef.PctMinWhiteSpace * cWWidth)
                    ' A stretch that reaches the row's last run has no trailing space and is
                    ' dropped.
                    If nW Then nW = (x < nBar - 1)  'rechts weiteren balken gab
                    If nW Then nW = (cBarWidth(x + 1) >= cBCDef.PctMinWhiteSpace * cWWidth)
                    If nW Then
                        Dim s As String


                        ' The definition receives one letter per run: n narrow, w wide, v three
                        ' units, m four units.
                        s = cBCDef.Decode((sBuilderTMP.ToString))

                        ' An empty string means the definition rejected the pattern.
                        If s <> "" Then

                            cResult.Add(s)

                        End If
                    End If

                Else
                    b += 1
                End If
            Else
                b += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns 0 for narrow, 1 for wide, and -1 when the width is beyond the tolerance from both.
    ''' Bit-by-bit mode adds 2 and 3 for three and four units, and gives -1 only for a width beyond
    ''' the tolerance outside the narrow to wide range. A wider bar there, or a unit of 0, reaches
    ''' End Function and yields 0.
    ''' </summary>
    Private Function NWBarType(ByVal Width As Integer, ByVal isBitToBit As Boolean, ByVal Alg As Boolean) As Integer

        Dim dbl As Double
        If (isBitToBit = False) Then
            '/ ==========================================================================================

            dbl = Math.Min(Math.Abs(Width - cNWidth), Math.Abs(Width - cWWidth))
            ' Example: narrow 2, wide 6 and a factor of 0.25 give a tolerance of 1, so width 3 is
            ' narrow (distance 1) and width 4 is rejected (distance 2).
            Dim dblTolerance As Double = (cWWidth - cNWidth) * cBCDef.PctNWTolerance

            If dbl > dblTolerance Then Return -1
            ' A width equally far from both counts as wide.
            If (Math.Abs(Width - cNWidth) < Math.Abs(Width - cWWidth)) Then
                '/ N:
                Return 0
            Else
                '/W:
                Return 1
            End If
            '/ ==========================================================================================

        Else
            ' The widths of two and three units lie between the narrow and the wide bar.
            dbl = Math.Max(0, Math.Max(cNWidth - Width, Width - cWWidth))
            Dim dblTolerance As Double = (cWWidth - cNWidth) * cBCDef.PctNWTolerance


            Dim unit As Double
            If Alg = True Then
                ' Example: wide 8 and 4 bar widths give a unit of 2, so width 5 falls in (4, 6]
                ' and returns 2.
                unit = Math.Round(((cWWidth / cBCDef.BarWidths)), MidpointRounding.AwayFromZero)
                If unit <> 0 Then
                    If dbl > dblTolerance Then Return -1

                    If Width <= unit Then
                        Return 0

                    End If


                    If Width > unit And Width <= unit * 2 Then
                        Return 1
                    End If


                    If Width > unit * 2 And Width <= unit * 3 Then
                        Return 2

                    End If


                    If Width > unit * 3 And Width <= unit * 4 Then
                        Return 3
                    End If


                End If
            Else
                unit = Math.Round(cWWidth / cBCDef.BarWidths)
                If unit <> 0 Then
                    Dim d As Integer
                    ' Math.Round rounds halves to even here, so with a unit of 2, width 5 gives
                    ' 2.5, then d is 2 and the result is 1, where the other branch gives 2.
                    d = CInt(Math.Round(Width / unit))
                    If dbl > dblTolerance Then Return -1
                    If d = 1 Then
                        Return 0
                    End If
                    If d = 2 Then
                        Return 1
                    End If
                    If d = 3 Then
                        Return 2
                    End If
                    If d = 4 Then
                        Return 3
                    End If
                End If
            End If
        End If
    End Function

    Private Function CalcNWWidth(ByVal Pos As Integer, ByVal Length As Integer) As Boolean
        Dim i, tmp As Integer
        Dim MaxNW As Double
        Dim barWidthMin As Integer
        Dim barWidthMax As Integer

        ' Both limits start from the candidate start run, so a lone run yields min equal to max.
        barWidthMin = cBarWidth(Pos)
        barWidthMax = cBarWidth(Pos)

        If (cBCDef.IsBarcodeBitByBit) Then
            ' This covers the rest of the row, stops at the first bar wider than 25 pixels, and
            ' skips the row's last bar and the unused slots of the array after it.
            For i = 0 To nBar - 3
                If (Pos + i < nBar - 1) Then
                    tmp = cBarWidth(Pos + i)
                    If (tmp > 25) Then
                        Exit For
                    End If
                    If (tmp > barWidthMax) Then
                        barWidthMax = tmp
                    End If
                    If (tmp < barWidthMin) Then
                        barWidthMin = tmp
                    End If
                End If
            Next
        Else
            ' Outside bit-by-bit mode only the next Length runs are measured, so a stretch shorter
            ' than Length runs fails later or reads zero-width slots.
            For i = 0 To Length - 1
                tmp = cBarWidth(Pos + i)
                If (tmp > barWidthMax) Then
                    barWidthMax = tmp
                End If
                If (tmp < barWidthMin) Then
                    barWidthMin = tmp
                End If
            Next
        End If

        ' Rejects when the widest run is more than MaxFktNW times the narrowest; zeroing the
        ' widths leaves no narrow and wide pair set after a failed call.
        If (barWidthMin * cBCDef.MaxFktNW) < barWidthMax Then
            cWWidth = 0
            cNWidth = 0
            Return False
        End If

        MaxNW = 0

        For i = 0 To Length - 1
            ' The distance of each run to the nearer of the two extremes; in bit-by-bit mode this
            ' still covers only Length runs.
            tmp = Math.Min(Math.Abs(cBarWidth(Pos + i) - barWidthMin), Math.Abs(cBarWidth(Pos + i) - barWidthMax))
            If tmp > MaxNW Then
                MaxNW = tmp
            End If
        Next

        ' Example: widths 2, 2, 6, 5, 2 and a factor of 0.25 give a tolerance of 1, and the 5 is 1
        ' from 6, so the runs pass.
        Dim Tol As Double = (barWidthMax - barWidthMin) * cBCDef.PctNWTolerance
        If MaxNW > Tol Then
            cWWidth = 0
            cNWidth = 0
            Return False
        End If

        ' These widths then drive NWBarType and the white space check for the whole stretch.
        cWWidth = barWidthMax
        cNWidth = barWidthMin
        Return True
    End Function

    Default Friend ReadOnly Property IsBlack(ByVal x As Integer) As Boolean
        Get
            ' A clear bit counts as black; for x = 10 this tests byte 1 with mask 32.
            Return (cScanRow(x \ 8) And cBitMask(x Mod 8)) = 0
        End Get
    End Property

    Private Sub CreateBitMask()
        Dim m As Byte = 1
        Dim i As Integer
        For i = 0 To 7
            cBitMask(7 - i) = m
            ' Skipping the last doubling keeps m from reaching 256, which would overflow a Byte.
            If (i < 7) Then
                m = m * 2
            End If
        Next i
    End Sub

    Friend Sub New(ByVal bcd As BarcodeDef)
        cBCDef = bcd
        ' The mask must be built before IsBlack reads any row.
        CreateBitMask()
    End Sub

End Class

' Maps letter-pattern strings read from a barcode scan back to text, for one of nine symbologies
' chosen when the object is built. New runs a single table builder, which fills hash (and, for the
' EAN family, rightHash and parityHash), sets the start, stop and centre patterns, and sets the
' inherited lengths and tolerances. Decode then routes by CodeType to one of five scanners. Each
' scanner checks a start pattern, consumes fixed-length windows through the tables while more than
' one symbol length remains, and accepts the text only when a stop pattern follows. Every
' rejection returns an empty string, never partial text.
Imports System.Text

''' <summary>
''' One instance decodes one symbology. New runs a single builder that fills the three hashtables
''' with Add, and the decoders only read them afterwards, so decoding another type needs another
''' instance rather than a second builder call.
''' </summary>
Class DefBarcode
    Inherits BarcodeDef

    ''' <summary>
    ''' Selects both the table builder New runs and the scanner Decode calls. UPCA builds the same
    ''' tables as EAN13 and differs only in the final checks of DecodeEAN.
    ''' </summary>
    Friend Enum BarcodeType
        EAN13
        UPCA
        ILV2OF5
        Code39
        Code11
        Code93
        EAN8
        Codabar
        Code128
    End Enum
    ''' <summary>
    ''' Every builder sets StartSymbolA, the one start pattern that DecodeNarrow, Decode93 and
    ''' DecodeEAN compare against. Codabar gives all four start fields real patterns, and Decode128
    ''' tries A, B and C as the starts of code sets A, B and C.
    ''' </summary>
    Dim StartSymbolA As BarcodeSymbols
    Dim StartSymbolB As BarcodeSymbols
    Dim StartSymbolC As BarcodeSymbols
    Dim StartSymbolD As BarcodeSymbols
    ''' <summary>
    ''' For the single-stop types, StopSymbolA is also written into hash so the scanners find it by
    ''' lookup. DecodeCodabar compares all four stop fields directly, and Decode128 takes its final
    ''' window length from StopSymbolB.
    ''' </summary>
    Dim StopSymbolA As BarcodeSymbols
    Dim StopSymbolB As BarcodeSymbols
    Dim StopSymbolC As BarcodeSymbols
    Dim StopSymbolD As BarcodeSymbols
    ''' <summary>
    ''' DecodeEAN compares a window of this pattern's length with it to recognise the middle pattern
    ''' between the two halves; DecodeNarrow, Decode93 and Decode128 never read it.
    ''' </summary>
    Dim CenterSymbol As BarcodeSymbols

    ''' <summary>
    ''' Keys are encoding strings, compared without regard to case. The String.Compare calls below
    ''' also pass True to ignore case. So "nnn" and "NNN" match the same entry, which matters for
    ''' the lowercase parity keys in parityHash.
    ''' </summary>
    Dim hash As New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)
    ''' <summary>
    ''' Only the EAN tables use rightHash: it holds the right-half digit encodings. They repeat the
    ''' left-half odd encodings, so they need their own table.
    ''' </summary>
    Dim rightHash As New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)
    ''' <summary>
    ''' Only the EAN tables use parityHash: it maps a six-letter parity pattern of the left half to the
    ''' leading digit that pattern implies.
    ''' </summary>
    Dim parityHash As New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default)
    ''' <summary>
    ''' Set once through BarType in New, and Decode branches on it. The tables stay those built for
    ''' the constructor's type, whatever this is set to later.
    ''' </summary>
    Dim CodeType As BarcodeType

    ''' <summary>
    ''' Lower bound on the pattern-string length, checked by DecodeNarrow, Decode93, DecodeCodabar
    ''' and Decode128; DecodeEAN ignores it and demands one exact length instead. At offset 0 the
    ''' default 23 also keeps the first start Substring in range, since every start pattern here is
    ''' at most ten letters long.
    ''' </summary>
    Private MinimumBarCount As Integer = 23
    ''' <summary>
    ''' Overrides the inherited property with a per-instance backing field, so a caller may change
    ''' the bound after construction.
    ''' </summary>
    Friend Overrides Property MinBarCount() As Integer
        Get
            Return MinimumBarCount
        End Get
        Set(ByVal Value As Integer)
            MinimumBarCount = Value
        End Set
    End Property
    Friend Property BarType() As BarcodeType
        Get
            Return CodeType
        End Get
        Set(ByVal Value As BarcodeType)
            CodeType = Value
        End Set
    End Property
    ''' <summary>
    ''' Fills hash with eleven six-letter entries: the digits with Value 0 to 9 and the dash with
    ''' Value 10. It also sets a six-letter start and a five-letter stop that is the start without
    ''' its last letter. DecodeNarrow compares the start directly but finds the stop through hash.
    ''' </summary>
    Private Sub CreateCode11SymbolTable()
        ' VB declares arrays by upper bound, so value(10) has eleven slots, 0 to 10, matching the
        ' loop below; adding a symbol means raising both bounds.
        Dim value(10) As BarcodeSymbols
        '0        
        value(0) = New BarcodeSymbols(0, "0", "", "NNNNWN")
        '1
        value(1) = New BarcodeSymbols(1, "1", "", "WNNNWN")
        '2
        value(2) = New BarcodeSymbols(2, "2", "", "NWNNWN")
        '3
        value(3) = New BarcodeSymbols(3, "3", "", "WWNNNN")
        '4
        value(4) = New BarcodeSymbols(4, "4", "", "NNWNWN")
        '5 
        value(5) = New BarcodeSymbols(5, "5", "", "WNWNNN")
        '6
        value(6) = New BarcodeSymbols(6, "6", "", "NWWNNN")
        '7
        value(7) = New BarcodeSymbols(7, "7", "", "NNNWWN")
        '8
        value(8) = New BarcodeSymbols(8, "8", "", "WNNWNN")
        '9
        value(9) = New BarcodeSymbols(9, "9", "", "WNNNNN")
        'Dash
        value(10) = New BarcodeSymbols(10, "-", "", "NNWNNN")
        Dim bar As BarcodeSymbols
        For i As Integer = 0 To 10
            ' Each entry is re-created with an empty parity before it is added. Hashtable.Add
            ' throws on a key already present (compared without case), so two entries sharing an
            ' encoding would make New fail.
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, "", value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next
        ' Only StartSymbolA carries a pattern here. B to D get empty encodings, and DecodeNarrow,
        ' the scanner for this type, never reads them.
        StartSymbolA = New BarcodeSymbols(-1, "S", "", "NNWWNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "*")

        StopSymbolA = New BarcodeSymbols(-1, "E", "", "NNWWN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        ' The indexer adds the key or replaces an entry with the same encoding, where Add would
        ' throw. The five-letter stop key cannot match any six-letter window that DecodeNarrow
        ' reads for characters.
        hash(StopSymbolA.Encoding) = StopSymbolA
        ' DecodeNarrow reads one character per SymbolLength letters, so this must equal the length
        ' of every character encoding above.
        SymbolLength = 6
    End Sub
    ''' <summary>
    ''' Builds 43 ten-letter entries: the digits, A to Z, and seven punctuation and space
    ''' characters, with Value equal to the index except for the space, which gets -1. The
    ''' ten-letter start is compared directly; the nine-letter stop, equal to the start's first nine
    ''' letters, is registered in hash.
    ''' </summary>
    Private Sub CreateCode39SymbolTable()
        Dim value(42) As BarcodeSymbols

        value(0) = New BarcodeSymbols(0, "0", "", "NNNWWNWNNN")
        value(1) = New BarcodeSymbols(1, "1", "", "WNNWNNNNWN")
        value(2) = New BarcodeSymbols(2, "2", "", "NNWWNNNNWN")
        value(3) = New BarcodeSymbols(3, "3", "", "WNWWNNNNNN")
        value(4) = New BarcodeSymbols(4, "4", "", "NNNWWNNNWN")
        value(5) = New BarcodeSymbols(5, "5", "", "WNNWWNNNNN")
        value(6) = New BarcodeSymbols(6, "6", "", "NNWWWNNNNN")
        value(7) = New BarcodeSymbols(7, "7", "", "NNNWNNWNWN")
        value(8) = New BarcodeSymbols(8, "8", "", "WNNWNNWNNN")
        value(9) = New BarcodeSymbols(9, "9", "", "NNWWNNWNNN")
        value(10) = New BarcodeSymbols(10, "A", "", "WNNNNWNNWN")
        value(11) = New BarcodeSymbols(11, "B", "", "NNWNNWNNWN")
        value(12) = New BarcodeSymbols(12, "C", "", "WNWNNWNNNN")
        value(13) = New BarcodeSymbols(13, "D", "", "NNNNWWNNWN")
        value(14) = New BarcodeSymbols(14, "E", "", "WNNNWWNNNN")
        value(15) = New BarcodeSymbols(15, "F", "", "NNWNWWNNNN")
        value(16) = New BarcodeSymbols(16, "G", "", "NNNNNWWNWN")
        value(17) = New BarcodeSymbols(17, "H", "", "WNNNNWWNNN")
        value(18) = New BarcodeSymbols(18, "I", "", "NNWNNWWNNN")
        value(19) = New BarcodeSymbols(19, "J", "", "NNNNWWWNNN")
        value(20) = New BarcodeSymbols(20, "K", "", "WNNNNNNWWN")
        value(21) = New BarcodeSymbols(21, "L", "", "NNWNNNNWWN")
        value(22) = New BarcodeSymbols(22, "M", "", "WNWNNNNWNN")
        value(23) = New BarcodeSymbols(23, "N", "", "NNNNWNNWWN")
        value(24) = New BarcodeSymbols(24, "O", "", "WNNNWNNWNN")
        value(25) = New BarcodeSymbols(25, "P", "", "NNWNWNNWNN")
        value(26) = New BarcodeSymbols(26, "Q", "", "NNNNNNWWWN")
        value(27) = New BarcodeSymbols(27, "R", "", "WNNNNNWWNN")
        value(28) = New BarcodeSymbols(28, "S", "", "NNWNNNWWNN")
        value(29) = New BarcodeSymbols(29, "T", "", "NNNNWNWWNN")
        value(30) = New BarcodeSymbols(30, "U", "", "WWNNNNNNWN")
        value(31) = New BarcodeSymbols(31, "V", "", "NWWNNNNNWN")
        value(32) = New BarcodeSymbols(32, "W", "", "WWWNNNNNNN")
        value(33) = New BarcodeSymbols(33, "X", "", "NWNNWNNNWN")
        value(34) = New BarcodeSymbols(34, "Y", "", "WWNNWNNNNN")
        value(35) = New BarcodeSymbols(35, "Z", "", "NWWNWNNNNN")
        value(36) = New BarcodeSymbols(36, "-", "", "NWNNNNWNWN")
        value(37) = New BarcodeSymbols(37, ".", "", "WWNNNNWNNN")
        value(38) = New BarcodeSymbols(38, "$", "", "NWNWNWNNNN")
        value(39) = New BarcodeSymbols(39, "/", "", "NWNWNNNWNN")
        value(40) = New BarcodeSymbols(40, "+", "", "NWNNNWNWNN")
        value(41) = New BarcodeSymbols(41, "%", "", "NNNWNWNWNN")
        value(42) = New BarcodeSymbols(-1, " ", "", "NWWNNNWNNN")

        Dim bar As BarcodeSymbols
        ' The loop bound 42 matches Dim value(42), the 43 entries above.
        For i As Integer = 0 To 42
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, "", value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next
        StartSymbolA = New BarcodeSymbols(-1, "*", "", "NWNNWNWNNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "*")


        ' Because this stop is one letter shorter than a character, DecodeNarrow reads it from the
        ' first nine of the last ten or fewer letters; with ten letters left, the tenth goes
        ' unread.
        StopSymbolA = New BarcodeSymbols(-1, "*", "", "NWNNWNWNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 10
    End Sub
    ''' <summary>
    ''' Builds a pair table. Each of the 100 ten-letter keys interleaves the five-letter pattern of
    ''' one digit with that of a second, letter by letter, so one window decodes two digits at once
    ''' and the decoded text always has an even number of digits.
    ''' </summary>
    Private Sub Create25ILVSymbolTable()
        Dim value(9) As BarcodeSymbols
        '0
        value(0) = New BarcodeSymbols(0, "0", "", "NNWWN")
        '1
        value(1) = New BarcodeSymbols(1, "1", "", "WNNNW")
        '2
        value(2) = New BarcodeSymbols(2, "2", "", "NWNNW")
        '3
        value(3) = New BarcodeSymbols(3, "3", "", "WWNNN")
        '4
        value(4) = New BarcodeSymbols(4, "4", "", "NNWNW")
        '5 
        value(5) = New BarcodeSymbols(5, "5", "", "WNWNN")
        '6
        value(6) = New BarcodeSymbols(6, "6", "", "NWWNN")
        '7
        value(7) = New BarcodeSymbols(7, "7", "", "NNNWW")
        '8
        value(8) = New BarcodeSymbols(8, "8", "", "WNNWN")
        '9
        value(9) = New BarcodeSymbols(9, "9", "", "NWNWN")

        Dim j As Integer
        Dim bar As BarcodeSymbols
        Dim buf As String
        ' For i = 1 and k = 2, the patterns "WNNNW" and "NWNNW" alternate into "WN", "NW", "NN",
        ' "NN", "WW", giving key "WNNWNNNNWW" with Value 12 and text "12". The "00" format keeps
        ' leading zeros, so i = 0, k = 7 yields "07".
        For i As Integer = 0 To 9
            For k As Integer = 0 To 9
                buf = ""
                For j = 0 To 4  'each encoding has length of 5
                    buf += value(i).Encoding(j)
                    buf += value(k).Encoding(j)
                Next
                bar = New BarcodeSymbols(i * 10 + k, Format(i * 10 + k, "00"), "", buf)
                hash.Add(bar.Encoding, bar)
            Next
        Next
        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "*")


        ' The start has four letters and the stop three; once ten or fewer letters remain,
        ' DecodeNarrow reads the next three as the stop. For example, "NNNN", the pairs 12 and 00,
        ' then "WNN" make 4 + 10 + 10 + 3 = 27 letters and decode to "1200".
        StopSymbolA = New BarcodeSymbols(-1, "Start", "", "WNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")

        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 10
    End Sub
    ''' <summary>
    ''' Builds 48 six-letter entries: Value 0 to 46 for digits, letters, seven punctuation and space
    ''' texts and four bracketed texts, plus one entry whose encoding is the start pattern and whose
    ''' text is empty. Unlike the narrow tables, this copy keeps each entry's own Parity.
    ''' </summary>
    Private Sub CreateCode93SymbolTable()
        Dim value(47) As BarcodeSymbols
        '0
        value(0) = New BarcodeSymbols(0, "0", "", "NVNNNW")
        '1
        value(1) = New BarcodeSymbols(1, "1", "", "NNNWNV")
        '2
        value(2) = New BarcodeSymbols(2, "2", "", "NNNVNW")
        '3
        value(3) = New BarcodeSymbols(3, "3", "", "NNNMNN")
        '4
        value(4) = New BarcodeSymbols(4, "4", "", "NWNNNV")
        '5
        value(5) = New BarcodeSymbols(5, "5", "", "NWNWNW")
        '6
        value(6) = New BarcodeSymbols(6, "6", "", "NWNVNN")
        '7
        value(7) = New BarcodeSymbols(7, "7", "", "NNNNNM")
        '8
        value(8) = New BarcodeSymbols(8, "8", "", "NVNWNN")
        '9
        value(9) = New BarcodeSymbols(9, "9", "", "NMNNNN")
        'A
        value(10) = New BarcodeSymbols(10, "A", "", "WNNNNV")
        'B
        value(11) = New BarcodeSymbols(11, "B", "", "WNNWNW")
        'C
        value(12) = New BarcodeSymbols(12, "C", "", "WNNVNN")
        'D
        value(13) = New BarcodeSymbols(13, "D", "", "WWNNNW")
        'E
        value(14) = New BarcodeSymbols(14, "E", "", "WWNWNN")
        'F
        value(15) = New BarcodeSymbols(15, "F", "", "WVNNNN")
        'G
        value(16) = New BarcodeSymbols(16, "G", "", "NNWNNV")
        'H
        value(17) = New BarcodeSymbols(17, "H", "", "NNWWNW")
        'I
        value(18) = New BarcodeSymbols(18, "I", "", "NNWVNN")
        'J
        value(19) = New BarcodeSymbols(19, "J", "", "NWWNNW")
        'K
        value(20) = New BarcodeSymbols(20, "K", "", "NVWNNN")
        'L
        value(21) = New BarcodeSymbols(21, "L", "", "NNNNWV")
        'M
        value(22) = New BarcodeSymbols(22, "M", "", "NNNWWW")
        'N
        value(23) = New BarcodeSymbols(23, "N", "", "NNNVWN")
        'O
        value(24) = New BarcodeSymbols(24, "O", "", "NWNNWW")
        'P
        value(25) = New BarcodeSymbols(25, "P", "", "NVNNWN")
        'Q
        value(26) = New BarcodeSymbols(26, "Q", "", "WNWNNW")
        'R
        value(27) = New BarcodeSymbols(27, "R", "", "WNWWNN")
        'S
        value(28) = New BarcodeSymbols(28, "S", "", "WNNNWW")
        'T
        value(29) = New BarcodeSymbols(29, "T", "", "WNNWWN")
        'U
        value(30) = New BarcodeSymbols(30, "U", "", "WWNNWN")
        'V
        value(31) = New BarcodeSymbols(31, "V", "", "WWWNNN")
        'W
        value(32) = New BarcodeSymbols(32, "W", "", "NNWNWW")
        'X
        value(33) = New BarcodeSymbols(33, "X", "", "NNWWWN")
        'Y
        value(34) = New BarcodeSymbols(34, "Y", "", "NWWNWN")
        'Z
        value(35) = New BarcodeSymbols(35, "Z", "", "NWVNNN")
        ' -
        value(36) = New BarcodeSymbols(36, "-", "", "NWNNVN")
        ' .
        value(37) = New BarcodeSymbols(37, ".", "", "VNNNNW")
        'space
        value(38) = New BarcodeSymbols(38, " ", "", "VNNWNN")
        ' $
        value(39) = New BarcodeSymbols(39, "$", "", "VWNNNN")
        ' /
        value(40) = New BarcodeSymbols(40, "/", "", "NNWNVN")
        ' +
        value(41) = New BarcodeSymbols(41, "+", "", "NNVNWN")
        ' %
        value(42) = New BarcodeSymbols(42, "%", "", "WNNNVN")
        ' ($)
        value(43) = New BarcodeSymbols(43, "($)", "", "NWNWWN")
        ' (%)
        value(44) = New BarcodeSymbols(44, "(%)", "", "VNWNNN")
        ' (/)
        value(45) = New BarcodeSymbols(45, "(/)", "", "VNNNWN")
        ' (+)
        value(46) = New BarcodeSymbols(46, "(+)", "", "NWWWNN")
        ' Registering the start pattern as an empty-text symbol lets Decode93 read it as an
        ' ordinary six-letter window when it stands just before the one-letter stop.
        value(47) = New BarcodeSymbols(46, "", "", "NNNNMN")


        Dim bar As BarcodeSymbols
        For i As Integer = 0 To 47
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next


        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNNNMN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "****")

        ' With a scan ending in "NNNNMN" then "N", seven letters remain, which is more than six,
        ' so Decode93 first reads the six-letter entry; the one letter left is then looked up as
        ' this stop.
        StopSymbolA = New BarcodeSymbols(-1, "Stop", "", "N")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")
        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 6
        BarWidths = 4
    End Sub
    ''' <summary>
    ''' Fills the same three tables as CreateEAN13SymbolTable and differs only in BarcodeLength.
    ''' That value is 8 digits of four letters plus the five-letter centre, 8 × 4 + 5 = 37, so
    ''' DecodeEAN accepts only 3 + 37 + 3 = 43 letters.
    ''' </summary>
    Private Sub CreateEAN8SymbolTable()
        Dim value(39) As BarcodeSymbols

        value(0) = New BarcodeSymbols(0, "0", "o", "VWNN")
        value(1) = New BarcodeSymbols(1, "1", "o", "WWWN")
        value(2) = New BarcodeSymbols(2, "2", "o", "WNWW")
        value(3) = New BarcodeSymbols(3, "3", "o", "NMNN")
        value(4) = New BarcodeSymbols(4, "4", "o", "NNVW")
        value(5) = New BarcodeSymbols(5, "5", "o", "NWVN")
        value(6) = New BarcodeSymbols(6, "6", "o", "NNNM")
        value(7) = New BarcodeSymbols(7, "7", "o", "NVNW")
        value(8) = New BarcodeSymbols(8, "8", "o", "NWNV")
        value(9) = New BarcodeSymbols(9, "9", "o", "VNNW")
        value(10) = New BarcodeSymbols(10, "0", "e", "NNWV")
        value(11) = New BarcodeSymbols(11, "1", "e", "NWWW")
        value(12) = New BarcodeSymbols(12, "2", "e", "WWNW")
        value(13) = New BarcodeSymbols(13, "3", "e", "NNMN")
        value(14) = New BarcodeSymbols(14, "4", "e", "WVNN")
        value(15) = New BarcodeSymbols(15, "5", "e", "NVWN")
        value(16) = New BarcodeSymbols(16, "6", "e", "MNNN")
        value(17) = New BarcodeSymbols(17, "7", "e", "WNVN")
        value(18) = New BarcodeSymbols(18, "8", "e", "VNWN")
        value(19) = New BarcodeSymbols(19, "9", "e", "WNNV")
        value(20) = New BarcodeSymbols(20, "0", "a", "VWNN")
        value(21) = New BarcodeSymbols(21, "1", "a", "WWWN")
        value(22) = New BarcodeSymbols(22, "2", "a", "WNWW")
        value(23) = New BarcodeSymbols(23, "3", "a", "NMNN")
        value(24) = New BarcodeSymbols(24, "4", "a", "NNVW")
        value(25) = New BarcodeSymbols(25, "5", "a", "NWVN")
        value(26) = New BarcodeSymbols(26, "6", "a", "NNNM")
        value(27) = New BarcodeSymbols(27, "7", "a", "NVNW")
        value(28) = New BarcodeSymbols(28, "8", "a", "NWNV")
        value(29) = New BarcodeSymbols(29, "9", "a", "VNNW")
        value(30) = New BarcodeSymbols(30, "0", "", "oooooo")
        value(31) = New BarcodeSymbols(31, "1", "", "ooeoee")
        value(32) = New BarcodeSymbols(32, "2", "", "ooeeoe")
        value(33) = New BarcodeSymbols(33, "3", "", "ooeeeo")
        value(34) = New BarcodeSymbols(34, "4", "", "oeooee")
        value(35) = New BarcodeSymbols(35, "5", "", "oeeooe")
        value(36) = New BarcodeSymbols(36, "6", "", "oeeeoo")
        value(37) = New BarcodeSymbols(37, "7", "", "oeoeoe")
        value(38) = New BarcodeSymbols(38, "8", "", "oeoeeo")
        value(39) = New BarcodeSymbols(39, "9", "", "oeeoeo")

        Dim bar As BarcodeSymbols
        ' Indices 0 to 19 are the 'o' and 'e' left-half sets. Each keeps its parity letter, which
        ' DecodeEAN appends to currentParity for every left digit it reads.
        For i As Integer = 0 To 19
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next
        ' Right-half ('a') encodings equal the odd ones, so they go in rightHash instead.
        For i As Integer = 20 To 29
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            rightHash.Add(bar.Encoding, bar)
        Next
        ' Each parity pattern becomes a key, and DecodeEAN takes the entry's Text, not its Value
        ' of 30 to 39, as the leading digit the pattern implies.
        For i As Integer = 30 To 39
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            parityHash.Add(bar.Encoding, bar)
        Next


        ' Start and stop are the same three letters. The start is compared directly, while the
        ' stop is found through hash, where a three-letter key cannot match the four-letter
        ' windows read for digits.
        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")

        ' The five-letter centre is one letter longer than a digit, so DecodeEAN checks it in a
        ' separate, wider window when a four-letter lookup misses.
        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "NNNNN")

        StopSymbolA = New BarcodeSymbols(-1, "Stop", "", "NNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")

        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 4
        BarcodeLength = 37
        BarWidths = 4
    End Sub
    ''' <summary>
    ''' Fills the EAN tables used by both EAN13 and UPCA. BarcodeLength counts the twelve encoded
    ''' digits and the centre, 12 × 4 + 5 = 53, so DecodeEAN accepts only 3 + 53 + 3 = 59 letters.
    ''' The thirteenth digit has no pattern of its own and comes from the left-half parities through
    ''' parityHash.
    ''' </summary>
    Private Sub CreateEAN13SymbolTable()
        Dim value(39) As BarcodeSymbols

        value(0) = New BarcodeSymbols(0, "0", "o", "VWNN")
        value(1) = New BarcodeSymbols(1, "1", "o", "WWWN")
        value(2) = New BarcodeSymbols(2, "2", "o", "WNWW")
        value(3) = New BarcodeSymbols(3, "3", "o", "NMNN")
        value(4) = New BarcodeSymbols(4, "4", "o", "NNVW")
        value(5) = New BarcodeSymbols(5, "5", "o", "NWVN")
        value(6) = New BarcodeSymbols(6, "6", "o", "NNNM")
        value(7) = New BarcodeSymbols(7, "7", "o", "NVNW")
        value(8) = New BarcodeSymbols(8, "8", "o", "NWNV")
        value(9) = New BarcodeSymbols(9, "9", "o", "VNNW")
        value(10) = New BarcodeSymbols(10, "0", "e", "NNWV")
        value(11) = New BarcodeSymbols(11, "1", "e", "NWWW")
        value(12) = New BarcodeSymbols(12, "2", "e", "WWNW")
        value(13) = New BarcodeSymbols(13, "3", "e", "NNMN")
        value(14) = New BarcodeSymbols(14, "4", "e", "WVNN")
        value(15) = New BarcodeSymbols(15, "5", "e", "NVWN")
        value(16) = New BarcodeSymbols(16, "6", "e", "MNNN")
        value(17) = New BarcodeSymbols(17, "7", "e", "WNVN")
        value(18) = New BarcodeSymbols(18, "8", "e", "VNWN")
        value(19) = New BarcodeSymbols(19, "9", "e", "WNNV")
        value(20) = New BarcodeSymbols(20, "0", "a", "VWNN")
        value(21) = New BarcodeSymbols(21, "1", "a", "WWWN")
        value(22) = New BarcodeSymbols(22, "2", "a", "WNWW")
        value(23) = New BarcodeSymbols(23, "3", "a", "NMNN")
        value(24) = New BarcodeSymbols(24, "4", "a", "NNVW")
        value(25) = New BarcodeSymbols(25, "5", "a", "NWVN")
        value(26) = New BarcodeSymbols(26, "6", "a", "NNNM")
        value(27) = New BarcodeSymbols(27, "7", "a", "NVNW")
        value(28) = New BarcodeSymbols(28, "8", "a", "NWNV")
        value(29) = New BarcodeSymbols(29, "9", "a", "VNNW")
        value(30) = New BarcodeSymbols(30, "0", "", "oooooo")
        value(31) = New BarcodeSymbols(31, "1", "", "ooeoee")
        value(32) = New BarcodeSymbols(32, "2", "", "ooeeoe")
        value(33) = New BarcodeSymbols(33, "3", "", "ooeeeo")
        value(34) = New BarcodeSymbols(34, "4", "", "oeooee")
        value(35) = New BarcodeSymbols(35, "5", "", "oeeooe")
        value(36) = New BarcodeSymbols(36, "6", "", "oeeeoo")
        value(37) = New BarcodeSymbols(37, "7", "", "oeoeoe")
        value(38) = New BarcodeSymbols(38, "8", "", "oeoeeo")
        value(39) = New BarcodeSymbols(39, "9", "", "oeeoeo")

        Dim bar As BarcodeSymbols
        For i As Integer = 0 To 19
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next
        For i As Integer = 20 To 29
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            rightHash.Add(bar.Encoding, bar)
        Next
        ' For example, left-half parities "oeeooe" map to the entry with Text "5", so an EAN-13
        ' scan with that pattern starts its result with 5.
        For i As Integer = 30 To 39
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Parity, value(i).Encoding)
            parityHash.Add(bar.Encoding, bar)
        Next

        StartSymbolA = New BarcodeSymbols(-1, "Start", "", "NNN")
        StartSymbolB = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolC = New BarcodeSymbols(-1, "S", "", "")
        StartSymbolD = New BarcodeSymbols(-1, "S", "", "")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "NNNNN")

        StopSymbolA = New BarcodeSymbols(-1, "Stop", "", "NNN")
        StopSymbolB = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolC = New BarcodeSymbols(-1, "E", "", "")
        StopSymbolD = New BarcodeSymbols(-1, "E", "", "")

        hash(StopSymbolA.Encoding) = StopSymbolA
        SymbolLength = 4
        BarcodeLength = 53
        BarWidths = 4
    End Sub
    ''' <summary>
    ''' Builds sixteen seven-letter entries (the digits and six punctuation marks) and four start
    ''' patterns A to D, with each stop equal to the start of the same letter. No start or stop is
    ''' added to hash, so DecodeCodabar compares them directly, and a stop met inside its loop
    ''' misses the lookup and ends the loop.
    ''' </summary>
    Private Sub CreateCodabarSymbolTable()
        Dim value(15) As BarcodeSymbols


        '0        
        value(0) = New BarcodeSymbols(0, "0", "", "NNNNNWW")
        '1
        value(1) = New BarcodeSymbols(1, "1", "", "NNNNWWN")
        '2
        value(2) = New BarcodeSymbols(2, "2", "", "NNNWNNW")
        '3
        value(3) = New BarcodeSymbols(3, "3", "", "WWNNNNN")
        '4
        value(4) = New BarcodeSymbols(4, "4", "", "NNWNNWN")
        '5 
        value(5) = New BarcodeSymbols(5, "5", "", "WNNNNWN")
        '6
        value(6) = New BarcodeSymbols(6, "6", "", "NWNNNNW")
        '7
        value(7) = New BarcodeSymbols(7, "7", "", "NWNNWNN")
        '8
        value(8) = New BarcodeSymbols(8, "8", "", "NWWNNNN")
        '9
        value(9) = New BarcodeSymbols(9, "9", "", "WNNWNNN")
        'Dash
        value(10) = New BarcodeSymbols(10, "-", "", "NNNWWNN")
        ' $
        value(11) = New BarcodeSymbols(11, "$", "", "NNWWNNN")
        ' :
        value(12) = New BarcodeSymbols(12, ":", "", "WNNNWNW")
        ' /
        value(13) = New BarcodeSymbols(13, "/", "", "WNWNNNW")
        ' .
        value(14) = New BarcodeSymbols(14, ".", "", "WNWNWNN")
        ' +
        value(15) = New BarcodeSymbols(15, "+", "", "NNWNWNW")

        Dim bar As BarcodeSymbols
        For i As Integer = 0 To 15
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, "", value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next

        StartSymbolA = New BarcodeSymbols(-1, "A", "", "NNWWNWN")
        StartSymbolB = New BarcodeSymbols(-1, "B", "", "NNNWNWW")
        StartSymbolC = New BarcodeSymbols(-1, "C", "", "NWNWNNW")
        StartSymbolD = New BarcodeSymbols(-1, "D", "", "NNNWWWN")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "N")

        StopSymbolA = New BarcodeSymbols(-1, "A", "", "NNWWNWN")
        StopSymbolB = New BarcodeSymbols(-1, "B", "", "NNNWNWW")
        StopSymbolC = New BarcodeSymbols(-1, "C", "", "NWNWNNW")
        StopSymbolD = New BarcodeSymbols(-1, "D", "", "NNNWWWN")
        ' Characters are seven letters long, but DecodeCodabar advances eight letters per
        ' character, skipping the one letter that follows each.
        SymbolLength = 7
    End Sub
    ''' <summary>
    ''' Builds 103 six-letter entries, each with three texts that Decode128 picks by the current
    ''' code set: Text for set A, Text1 for set B, Text2 for set C. In set C each value reads as two
    ''' digits, "00" to "98", while control texts such as "FNC1" or "SHIFT" are kept as words.
    ''' </summary>
    Private Sub CreateCode128SymbolTable()
        Dim value(102) As BarcodeSymbols

        value(0) = New BarcodeSymbols(0, " ", " ", "00", "", "WNWWWW")
        value(1) = New BarcodeSymbols(1, "!", "!", "01", "", "WWWNWW")
        value(2) = New BarcodeSymbols(2, """", """", "02", "", "WWWWWN")
        value(3) = New BarcodeSymbols(3, "#", "#", "03", "", "NWNWWV")
        value(4) = New BarcodeSymbols(4, "$", "$", "04", "", "NWNVWW")
        value(5) = New BarcodeSymbols(5, "%", "%", "05", "", "NVNWWW")
        value(6) = New BarcodeSymbols(6, "&", "&", "06", "", "NWWWNV")
        value(7) = New BarcodeSymbols(7, "'", "'", "07", "", "NWWVNW")
        value(8) = New BarcodeSymbols(8, "(", "(", "08", "", "NVWWNW")
        value(9) = New BarcodeSymbols(9, ")", ")", "09", "", "WWNWNV")
        value(10) = New BarcodeSymbols(10, "*", "*", "10", "", "WWNVNW")
        value(11) = New BarcodeSymbols(11, "+", "+", "11", "", "WVNWNW")
        value(12) = New BarcodeSymbols(12, ",", ",", "12", "", "NNWWVW")
        value(13) = New BarcodeSymbols(13, "-", "-", "13", "", "NWWNVW")
        value(14) = New BarcodeSymbols(14, ".", ".", "14", "", "NWWWVN")
        value(15) = New BarcodeSymbols(15, "/", "/", "15", "", "NNVWWW")
        value(16) = New BarcodeSymbols(16, "0", "0", "16", "", "NWVNWW")
        value(17) = New BarcodeSymbols(17, "1", "1", "17", "", "NWVWWN")
        value(18) = New BarcodeSymbols(18, "2", "2", "18", "", "WWVWNN")
        value(19) = New BarcodeSymbols(19, "3", "3", "19", "", "WWNNVW")
        value(20) = New BarcodeSymbols(20, "4", "4", "20", "", "WWNWVN")
        value(21) = New BarcodeSymbols(21, "5", "5", "21", "", "WNVWNW")
        value(22) = New BarcodeSymbols(22, "6", "6", "22", "", "WWVNNW")
        value(23) = New BarcodeSymbols(23, "7", "7", "23", "", "VNWNVN")
        value(24) = New BarcodeSymbols(24, "8", "8", "24", "", "VNNWWW")
        value(25) = New BarcodeSymbols(25, "9", "9", "25", "", "VWNNWW")
        value(26) = New BarcodeSymbols(26, ":", ":", "26", "", "VWNWWN")
        value(27) = New BarcodeSymbols(27, ";", ";", "27", "", "VNWWNW")
        value(28) = New BarcodeSymbols(28, "<", "<", "28", "", "VWWNNW")
        value(29) = New BarcodeSymbols(29, "=", "=", "29", "", "VWWWNN")
        value(30) = New BarcodeSymbols(30, ">", ">", "30", "", "WNWNWV")
        value(31) = New BarcodeSymbols(31, "?", "?", "31", "", "WNWVWN")
        value(32) = New BarcodeSymbols(32, "@", "@", "32", "", "WVWNWN")
        value(33) = New BarcodeSymbols(33, "A", "A", "33", "", "NNNVWV")
        value(34) = New BarcodeSymbols(34, "B", "B", "34", "", "NVNNWV")
        value(35) = New BarcodeSymbols(35, "C", "C", "35", "", "NVNVWN")
        value(36) = New BarcodeSymbols(36, "D", "D", "36", "", "NNWVNV")
        value(37) = New BarcodeSymbols(37, "E", "E", "37", "", "NVWNNV")
        value(38) = New BarcodeSymbols(38, "F", "F", "38", "", "NVWVNN")
        value(39) = New BarcodeSymbols(39, "G", "G", "39", "", "WNNVNV")
        value(40) = New BarcodeSymbols(40, "H", "H", "40", "", "WVNNNV")
        value(41) = New BarcodeSymbols(41, "I", "I", "41", "", "WVNVNN")
        value(42) = New BarcodeSymbols(42, "J", "J", "42", "", "NNWNVV")
        value(43) = New BarcodeSymbols(43, "K", "K", "43", "", "NNWVVN")
        value(44) = New BarcodeSymbols(44, "L", "L", "44", "", "NVWNVN")
        value(45) = New BarcodeSymbols(45, "M", "M", "45", "", "NNVNWV")
        value(46) = New BarcodeSymbols(46, "N", "N", "46", "", "NNVVWN")
        value(47) = New BarcodeSymbols(47, "O", "O", "47", "", "NVVNWN")
        value(48) = New BarcodeSymbols(48, "P", "P", "48", "", "VNVNWN")
        value(49) = New BarcodeSymbols(49, "Q", "Q", "49", "", "WNNVVN")
        value(50) = New BarcodeSymbols(50, "R", "R", "50", "", "WVNNVN")
        value(51) = New BarcodeSymbols(51, "S", "S", "51", "", "WNVNNV")
        value(52) = New BarcodeSymbols(52, "T", "T", "52", "", "WNVVNN")
        value(53) = New BarcodeSymbols(53, "U", "U", "53", "", "WNVNVN")
        value(54) = New BarcodeSymbols(54, "V", "V", "54", "", "VNNNWV")
        value(55) = New BarcodeSymbols(55, "W", "W", "55", "", "VNNVWN")
        value(56) = New BarcodeSymbols(56, "X", "X", "56", "", "VVNNWN")
        value(57) = New BarcodeSymbols(57, "Y", "Y", "57", "", "VNWNNV")
        value(58) = New BarcodeSymbols(58, "Z", "Z", "58", "", "VNWVNN")
        value(59) = New BarcodeSymbols(59, "[", "[", "59", "", "VVWNNN")
        value(60) = New BarcodeSymbols(60, "\", "\", "60", "", "VNMNNN")
        value(61) = New BarcodeSymbols(61, "]", "]", "61", "", "WWNMNN")
        value(62) = New BarcodeSymbols(62, "^", "^", "62", "", "MVNNNN")
        value(63) = New BarcodeSymbols(63, "_", "_", "63", "", "NNNWWM")
        value(64) = New BarcodeSymbols(64, "NUL", "`", "64", "", "NNNMWW")
        value(65) = New BarcodeSymbols(65, "SOH", "a", "65", "", "NWNNWM")
        value(66) = New BarcodeSymbols(66, "STX", "b", "66", "", "NWNMWN")
        value(67) = New BarcodeSymbols(67, "ETX", "c", "67", "", "NMNNWW")
        value(68) = New BarcodeSymbols(68, "EOT", "d", "68", "", "NMNWWN")
        value(69) = New BarcodeSymbols(69, "ENQ", "e", "69", "", "NNWWNM")
        value(70) = New BarcodeSymbols(70, "ACK", "f", "70", "", "NNWMNW")
        value(71) = New BarcodeSymbols(71, "BEL", "g", "71", "", "NWWNNM")
        value(72) = New BarcodeSymbols(72, "BS", "h", "72", "", "NWWMNN")
        value(73) = New BarcodeSymbols(73, "HT", "i", "73", "", "NMWNNW")
        value(74) = New BarcodeSymbols(74, "LF", "j", "74", "", "NMWWNN")
        value(75) = New BarcodeSymbols(75, "VT", "k", "75", "", "WMNWNN")
        value(76) = New BarcodeSymbols(76, "FF", "l", "76", "", "WWNNNM")
        value(77) = New BarcodeSymbols(77, "CR", "m", "77", "", "MNVNNN")
        value(78) = New BarcodeSymbols(78, "SO", "n", "78", "", "WMNNNW")
        value(79) = New BarcodeSymbols(79, "SI", "o", "79", "", "NVMNNN")
        value(80) = New BarcodeSymbols(80, "DLE", "p", "80", "", "NNNWMW")
        value(81) = New BarcodeSymbols(81, "DC1", "q", "81", "", "NWNNMW")
        value(82) = New BarcodeSymbols(82, "DC2", "r", "82", "", "NWNWMN")
        value(83) = New BarcodeSymbols(83, "DC3", "s", "83", "", "NNMWNW")
        value(84) = New BarcodeSymbols(84, "DC4", "t", "84", "", "NWMNNW")
        value(85) = New BarcodeSymbols(85, "NAK", "u", "85", "", "NWMWNN")
        value(86) = New BarcodeSymbols(86, "SYN", "v", "86", "", "MNNWNW")
        value(87) = New BarcodeSymbols(87, "ETB", "w", "87", "", "MWNNNW")
        value(88) = New BarcodeSymbols(88, "CAN", "x", "88", "", "MWNWNN")
        value(89) = New BarcodeSymbols(89, "EM", "y", "89", "", "WNWNMN")
        value(90) = New BarcodeSymbols(90, "SUB", "z", "90", "", "WNMNWN")
        value(91) = New BarcodeSymbols(91, "ESC", "{", "91", "", "MNWNWN")
        value(92) = New BarcodeSymbols(92, "FS", "|", "92", "", "NNNNMV")
        value(93) = New BarcodeSymbols(93, "GS", "}", "93", "", "NNNVMN")
        value(94) = New BarcodeSymbols(94, "RS", "~", "94", "", "NVNNMN")
        value(95) = New BarcodeSymbols(95, "US", "DEL", "95", "", "NNMNNV")
        value(96) = New BarcodeSymbols(96, "FNC3", "FNC3", "96", "", "NNMVNN")
        value(97) = New BarcodeSymbols(97, "FNC2", "FNC2", "97", "", "MNNNNV")
        value(98) = New BarcodeSymbols(98, "SHIFT", "SHIFT", "98", "", "MNNVNN")
        ' Entries 99 to 101 carry the set-switch words. Value 99 switches to set C from A or B yet
        ' reads "99" in set C; 100 switches to B from A or C; 101 switches to A from B or C.
        ' Decode128 matches these exact strings, so their spelling must stay in step with it.
        value(99) = New BarcodeSymbols(99, "Code C", "Code C", "99", "", "NNVNMN")
        value(100) = New BarcodeSymbols(100, "Code B", "FNC4", "Code B", "", "NNMNVN")
        value(101) = New BarcodeSymbols(101, "FNC4", "Code A", "Code A", "", "VNNNMN")
        value(102) = New BarcodeSymbols(102, "FNC1", "FNC1", "FNC1", "", "MNNNVN")

        Dim bar As BarcodeSymbols
        For i As Integer = 0 To 102
            ' The six-argument copy carries all three texts into hash, and each Value from 0 to
            ' 102 equals its index.
            bar = New BarcodeSymbols(value(i).Value, value(i).Text, value(i).Text1, value(i).Text2, "", value(i).Encoding)
            hash.Add(bar.Encoding, bar)
        Next

        ' One start per code set, which Decode128 tries in the order A, B, C. None is in hash, so
        ' they are compared directly and never decode as characters.
        StartSymbolA = New BarcodeSymbols(-1, "START", "START", "START", "", "WNNMNW")
        StartSymbolB = New BarcodeSymbols(-1, "START", "START", "START", "", "WNNWNM")
        StartSymbolC = New BarcodeSymbols(-1, "START", "START", "START", "", "WNNWVW")

        CenterSymbol = New BarcodeSymbols(-1, "Center", "", "", "", "0")

        ' StopSymbolA goes into hash with "STOP" in all three text slots, so Decode128 reads it as
        ' an ordinary six-letter window without adding text. The one-letter StopSymbolB is what it
        ' looks up once six or fewer letters remain: "WVVNNN" plus "W" leaves seven letters, read
        ' as six and then one.
        StopSymbolA = New BarcodeSymbols(-1, "STOP", "STOP", "STOP", "", "WVVNNN")
        StopSymbolB = New BarcodeSymbols(-1, "STOP", "STOP", "STOP", "", "W")
        hash(StopSymbolA.Encoding) = StopSymbolA
        hash(StopSymbolB.Encoding) = StopSymbolB
        SymbolLength = 6
        BarWidths = 4
    End Sub
    ''' <summary>
    ''' Runs one table builder for the given type and sets the inherited scanning settings. Because
    ''' the builders add to the hashtables with Add, each may run only once per instance, and New is
    ''' their only caller. UPCA reuses the EAN-13 builder and is told apart only by BarType.
    ''' </summary>
    Friend Sub New(ByVal BarcodeType As BarcodeType)
        Select Case BarcodeType
            Case BarcodeType.ILV2OF5
                Create25ILVSymbolTable()
                ' IsBarcodeBitByBit is False for ILV2OF5, Code39, Code11 and Codabar, and True for
                ' the other five types.
                IsBarcodeBitByBit = False
                BarType = DefBarcode.BarcodeType.ILV2OF5
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 2
            Case BarcodeType.Code39
                CreateCode39SymbolTable()
                IsBarcodeBitByBit = False
                BarType = DefBarcode.BarcodeType.Code39
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 2
            Case BarcodeType.Code11
                CreateCode11SymbolTable()
                IsBarcodeBitByBit = False
                BarType = DefBarcode.BarcodeType.Code11
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 2
            Case BarcodeType.Codabar
                CreateCodabarSymbolTable()
                IsBarcodeBitByBit = False
                BarType = DefBarcode.BarcodeType.Codabar
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 2
            Case BarcodeType.EAN13
                CreateEAN13SymbolTable()
                IsBarcodeBitByBit = True
                BarType = DefBarcode.BarcodeType.EAN13
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 1
            Case BarcodeType.UPCA
                CreateEAN13SymbolTable()
                IsBarcodeBitByBit = True
                BarType = DefBarcode.BarcodeType.UPCA
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 1
            Case BarcodeType.Code93
                CreateCode93SymbolTable()
                IsBarcodeBitByBit = True
                BarType = DefBarcode.BarcodeType.Code93
                Me.PctNWTolerance = 0.47
                Me.PctMinWhiteSpace = 1
            Case BarcodeType.EAN8
                CreateEAN8SymbolTable()
                IsBarcodeBitByBit = True
                BarType = DefBarcode.BarcodeType.EAN8
                ' EAN8 is the only type given a tolerance of 1; Code128 gets 0.5 and all the
                ' others 0.47. PctMinWhiteSpace is 2 for Code128 and the four narrow-table types,
                ' and 1 for the EAN family and Code93.
                Me.PctNWTolerance = 1
                Me.PctMinWhiteSpace = 1
            Case BarcodeType.Code128
                CreateCode128SymbolTable()
                IsBarcodeBitByBit = True
                BarType = DefBarcode.BarcodeType.Code128
                Me.PctNWTolerance = 0.5
                Me.PctMinWhiteSpace = 2
        End Select
    End Sub
    ''' <summary>
    ''' Every scan starts at offset 0, and CodeType picks the scanner. Code39, ILV2OF5 and Code11
    ''' share DecodeNarrow because each has one start, fixed-length character windows and one stop
    ''' found by lookup.
    ''' </summary>
    Friend Overrides Function Decode(ByVal symbol As String) As String
        If CodeType = BarcodeType.Code128 Then
            Return Decode128(symbol, 0)
        ElseIf CodeType = BarcodeType.Code93 Then
            Return Decode93(symbol, 0)
        ElseIf CodeType = BarcodeType.Codabar Then
            Return DecodeCodabar(symbol, 0)
        ElseIf CodeType = BarcodeType.Code39 Or CodeType = BarcodeType.ILV2OF5 Or CodeType = BarcodeType.Code11 Then
            Return DecodeNarrow(symbol, 0)
        ElseIf CodeType = BarcodeType.EAN13 Then
            Return DecodeEAN(symbol, 0, BarcodeType.EAN13)
        ElseIf CodeType = BarcodeType.EAN8 Then
            Return DecodeEAN(symbol, 0, BarcodeType.EAN8)
        ElseIf CodeType = BarcodeType.UPCA Then
            Return DecodeEAN(symbol, 0, BarcodeType.UPCA)
        Else
            ' Reached only by a CodeType value outside the enum's named members, since each named
            ' member has a branch above.
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Checks the start at offset, then reads SymbolLength-letter windows through hash while more
    ''' than SymbolLength letters remain, and returns the text once the remaining letters begin with
    ''' the stop. Example for Code11: "NNWWNN", "WNNNWN", "NWNNWN", "WWNNNN", "NNWWN" make 29
    ''' letters; three windows give "1", "2" and "3", five letters remain, and the stop lookup
    ''' returns "123".
    ''' </summary>
    Friend Function DecodeNarrow(ByVal symbol As String, ByVal offset As Integer) As String
        Dim bar As BarcodeSymbols
        Dim strSymbol As New StringBuilder
        Dim current As Integer
        Dim symb As String
        current = offset
        ' The length guard comes first; at offset 0 it also keeps the start Substring below in
        ' range.
        If symbol.Length < MinBarCount Then Return ""
        ' The comparison ignores case, in step with the hash comparer.
        symb = symbol.Substring(current, StartSymbolA.Encoding.Length)
        If (String.Compare(symb, StartSymbolA.Encoding, True) <> 0) Then
            Return ""
        End If
        current += StartSymbolA.Encoding.Length
        While (current < symbol.Length)
            ' The strict comparison leaves a final window of exactly SymbolLength letters to the
            ' stop branch. For Code39, when ten letters remain the nine-letter stop is read and
            ' the tenth goes unread.
            If symbol.Length - current > SymbolLength Then
                symb = symbol.Substring(current, SymbolLength)
                bar = hash(symb)
                If bar Is Nothing Then
                    ' An unknown window rejects the whole string, and no partial text is returned.
                    Return ""
                Else
                    strSymbol.Append(bar.Text)
                    ' Every character key is SymbolLength letters long, so this advance equals
                    ' SymbolLength; the shorter stop key can never be matched here.
                    current += bar.Encoding.Length
                End If
            ElseIf symbol.Length - current >= StopSymbolA.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolA.Encoding.Length)
                ' A stop-length window can match only the stop key, since every character key is
                ' longer; anything else rejects the string.
                bar = hash(symb)
                If bar Is Nothing Then
                    Return ""
                Else
                    Return strSymbol.ToString
                End If
            Else
                ' Fewer letters than the stop's length are left, so the string ends without a
                ' stop.
                Return ""
            End If
        End While
        ' Reached only if the start already consumed the whole string, because each branch inside
        ' the loop either returns or leaves letters unread.
        Return ""
    End Function

    ''' <summary>
    ''' Decodes Code 93 with the same scan as DecodeNarrow: six-element symbols after the start,
    ''' with the stop read once six or fewer elements remain. The last two symbols before the stop
    ''' are the check characters, whose text (three characters for a shift symbol) is no part of
    ''' the text.
    ''' </summary>
    Friend Function Decode93(ByVal symbol As String, ByVal offset As Integer) As String
        Dim bar As BarcodeSymbols = Nothing
        Dim strSymbol As New StringBuilder
        Dim current As Integer
        Dim symb As String
        ' lastlen holds the text length of the most recent text-bearing symbol, and checklen the
        ' combined length of the last two, which are the check characters stripped at the stop.
        Dim lastlen As Integer = 0
        Dim checklen As Integer = 0
        current = offset
        If symbol.Length < MinBarCount Then Return ""
        symb = symbol.Substring(current, StartSymbolA.Encoding.Length)
        If (String.Compare(symb, StartSymbolA.Encoding, True) <> 0) Then
            Return ""
        End If
        current += StartSymbolA.Encoding.Length
        While (current < symbol.Length)
            If symbol.Length - current > SymbolLength Then
                symb = symbol.Substring(current, SymbolLength)
                bar = hash(symb)
                If bar Is Nothing Then
                    Return ""
                Else
                    ' The start pattern of the stop adds no text and leaves the check lengths as
                    ' they are.
                    If bar.Text <> "" Then
                        ' For the texts "A", "B", "5", "(%)", the pair (checklen, lastlen) runs
                        ' (1,1), (2,1), (2,1), (4,3), so the stop strips "5(%)" and returns "AB".
                        checklen = lastlen + bar.Text.Length
                        lastlen = bar.Text.Length
                    End If
                    strSymbol.Append(bar.Text)
                    current += bar.Encoding.Length
                End If
            ElseIf symbol.Length - current >= StopSymbolA.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolA.Encoding.Length)
                bar = hash(symb)
                If bar Is Nothing Then
                    Return ""
                Else
                    ' Returns "" when the check characters account for all the text, for instance
                    ' when only two text-bearing symbols were read.
                    Return If(strSymbol.Length > checklen, strSymbol.ToString(0, strSymbol.Length - checklen), "")
                End If
            Else
                Return ""
            End If
        End While
        Return ""
    End Function

    ''' <summary>
    ''' Scans an EAN-family pattern: four-letter left digits through hash, the five-letter centre,
    ''' four-letter right digits through rightHash, then the three-letter stop. It then applies
    ''' per-type rules on digit count and leading digit. The first digit is not read from bars but
    ''' taken from the parity pattern of the left half.
    ''' </summary>
    Friend Function DecodeEAN(ByVal symbol As String, ByVal offset As Integer, ByVal BarType As BarcodeType) As String
        Dim bar As BarcodeSymbols
        Dim centerBar As BarcodeSymbols
        Dim center As String = ""

        Dim over As Boolean
        Dim strSymbol As New StringBuilder
        Dim currentParity As New StringBuilder
        Dim first As String = ""
        Dim current As Integer
        Dim symb As String
        current = offset
        over = False
        ' Only one exact length is accepted: 59 letters for EAN13 and UPCA, 43 for EAN8. This also
        ' keeps every Substring below in range.
        If symbol.Length <> StartSymbolA.Encoding.Length + BarcodeLength + StopSymbolA.Encoding.Length Then Return ""
        symb = symbol.Substring(current, StartSymbolA.Encoding.Length)
        If (String.Compare(symb, StartSymbolA.Encoding, True) <> 0) Then
            Return ""
        End If
        current += StartSymbolA.Encoding.Length
        While (current < symbol.Length)
            ' Two windows are cut at the same position: a four-letter one for a digit and a
            ' five-letter one for the centre, which is used only if the digit lookup misses.
            If symbol.Length - current > SymbolLength Then
                symb = symbol.Substring(current, SymbolLength)
                center = symbol.Substring(current, CenterSymbol.Encoding.Length)
                If Not over Then
                    ' Before the centre, the candidates are the left-half 'o' and 'e' entries and
                    ' the stop key; after it, only right-half entries.
                    bar = hash(symb)
                Else
                    bar = rightHash(symb)
                End If

                ' A miss is accepted only when the wider window is the centre; any other unknown
                ' pattern rejects the string.
                If bar Is Nothing Then 'center
                    If (String.Compare(center, CenterSymbol.Encoding, True) <> 0) Then
                        Return ""
                    Else
                        ' currentParity holds the 'o'/'e' letters of the left-half digits. For
                        ' EAN-13, six letters such as "oeoeoe" give the implied first digit 7. For
                        ' EAN-8 the pattern has four letters, so parityHash misses and first stays "".
                        centerBar = parityHash(currentParity.ToString())
                        If Not centerBar Is Nothing Then
                            first = centerBar.Text
                        End If
                        ' After the centre, lookups switch to rightHash, so only right-half encodings
                        ' are accepted.
                        over = True
                        ' Skipping five letters puts the next four-letter window at the first
                        ' right-half digit.
                        current += CenterSymbol.Encoding.Length
                    End If
                Else
                    strSymbol.Append(bar.Text)
                    ' Right-half digits also append their 'a', but currentParity is read only at
                    ' the centre, when it holds the left-half letters alone.
                    currentParity.Append(bar.Parity)
                    current += bar.Encoding.Length
                End If
            ElseIf symbol.Length - current >= StopSymbolA.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolA.Encoding.Length)
                ' In a well-formed scan three letters remain here, and the stop is the only
                ' three-letter key in hash.
                bar = hash(symb)
                If bar Is Nothing Then
                    Return ""
                Else
                    ' UPCA is accepted only with the all-'o' parity pattern, whose parityHash
                    ' entry gives leading digit "0".
                    If (BarType = BarcodeType.UPCA) Then
                        If (first <> "0") Then
                            Return ""
                        End If
                    End If
                    ' EAN13 rejects the leading "0" that UPCA uses, and it needs the implied digit
                    ' plus twelve read digits, 1 + 12 = 13. An unmatched parity pattern leaves
                    ' first empty and fails this count.
                    If (BarType = BarcodeType.EAN13) Then
                        If (first = "0") Then
                            Return ""
                        ElseIf first.Length + strSymbol.ToString.Length <> 13 Then
                            Return ""
                        End If
                    End If
                    ' EAN8 has no implied digit, so all 8 digits come from the bars: 4 in the left
                    ' half plus 4 in the right.
                    If (BarType = BarcodeType.EAN8) Then
                        If first.Length + strSymbol.ToString.Length <> 8 Then
                            Return ""
                        End If
                    End If
                    ' A leading "0" is dropped, so a UPCA scan with parity "oooooo" returns only
                    ' its twelve read digits.
                    If (first <> "0") Then
                        Return first & strSymbol.ToString
                    Else
                        Return strSymbol.ToString
                    End If
                End If
            Else
                Return ""
            End If
        End While
        Return ""
    End Function

    ''' <summary>
    ''' Tries the four start patterns at offset in order A to D. It then reads seven-letter
    ''' characters through hash, advancing eight letters each, until a lookup misses or seven or
    ''' fewer letters remain, and accepts the text if the letters there begin with any of the four
    ''' stops. The start and stop are left out of the returned text, and the stop need not match the
    ''' start.
    ''' </summary>
    Friend Function DecodeCodabar(ByVal symbol As String, ByVal offset As Integer) As String
        Dim bar As BarcodeSymbols
        Dim center As String = ""
        Dim over As Boolean
        Dim cont As Boolean
        Dim strSymbol As New StringBuilder
        Dim right As Boolean
        Dim current As Integer
        Dim symb As String = ""
        current = offset
        bar = Nothing
        over = False
        right = False
        cont = True
        Dim startSymbol As String = ""
        Dim stopSymbol As String = ""

        If symbol.Length < MinBarCount Then Return ""

        If Not over Then
            ' Try StartSymbolA
            symb = symbol.Substring(current, StartSymbolA.Encoding.Length)
            If (String.Compare(symb, StartSymbolA.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                startSymbol = StartSymbolA.Text
                ' The extra 1 skips the letter that follows every character, the start included.
                current += StartSymbolA.Encoding.Length + 1
            End If
        End If

        If Not over Then
            'try startSymbol2
            symb = symbol.Substring(current, StartSymbolB.Encoding.Length)
            ' A failed attempt leaves current unchanged, so each later start is tested at the same
            ' position.
            If (String.Compare(symb, StartSymbolB.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                startSymbol = StartSymbolB.Text
                current += StartSymbolB.Encoding.Length + 1
            End If
        End If

        If Not over Then
            'try startSymbol3
            symb = symbol.Substring(current, StartSymbolC.Encoding.Length)
            If (String.Compare(symb, StartSymbolC.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                startSymbol = StartSymbolC.Text
                current += StartSymbolC.Encoding.Length + 1
            End If
        End If

        If Not over Then
            'try startSymbol4
            symb = symbol.Substring(current, StartSymbolD.Encoding.Length)
            If (String.Compare(symb, StartSymbolD.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                startSymbol = StartSymbolD.Text
                current += StartSymbolD.Encoding.Length + 1
            End If
        End If

        ' No start matched, so the string is rejected.
        If Not over Then Return ""
        While cont
            ' The comparison is strict: with seven or fewer letters left, the loop stops and the
            ' stop checks below take over.
            If symbol.Length - current > SymbolLength Then
                symb = symbol.Substring(current, SymbolLength)
                bar = hash(symb)

                ' center stays empty in this method, so it never equals "N". Any miss, such as the
                ' stop pattern itself, therefore ends the loop, and the letters at current are
                ' then tested as a stop.
                If bar Is Nothing Then
                    If (center <> CenterSymbol.Encoding) Then
                        Exit While
                    End If
                    current += CenterSymbol.Encoding.Length
                Else
                    strSymbol.Append(bar.Text)
                    ' Example: start A, "1", "2" and stop A, each followed by a single letter
                    ' except the stop, make 7 + 1 + 7 + 1 + 7 + 1 + 7 = 31 letters. current moves
                    ' to 8, 16 and 24, seven letters remain, the loop ends, and stop A matches,
                    ' returning "12".
                    current += bar.Encoding.Length + 1
                End If
            Else
                Exit While
            End If
        End While

        ' right is never set True, so each of the four stop checks runs in turn and the first
        ' match returns the text.
        If Not right Then
            If (symbol.Length - current) >= StopSymbolA.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolA.Encoding.Length)
                If (String.Compare(symb, StopSymbolA.Encoding, True) <> 0) Then
                    right = False
                Else
                    Return strSymbol.ToString
                End If
            Else
                right = False
            End If
        End If

        If Not right Then
            If (symbol.Length - current) >= StopSymbolB.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolB.Encoding.Length)
                If (String.Compare(symb, StopSymbolB.Encoding, True) <> 0) Then
                    right = False
                Else
                    Return strSymbol.ToString
                End If
            Else
                right = False
            End If
        End If

        If Not right Then
            If (symbol.Length - current) >= StopSymbolC.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolC.Encoding.Length)
                If (String.Compare(symb, StopSymbolC.Encoding, True) <> 0) Then
                    right = False
                Else
                    Return strSymbol.ToString
                End If
            Else
                right = False
            End If
        End If

        If Not right Then
            If (symbol.Length - current) >= StopSymbolD.Encoding.Length Then
                symb = symbol.Substring(current, StopSymbolD.Encoding.Length)
                If (String.Compare(symb, StopSymbolD.Encoding, True) <> 0) Then
                    right = False
                Else
                    Return strSymbol.ToString
                End If
            Else
                right = False
            End If
        End If
        ' No stop matched, so the string is rejected.
        If Not right Then Return ""
        Return ""

    End Function

    ''' <summary>
    ''' Picks the code set from whichever of the three starts matches, then reads six-letter windows
    ''' through hash and takes the text for the current set, switching sets on the switch words. At
    ''' the one-letter stop it drops the text of the last appended symbol, the check character.
    ''' </summary>
    Friend Function Decode128(ByVal symbol As String, ByVal offset As Integer) As String
        Dim bar As BarcodeSymbols = Nothing
        Dim over As Boolean
        Dim strSymbol As New StringBuilder
        Dim current As Integer
        Dim symb As String

        current = offset
        over = False

        Dim codeSet As String = ""
        Dim symbolText As String = ""
        Dim stoplen As Integer = 0
        ' The length guard also keeps the first start Substring in range at offset 0.
        If symbol.Length < MinBarCount Then Return ""

        If Not over Then
            ' Try StartSymbolA
            symb = symbol.Substring(current, StartSymbolA.Encoding.Length)
            If (String.Compare(symb, StartSymbolA.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                codeSet = "A"
                current += StartSymbolA.Encoding.Length
            End If
        End If

        ' A failed attempt leaves current unchanged, so the next start is tried at the same
        ' position.
        If Not over Then
            'try startSymbol2
            symb = symbol.Substring(current, StartSymbolB.Encoding.Length)
            If (String.Compare(symb, StartSymbolB.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                codeSet = "B"
                current += StartSymbolB.Encoding.Length
            End If
        End If

        If Not over Then
            'try startSymbol3
            symb = symbol.Substring(current, StartSymbolC.Encoding.Length)
            If (String.Compare(symb, StartSymbolC.Encoding, True) <> 0) Then
                over = False
            Else
                over = True
                codeSet = "C"
                current += StartSymbolC.Encoding.Length
            End If
        End If
        If Not over Then Return ""
        While current < symbol.Length
            ' With six or fewer letters left, the stop branch takes over; the six-letter
            ' StopSymbolA is read here as an ordinary window.
            If symbol.Length - current > SymbolLength Then
                symb = symbol.Substring(current, SymbolLength)
                bar = hash(symb)

                If bar Is Nothing Then
                    Return ""
                Else

                    ' The set decides which text of the entry counts: for Value 33, sets A and B
                    ' give "A" and set C gives "33".
                    If codeSet = "A" Then
                        symbolText = bar.Text
                    End If
                    If codeSet = "B" Then
                        symbolText = bar.Text1
                    End If
                    If codeSet = "C" Then
                        symbolText = bar.Text2
                    End If

                    ' A switch symbol changes the set for the windows that follow and adds no
                    ' text. Its emptied text still passes the check below, so stoplen becomes 0.
                    If symbolText = "Code A" Then
                        codeSet = "A"
                        symbolText = ""
                    End If
                    If symbolText = "Code B" Then
                        codeSet = "B"
                        symbolText = ""
                    End If
                    If symbolText = "Code C" Then
                        codeSet = "C"
                        symbolText = ""
                    End If

                    ' Only the STOP entry is skipped, which keeps stoplen at the text length of
                    ' the symbol before it. For example, start B, Values 33 and 34, then check
                    ' Value 5 give "AB%" with stoplen 1.
                    If symbolText <> "STOP" Then
                        stoplen = symbolText.Length
                        strSymbol.Append(symbolText)
                    End If
                    current += bar.Encoding.Length
                End If
            Else
                ' The final window is StopSymbolB's length, one letter, and it must be a key in
                ' hash.
                If symbol.Length - current >= StopSymbolB.Encoding.Length Then
                    symb = symbol.Substring(current, StopSymbolB.Encoding.Length)
                    bar = hash(symb)
                    If bar Is Nothing Then
                        Return ""
                    Else
                        ' Mid is 1-based: for "AB%" with stoplen 1 it returns the first two
                        ' characters, "AB". In set C, Values 12 and 34 with check Value 5 give
                        ' "123405", stoplen 2, and the result "1234".
                        Return Mid(strSymbol.ToString, 1, strSymbol.Length - stoplen)
                    End If
                Else
                    Return ""
                End If
            End If
        End While
        Return ""
    End Function
End Class

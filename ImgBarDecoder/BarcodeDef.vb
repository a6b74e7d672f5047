''' <summary>
''' What a symbology tells the row scanner: how its bars are measured and how a run of narrow and
''' wide bars ("n", "w", and for bit-by-bit codes "v" and "m", three and four modules) is decoded.
''' </summary>
Friend MustInherit Class BarcodeDef

    ''' <summary>Bars are read by module count (1 to 4) instead of as narrow or wide.</summary>
    Friend IsBarcodeBitByBit As Boolean
    ''' <summary>How far a bar may stray from the narrow or wide width, as a share of their difference.</summary>
    Friend PctNWTolerance As Double = 0.5
    ''' <summary>The quiet zone on both sides of a code, in wide bar widths.</summary>
    Friend PctMinWhiteSpace As Double = 2
    ''' <summary>The widest bar may be at most this many times the narrowest.</summary>
    Friend MaxFktNW As Double = 5
    ''' <summary>Rows a text must be read on before it counts as found.</summary>
    Friend MinHeight As Integer = 5
    ''' <summary>Bars in one symbol.</summary>
    Friend SymbolLength As Integer
    ''' <summary>Bars between the start and stop patterns of a fixed-length code.</summary>
    Friend BarcodeLength As Integer
    ''' <summary>Modules of the widest bar of a bit-by-bit code.</summary>
    Friend BarWidths As Integer = 4

    Private m_MinBarCount As Integer = 23

    ''' <summary>Bars a row must hold after a code's first bar before it is read.</summary>
    Friend Overridable Property MinBarCount() As Integer
        Get
            Return m_MinBarCount
        End Get
        Set(ByVal Value As Integer)
            m_MinBarCount = Value
        End Set
    End Property

    ''' <summary>The text of the bars, or "" when they are no code of this symbology.</summary>
    Friend MustOverride Function Decode(ByVal symbol As String) As String

End Class

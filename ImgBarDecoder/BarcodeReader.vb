Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Reads the barcodes of a page: the component that a form drops in, set by its properties,
''' answering by its events.
''' </summary>
Public Class BarcodeReader
    Inherits Component

    Public Enum Barcode_Type
        Code11
        Code39
        Code93
        Code128
        EAN8
        EAN13
        UPCA
        Interleaved2of5
        Codabar
        Auto
    End Enum

    Public Enum ScanDirection
        LeftToRight
        TopToBottom
        RightToLeft
        BottomToTop
        All
    End Enum

    ''' <summary>Raised once for each barcode found, with the name of its type and its text.</summary>
    Public Event Scan_Result(ByVal BarcodeType As String, ByVal Result As String)
    ''' <summary>Raised when a read ends; Sucess tells whether a barcode was found.</summary>
    Public Event Scan_Finished(ByVal Sucess As Boolean)

    Private m_BarcodeType As Barcode_Type = Barcode_Type.Auto
    Private m_BarcodeDirection As ScanDirection = ScanDirection.LeftToRight
    Private m_StopOnFirstResult As Boolean
    Private m_Deskew As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adding itself to the container lets the form's designer container dispose this component
    ''' along with the form.
    ''' </summary>
    Public Sub New(ByVal container As IContainer)
        container.Add(Me)
    End Sub

    <DefaultValue(Barcode_Type.Auto)> Public Property BarcodeType() As Barcode_Type
        Get
            Return m_BarcodeType
        End Get
        Set(ByVal Value As Barcode_Type)
            m_BarcodeType = Value
        End Set
    End Property

    <DefaultValue(ScanDirection.LeftToRight)> Public Property BarcodeDirection() As ScanDirection
        Get
            Return m_BarcodeDirection
        End Get
        Set(ByVal Value As ScanDirection)
            m_BarcodeDirection = Value
        End Set
    End Property

    <DefaultValue(False)> Public Property StopOnFirstResult() As Boolean
        Get
            Return m_StopOnFirstResult
        End Get
        Set(ByVal Value As Boolean)
            m_StopOnFirstResult = Value
        End Set
    End Property

    ''' <summary>Straightens the page before reading it.</summary>
    <DefaultValue(False)> Public Property Deskew() As Boolean
        Get
            Return m_Deskew
        End Get
        Set(ByVal Value As Boolean)
            m_Deskew = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the page in the chosen direction, or in all four, with the chosen type, or with every
    ''' type for Auto. The page itself is left as it is.
    ''' </summary>
    Public Sub ReadBarcodes(ByVal image As Bitmap)
        ' The scan works on this copy, so deskewing and turning never alter the caller's bitmap.
        Dim page As New Bitmap(image)
        If m_Deskew Then
            ' The angle is measured on a one-bit copy and handed to Rotated, which turns the page
            ' by that many degrees.
            Dim angle As Double = New Deskew().Start(Interop.Unmanaged.CopyTo1bb(page))
            page = Rotated(page, angle)
        End If

        Dim turns As New List(Of RotateFlipType)
        ' Indexed by ScanDirection. Example: TopToBottom is 1 and picks Rotate270, which puts the
        ' top edge on the left, so reading rows left to right follows the page from top to bottom.
        ' All (4) never indexes here because it takes the branch above.
        Dim directions() As RotateFlipType = {RotateFlipType.RotateNoneFlipNone, RotateFlipType.Rotate270FlipNone, RotateFlipType.Rotate180FlipNone, RotateFlipType.Rotate90FlipNone}
        If m_BarcodeDirection = ScanDirection.All Then
            turns.AddRange(directions)
        Else
            turns.Add(directions(m_BarcodeDirection))
        End If
        Dim types As New List(Of Barcode_Type)
        If m_BarcodeType = Barcode_Type.Auto Then
            ' Auto tries every real type, and this order is the order in which results are raised.
            types.AddRange(New Barcode_Type() {Barcode_Type.Code11, Barcode_Type.Code39, Barcode_Type.Code93, Barcode_Type.Code128, Barcode_Type.EAN8, Barcode_Type.EAN13, Barcode_Type.UPCA, Barcode_Type.Interleaved2of5, Barcode_Type.Codabar})
        Else
            types.Add(m_BarcodeType)
        End If

        Dim found As New List(Of String)
        For Each turn As RotateFlipType In turns
            ' RotateFlip turns a bitmap in place, so each direction starts from a fresh clone of
            ' the unturned page.
            Dim turned As Bitmap = CType(page.Clone, Bitmap)
            turned.RotateFlip(turn)
            Dim bitonal As Bitmap = Interop.Unmanaged.CopyTo1bb(turned)
            For Each type As Barcode_Type In types
                ' A new DefBarcode is built for each type and turn because its table builders can
                ' run only once per instance.
                Dim scanner As New BarcodeScanner(New DefBarcode(Symbology(type)))
                scanner.Scan(bitonal)
                For Each text As String In scanner.Result
                    ' The key pairs the type with the text. The same code found in several
                    ' directions is raised once, but the same text read as two types is raised
                    ' twice.
                    If Not found.Contains(type.ToString & vbTab & text) Then
                        found.Add(type.ToString & vbTab & text)
                        RaiseEvent Scan_Result(type.ToString, text)
                        ' The remaining types and directions are skipped, and Scan_Finished still
                        ' fires once.
                        If m_StopOnFirstResult Then
                            RaiseEvent Scan_Finished(True)
                            Exit Sub
                        End If
                    End If
                Next
            Next
        Next
        RaiseEvent Scan_Finished(found.Count > 0)
    End Sub

    Private Shared Function Symbology(ByVal type As Barcode_Type) As DefBarcode.BarcodeType
        ' This is the only name that differs between the two enums. Every other type parses by
        ' name, and Auto never arrives here because ReadBarcodes expands it first.
        If type = Barcode_Type.Interleaved2of5 Then Return DefBarcode.BarcodeType.ILV2OF5
        Return CType([Enum].Parse(GetType(DefBarcode.BarcodeType), type.ToString), DefBarcode.BarcodeType)
    End Function

    ''' <summary>The page turned by angle degrees (clockwise) about its centre, on white.</summary>
    Private Shared Function Rotated(ByVal page As Bitmap, ByVal angle As Double) As Bitmap
        ' The canvas keeps the page's size, so corners turned outside it are cut off and the
        ' uncovered corners stay white.
        Dim result As New Bitmap(page.Width, page.Height)
        Dim g As Graphics = Graphics.FromImage(result)
        g.Clear(Color.White)
        ' Moving the origin to the centre before rotating makes the turn pivot on the centre.
        ' Drawing at minus half the size then centres the page on that origin.
        g.TranslateTransform(page.Width / 2.0F, page.Height / 2.0F)
        g.RotateTransform(CSng(angle))
        g.DrawImage(page, -page.Width / 2.0F, -page.Height / 2.0F, page.Width, page.Height)
        g.Dispose()
        Return result
    End Function
End Class

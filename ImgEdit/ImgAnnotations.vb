Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Management
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports Manager
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Licenses and configures a designer component whose annotation drawing settings are kept in
''' Shared fields. On construction, the nested license provider is asked to validate the component.
''' At design time it reads a key from the registry and saves it into the license context, and at
''' run time it reads that saved key back. The key is Triple DES decrypted, and the plaintext is
''' compared with expected forms. The public Ann_* properties read and write the Shared fields, so a
''' value set through one instance is seen by every instance in the process.
''' </summary>
<LicenseProvider(GetType(ImgAnnotationsLicense))> Public Class ImgAnnotations
    Inherits System.ComponentModel.Component
    Friend Class ImgAnnotationsLicense
        Inherits System.ComponentModel.LicenseProvider

        ''' <summary>
        ''' Called by LicenseManager.Validate from the constructor; it returns an EditLicense
        ''' wrapping the raw key or throws LicenseException.
        ''' </summary>
        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License

            Dim sUserKey As String = String.Empty

            If context.UsageMode = LicenseUsageMode.Runtime Then
                'Runtime: use the key embedded at design time
                sUserKey = context.GetSavedLicenseKey(type, Nothing)

            Else
                Try
                    Dim rsKey As Microsoft.Win32.RegistryKey
                    Dim rsdll As Microsoft.Win32.RegistryKey
                    ' Reads the key from the component's subkey under HKEY_LOCAL_MACHINE\SOFTWARE,
                    ' opened read-only.
                    rsdll = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", False)
                    rsKey = rsdll.OpenSubKey("Pixel Component\ImgAnnotations")
                    If Not rsKey Is Nothing Then
                        sUserKey = rsKey.GetValue("Key", "")
                        ' Saving the key into the context is what lets the runtime branch above
                        ' retrieve it later.
                        context.SetSavedLicenseKey(type, sUserKey)
                    End If
                    rsKey.Close()
                    rsdll.Close()
                Catch ex As Exception
                    ' Any exception raised while reading the registry is reported as a license
                    ' failure rather than passed on.
                    Throw New LicenseException(type)
                End Try

            End If

            ' An empty key throws only when the caller has not allowed exceptions to be
            ' suppressed; otherwise the empty string goes on to IsKeyValid.
            If sUserKey.Length < 1 And allowExceptions = False Then Throw New LicenseException(type)

            If IsKeyValid(sUserKey, context.UsageMode) Then
                Return New EditLicense(sUserKey)
            Else
                Throw New LicenseException(type)
            End If

        End Function

        ''' <summary>
        ''' Decrypts the Base64 key and classifies the plaintext, recording the result in a_init as
        ''' 1, 2 or 0; each branch below returns True.
        ''' </summary>
        Protected Function IsKeyValid(ByVal sCheckKey As String, ByVal LicenseType As LicenseUsageMode) As Boolean
            ' Keeps the first two characters of the startup path, so "C:\Apps\Tool" gives "C:",
            ' the drive letter used in the WMI query.
            Dim sPath As String = Mid(Application.StartupPath, 1, 2)
            Dim sserial As String = ""
            Dim sKey As String = "anB@c3D$"

            If LicenseType = LicenseUsageMode.Designtime Then
                ' WMI lookup of the logical disk for that drive; it runs only at design time, so
                ' sserial stays empty at run time.
                Dim man As New ManagementObject("win32_logicaldisk.deviceid=""" + sPath + """")
                man.Get()
                sserial = man.Properties("VolumeSerialNumber").Value
            End If

            'A typical decryption succeeds or fails. If the user enters an invalid
            'serial to decrypt, an error will raised and the decryption will fail

            'The PasswordDeriveBytes object derives a key from a password
            'and salt value; in this case, it derives the decryption key

            Dim decryptStream As CryptoStream
            Dim TDESService As New TripleDESCryptoServiceProvider()
            Dim key As PasswordDeriveBytes
            ' A key that is not valid Base64 throws FormatException here, before any decryption.
            Dim byteArray() As Byte = Convert.FromBase64String(sCheckKey)
            ' The argument is only an initial capacity; the stream grows to hold the decrypted
            ' bytes.
            Dim tmpStream As New MemoryStream(sCheckKey.Length)
            Dim decryptedToBytes() As Byte

            ' The IV is eight zero bytes, so decryption depends only on the derived key.
            TDESService.IV = New Byte(7) {}

            key = New PasswordDeriveBytes(sKey, New Byte() {})

            ' Derives a 128-bit key with MD5 from the fixed password, with an empty salt.
            TDESService.Key = key.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})

            decryptStream = New CryptoStream(tmpStream, TDESService.CreateDecryptor(), CryptoStreamMode.Write)

            decryptStream.Write(byteArray, 0, byteArray.Length)

            ' Completes the last block and removes padding; wrong input usually fails here with a
            ' CryptographicException.
            decryptStream.FlushFinalBlock()

            ' The buffer is sized to the exact plaintext length written by the decryptor.
            decryptedToBytes = New Byte(tmpStream.Length - 1) {}

            ' The stream must be rewound before Read, because writing left its position at the
            ' end.
            tmpStream.Position = 0

            tmpStream.Read(decryptedToBytes, 0, tmpStream.Length)

            decryptStream.Close()

            'byte array of UTF-8 characters to string
            Dim sKeyValid As String = ""
            ' The decrypted bytes are read as UTF-8 text, so the comparisons below are plain
            ' string tests.
            sKeyValid = System.Text.Encoding.UTF8.GetString(decryptedToBytes)

            If LicenseType = LicenseUsageMode.Designtime Then
                ' A match with the fixed demo plaintext sets a_init to 1.
                If sKeyValid = "IMGDEMOCOMPONENTANNOTATIONS" Then
                    Dim i As Integer = 0
                    ' RegCode is replaced only while it still holds "Error", so a code that is
                    ' already set is kept.
                    If clsImgManager.RegCode = "Error" Then
                        Dim RegUnica As String = ""
                        ' Builds a code from the ASCII value of each serial character, joined by
                        ' hyphens, so serial "1A2B" gives "49-65-50-66".
                        For i = 1 To sserial.Length
                            If i = sserial.Length Then
                                RegUnica = RegUnica & Asc(Mid(sserial, i, 1)).ToString
                            Else
                                RegUnica = RegUnica & Asc(Mid(sserial, i, 1)).ToString & "-"
                            End If
                        Next
                        clsImgManager.RegCode = RegUnica
                    End If
                    a_init = 1
                    ' The registration dialog opens modally and blocks until the user closes it.
                    If (Not clsImgManager.RegVisible) Then
                        Dim FormReg As New frmRegistration
                        FormReg.ShowDialog()
                    End If
                    Return True
                ElseIf sKeyValid = "IMG" + sserial + "ANNOTATIONS" Then
                    a_init = 2
                    Return True
                Else
                    a_init = 0
                    Return True
                End If
            Else
                If sKeyValid = "IMGDEMOCOMPONENTANNOTATIONS" Then
                    a_init = 1
                    Return True
                ElseIf Mid(sKeyValid, 1, 3) = "IMG" And Right(sKeyValid, 11) = "ANNOTATIONS" Then
                    a_init = 2
                    Return True
                Else
                    a_init = 0
                    Return True
                End If
            End If

        End Function

    End Class
    ''' <summary>
    ''' The license object handed back to LicenseManager; it only carries the key string.
    ''' </summary>
    Friend Class EditLicense
        Inherits License

        Private sSoftwareKey As String = String.Empty

        Friend Sub New(ByVal sValidKey As String)
            sSoftwareKey = sValidKey
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return sSoftwareKey
            End Get
        End Property

        ''' <summary>
        ''' Nothing is held, so disposal has no work to do.
        ''' </summary>
        Public Overrides Sub Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' AnnotationType holds one of these values; None is its default.
    ''' </summary>
    Public Enum Annotation_Type As Integer
        None = 0
        Note = 1
        Stamp = 2
        Highlight = 3
        Hide = 4
        Elipse = 5
        Line = 6
        Arrow = 7
        Image = 8
    End Enum

    ''' <summary>
    ''' Runs the parameterless constructor first, so licensing is validated before the component
    ''' joins the container.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    ''' <summary>
    ''' LicenseManager.Validate throws if the provider throws, so a failed license stops
    ''' construction.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        _License = System.ComponentModel.LicenseManager.Validate(Me.GetType(), Me)
    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
            'Clean up any resources being used.
            If Not _License Is Nothing Then
                ' The license is released and cleared, so a later Dispose call skips this block.
                _License.Dispose()
                _License = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#Region "Full Properties"
    ''' <summary>
    ''' These fields are Shared, so there is one set of annotation settings per process, not per
    ''' component.
    ''' </summary>
    Friend Shared Line_Width As Integer = 1
    Friend Shared Line_Color As System.Drawing.Color = System.Drawing.Color.Black
    Friend Shared Fill_Color As System.Drawing.Color = System.Drawing.Color.White
    ''' <summary>
    ''' Defaults to 100; the setter below accepts any integer without a range check.
    ''' </summary>
    Friend Shared Fill_Transparency As Integer = 100
    ''' <summary>
    ''' Each default font is a 26.25-point bold Arial created once, when the class is first used.
    ''' </summary>
    Friend Shared Note_Font As System.Drawing.Font = New System.Drawing.Font("Arial", 26.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    Friend Shared Note_Text As String = ""
    Friend Shared Note_Color As System.Drawing.Color = System.Drawing.Color.Black
    Friend Shared Stamp_Font As System.Drawing.Font = New System.Drawing.Font("Arial", 26.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    Friend Shared Stamp_Text As String = ""
    Friend Shared Stamp_Color As System.Drawing.Color = System.Drawing.Color.Red
    Friend Shared Stamp_Rotation As Integer = 0
    Friend Shared Ann_Image As String = ""
    Friend Shared AnnotationType As Annotation_Type = Annotation_Type.None

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation fill color")> Property Ann_FillColor() As Color
        Get
            Return Fill_Color
        End Get
        Set(ByVal Value As Color)
            ' This writes the Shared field, so the change reaches every instance.
            Fill_Color = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation fill transparency")> Property Ann_FillTransparency() As Integer
        Get
            Return Fill_Transparency
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored as given, with no clamping.
            Fill_Transparency = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation line color")> Property Ann_LineColor() As Color
        Get
            Return Line_Color
        End Get
        Set(ByVal Value As Color)
            Line_Color = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation line witdh")> Property Ann_LineWidth() As Integer
        Get
            Return Line_Width
        End Get
        Set(ByVal Value As Integer)
            ' Zero or negative widths are stored unchanged.
            Line_Width = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation note font")> Property Ann_NoteFont() As Font
        Get
            Return Note_Font
        End Get
        Set(ByVal Value As Font)
            ' The font object is stored by reference, and the previous one is not disposed.
            Note_Font = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation note color")> Property Ann_NoteColor() As Color
        Get
            Return Note_Color
        End Get
        Set(ByVal Value As Color)
            Note_Color = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation note text")> Property Ann_NoteText() As String
        Get
            Return Note_Text
        End Get
        Set(ByVal Value As String)
            Note_Text = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation stamp font")> Property Ann_StampFont() As Font
        Get
            Return Stamp_Font
        End Get
        Set(ByVal Value As Font)
            ' As with the note font, the caller's font object is stored directly.
            Stamp_Font = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation stamp color")> Property Ann_StampColor() As Color
        Get
            Return Stamp_Color
        End Get
        Set(ByVal Value As Color)
            Stamp_Color = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation stamp text")> Property Ann_StampText() As String
        Get
            Return Stamp_Text
        End Get
        Set(ByVal Value As String)
            Stamp_Text = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation stamp rotation")> Property Ann_StampRotation() As Integer
        Get
            Return Stamp_Rotation
        End Get
        Set(ByVal Value As Integer)
            ' The rotation is stored as given, with no normalisation.
            Stamp_Rotation = Value
        End Set
    End Property

    <CategoryAttribute("ImgAnnotations"), _
     DescriptionAttribute("Set the annotation image filename")> Property Ann_ImageFilename() As String
        Get
            Return Ann_Image
        End Get
        Set(ByVal Value As String)
            ' Only the filename string is stored; the file is not opened or checked here.
            Ann_Image = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Set by the constructor, and released and cleared in Dispose.
    ''' </summary>
    Private _License As System.ComponentModel.License = Nothing
End Class

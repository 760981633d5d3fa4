Imports System.ComponentModel
Namespace com.cyteren
''' <summary>
''' Holds the reader's special-decoding settings: one settings object per tag code format, plus a
''' field separator and a parentheses flag that are shared by all formats. Each format object
''' inherits an on/off switch and a byte prefix from FormatBase, and adds its choice of output
''' format. The two SGTIN formats also carry a barcode type. Every member is a plain auto-property
''' with a default, so a new instance has every format switched off, every prefix empty and every
''' format choice at the first member of its enum.
''' </summary>
Public Class SpecialDecodeSettings
    ''' <summary>
    ''' Each format property starts with its own new instance, so something like SGTIN_96.Enabled
    ''' can be read right after construction without meeting Nothing. Two settings objects never
    ''' share a format instance unless one is assigned.
    ''' </summary>
    Public Property SGTIN_96 As SGTIN96 = New SGTIN96()
    Public Property SGTIN_198 As SGTIN198 = New SGTIN198()
    Public Property SSCC_96 As SSCC96 = New SSCC96()
    Public Property SGLN_96 As SGLN96 = New SGLN96()
    Public Property SGLN_195 As SGLN195 = New SGLN195()
    Public Property GRAI_96 As GRAI96 = New GRAI96()
    Public Property GRAI_170 As GRAI170 = New GRAI170()
    Public Property GSRN_96 As GSRN96 = New GSRN96()
    Public Property GSRNP_96 As GSRNP96 = New GSRNP96()
    Public Property GDTI_96 As GDTI96 = New GDTI96()
    Public Property GDTI_113 As GDTI113 = New GDTI113()
    Public Property GDTI_174 As GDTI174 = New GDTI174()
    Public Property CPI_96 As CPI96 = New CPI96()
    Public Property CPI_Var As CPIVar = New CPIVar()
    Public Property SGCN_96 As SGCN96 = New SGCN96()
    Public Property ITIP_110 As ITIP110 = New ITIP110()
    Public Property ITIP_212 As ITIP212 = New ITIP212()
    Public Property GID_96 As GID96 = New GID96()
    Public Property DOD As DODFormat = New DODFormat()
    Public Property ADI As ADIFormat = New ADIFormat()
    ''' <summary>
    ''' The separator is held as one byte, so it is a single character code rather than a string;
    ''' the default is 44.
    ''' </summary>
    Public Property FieldSeparator As Byte = 44
    ''' <summary>
    ''' Parentheses are off unless this is set.
    ''' </summary>
    Public Property EnableParentheses As Boolean = False
    ''' <summary>
    ''' Used only by the two SGTIN formats, which get barcode outputs on top of the three choices
    ''' the other formats share. The members have implicit values 0 to 4 in declared order, so an
    ''' SGTIN Format that is never set reads as Barcode. The Description attributes give the display
    ''' text.
    ''' </summary>
    Public Enum SGTINFormats
        <Description("Barcode")>
        Barcode
        <Description("Barcode + Serial Number")>
        BarcodeSerialNumber
        <Description("Items")>
        Items
        <Description("Pure Identity EPC URI")>
        PureIdentityEpcUri
        <Description("GS1 Element String")>
        GS1ElementString
    End Enum
    ''' <summary>
    ''' Shared by every non-SGTIN format. An unset Format is 0, which is Items.
    ''' </summary>
    Public Enum Formats
        <Description("Items")>
        Items
        <Description("Pure Identity EPC URI")>
        PureIdentityEpcUri
        <Description("GS1 Element String")>
        GS1ElementString
    End Enum
    ''' <summary>
    ''' The switch and prefix that every code format has in common. Nesting the format classes here
    ''' keeps them grouped under the settings class.
    ''' </summary>
    Public Class FormatBase
        Public Property Enabled As Boolean = False
        ''' <summary>
        ''' Defaults to an empty array rather than Nothing, so its Length can be read before any
        ''' prefix is assigned.
        ''' </summary>
        Public Property Prefix As Byte() = {}
    End Class
    <Description("SGTIN-96")>
    Public Class SGTIN96
        Inherits FormatBase
        Public Property Format As SGTINFormats
        ''' <summary>
        ''' Only SGTIN96 and SGTIN198 have this extra setting. An unset value is the enum's zero
        ''' value.
        ''' </summary>
        Public Property BarcodeType As Parameters.TS50.BarcodeType
    End Class
    <Description("SGTIN-198")>
    Public Class SGTIN198
        Inherits FormatBase
        Public Property Format As SGTINFormats
        Public Property BarcodeType As Parameters.TS50.BarcodeType
    End Class
    <Description("SSCC-96")>
    Public Class SSCC96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("SGLN-96")>
    Public Class SGLN96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("SGLN-195")>
    Public Class SGLN195
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GRAI-96")>
    Public Class GRAI96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GRAI-170")>
    Public Class GRAI170
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GSRN-96")>
    Public Class GSRN96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GSRNP-96")>
    Public Class GSRNP96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GDTI-96")>
    Public Class GDTI96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GDTI-113")>
    Public Class GDTI113
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GDTI-174")>
    Public Class GDTI174
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("CPI-96")>
    Public Class CPI96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("CPI-Var")>
    Public Class CPIVar
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("SGCN-96")>
    Public Class SGCN96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("ITIP-110")>
    Public Class ITIP110
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("ITIP-212")>
    Public Class ITIP212
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("GID-96")>
    Public Class GID96
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("DOD")>
    Public Class DODFormat
        Inherits FormatBase
        Public Property Format As Formats
    End Class
    <Description("ADI")>
    Public Class ADIFormat
        Inherits FormatBase
        ''' <summary>
        ''' Like every format class above it, ADI picks only from the shared Formats. The
        ''' Description on the class names the format for display.
        ''' </summary>
        Public Property Format As Formats
    End Class
End Class
End Namespace

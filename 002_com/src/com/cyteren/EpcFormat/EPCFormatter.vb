Imports System.ComponentModel
Imports com.cyteren
Imports com.cyteren.EpcFormat

Namespace com.cyteren.EpcFormat

    #Region "SGTIN"

    ''' <summary>
    ''' Based on Figure 6.39 SGTIN-96 Coding Scheme passage of EPCglobal Tag Data Specification 1.6.
    ''' </summary>
    Public MustInherit Class SGTIN

        ''' <summary>
        ''' Fourteen is the digit count of a GTIN-14, the longest GTIN form, so it caps the GTIN
        ''' string's length.
        ''' </summary>
        Protected Const GTINMaxCharLength As Integer = 14

        ''' <summary>
        ''' The numeric values are the 3-bit filter field codes, and GetDescription in the
        ''' extensions module reads the Description strings shown for each member.
        ''' </summary>
        Public Enum Filters
            <Description("0 - All Others")> AllOthers = 0
            <Description("1 - Point of Sale")> PointOfSale = 1
            <Description("2 - Full Case for Transport")> FullCaseForTransport = 2
            <Description("3 - Reserved")> Reserved3 = 3
            <Description("5 - Unit Load")> ForHandling = 4
            <Description("5 - Reserved")> Reserved5 = 5
            <Description("6 - Unit Load")> UnitLoad = 6
            <Description("7 - Not for Individual Sale")> NotForIndividualSale = 7
        End Enum

        ''' <summary>
        ''' Unless it is set, every SGTIN variant starts with the Length6 company prefix length.
        ''' </summary>
        Public Property CompanyPrefixLength As CompanyPrefixLengths = CompanyPrefixLengths.Length6

        ''' <summary>
        ''' Unless it is set, Filter keeps the enum default, AllOthers (0).
        ''' </summary>
        Public Property Filter As SGTIN.Filters

        Public Property GTIN As String

    End Class

    ''' <summary>
    ''' Based on Figure 10.2 SGTIN-198 Coding Scheme passage of EPCglobal Tag Data Specification 1.6.
    ''' </summary>
    Public Class SGTIN_198
        Inherits SGTIN

        ''' <summary>
        ''' SGTIN-198 carries its serial as a string of up to twenty characters rather than as a
        ''' number.
        ''' </summary>
        Private Const SerialNumberCharCount As Integer = 20

        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so code that reads it before it is set
        ''' still gets a string.
        ''' </summary>
        Public Property SerialNumber As String = ""

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The barcode is stored unchanged as GTIN, with no length or character checks at this
        ''' point.
        ''' </summary>
        Public Sub New(barcode As String,
                       serialNumber As String,
                       filter As Filters,
                       companyPrifixLength As CompanyPrefixLengths)

            GTIN = barcode
            Me.Filter = filter
            CompanyPrefixLength = companyPrifixLength
            Me.SerialNumber = serialNumber

        End Sub

    End Class

    ''' <summary>
    ''' Based on Figure 6.39 SGTIN-96 Coding Scheme passage of EPCglobal Tag Data Specification 1.6.
    ''' </summary>
    Public Class SGTIN_96
        Inherits SGTIN

        ''' <summary>
        ''' A 38-bit serial field holds values from 0 to 2^38 - 1 = 274,877,906,943.
        ''' </summary>
        Private Const SerialNumberBitCount As Integer = 38

        ''' <summary>
        ''' Long is needed because 38-bit serial values exceed the range of Integer.
        ''' </summary>
        Public Property SerialNumber As Long

        Public Sub New()
        End Sub

        Public Sub New(barcode As String,
                       serialNumber As Long,
                       filter As Filters,
                       companyPrifixLength As CompanyPrefixLengths)
            GTIN = barcode
            Me.Filter = filter
            CompanyPrefixLength = companyPrifixLength
            Me.SerialNumber = serialNumber
        End Sub

    End Class

    ''' <summary>
    ''' EPCglobal defines the filter value 4 for EAS-ALARM
    ''' </summary>
    Public Class SGTIN_96_EAS
        Inherits SGTIN

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Unlike the other two variants, this one has no serial number, so it takes only the GTIN,
        ''' filter and prefix length.
        ''' </summary>
        Public Sub New(barcode As String,
                       filter As Filters,
                       companyPrifixLength As CompanyPrefixLengths)
            GTIN = barcode
            Me.Filter = filter
            CompanyPrefixLength = companyPrifixLength
        End Sub

    End Class

    #End Region

End Namespace

Namespace com.cyteren
    Public Class UDCTagData
        Public Property Barcode As String
    End Class
End Namespace

Imports System.ComponentModel

Namespace com.cyteren.EpcFormat
    ''' <summary>
    ''' Each stored value is 12 minus the length in the name: Length9 holds 3 and Length12 holds 0.
    ''' The Description attribute supplies the display text.
    ''' </summary>
    Public Enum CompanyPrefixLengths As Int32
        <DescriptionAttribute("Length 6")> Length6 = 6
        <DescriptionAttribute("Length 7")> Length7 = 5
        <DescriptionAttribute("Length 8")> Length8 = 4
        <DescriptionAttribute("Length 9")> Length9 = 3
        <DescriptionAttribute("Length 10")> Length10 = 2
        <DescriptionAttribute("Length 11")> Length11 = 1
        <DescriptionAttribute("Length 12")> Length12 = 0
    End Enum
End Namespace

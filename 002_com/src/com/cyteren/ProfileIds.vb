Namespace com.cyteren
    ''' <summary>
    ''' The numbers match FrequencyProfileIDConstants one for one, so a cast converts either way.
    ''' The documented spacing fits the end points for USA: (927.25 − 902.75) / 0.5 = 49 steps,
    ''' which gives the 50 frequencies stated. For Korea, (920.9 − 917.3) / 1.2 = 3 steps gives 4,
    ''' and for Uruguay, (928 − 916) / 0.5 = 24 steps gives 25.
    ''' </summary>
    Public Enum ProfileIds As Int32
        ''' <summary>
        ''' 920.25MHz
        ''' </summary>
        ''' <remarks></remarks>
        SingleFrequency = 0
        ''' <summary>
        ''' 869.45MHz
        ''' </summary>
        ''' <remarks></remarks>
        Europe = 1
        ''' <summary>
        ''' &amp;HFF lies outside the 0 to 15 run, as does UserDefine at &amp;HFE, so a range check
        ''' over 0 to 15 excludes both.
        ''' </summary>
        Europe_Default = &HFF
        ''' <summary>
        ''' 952.4MHz
        ''' </summary>
        ''' <remarks></remarks>
        Japan = 2
        ''' <summary>
        ''' An alias of Japan with the same value 2, so ToString on 2 may return either name.
        ''' China_920_625 and China_840_125 below repeat 4 and 5 in the same way.
        ''' </summary>
        Japan_952_4 = 2
        ''' <summary>
        ''' 902.75-927.25MHz (50 Frequencies @500KHz)
        ''' </summary>
        ''' <remarks></remarks>
        USA = 3
        ''' <summary>
        ''' 920.625MHz-924.375MHz (20 Frequencies @250KHz)
        ''' </summary>
        ''' <remarks></remarks>
        China920 = 4
        China_920_625 = 4
        ''' <summary>
        ''' 840.125MHz-844.875MHz (20 Freqencies @250KHz)
        ''' </summary>
        ''' <remarks></remarks>
        China840 = 5
        China_840_125 = 5
        ''' <summary>
        ''' 917.3MHz-920.9MHz (4 Frequencies @1.2MHz)
        ''' </summary>
        ''' <remarks></remarks>
        Korea = 6
        ''' <summary>
        ''' 922.25MHz (Single Frequencies)
        ''' </summary>
        ''' <remarks></remarks>
        Taiwan = 7
        ''' <summary>
        ''' An alias of Taiwan at 7, separate from Taiwan_920_25 at 15.
        ''' </summary>
        Taiwan_922_25 = 7
        ''' <summary>
        ''' 902.75-927.25 (50 Freqencies @500KHz)
        ''' </summary>
        ''' <remarks></remarks>
        Brazil = 8
        ''' <summary>
        ''' 916-928MHz (25 Freqencies @500KHz)
        ''' </summary>
        ''' <remarks></remarks>
        Uruguay = 9
        ''' <summary>
        ''' 915.9-919.7MHz (5 Freqencies @800KHz)
        ''' </summary>
        ''' <remarks></remarks>
        Israel = 10
        ''' <summary>
        ''' 916.8MHz-920.4MHz (15 Freqencies @200KHz)
        ''' </summary>
        ''' <remarks></remarks>
        Japan_916_8 = 11
        ''' <summary>
        ''' 920.4MHz-924.0MHz (15 Freqencies @200KHz)
        ''' </summary>
        ''' <remarks></remarks>
        Japan_920_4 = 12
        ''' <summary>
        ''' (C8 ~ C18 ~ C30 ~ C40 ~ C47)
        ''' </summary>
        ''' <remarks></remarks>
        Japan_916_8_923_2 = 13
        ''' <summary>
        ''' (C8 ~ C18 ~ C30 ~ C38 ~ C43)
        ''' </summary>
        ''' <remarks></remarks>
        Japan_916_8_922_2 = 14
        ''' <summary>
        ''' (C3 ~ C7 ~ C11)
        ''' </summary>
        ''' <remarks></remarks>
        Taiwan_920_25 = 15

        ''' <summary>
        ''' Customer defined frequencies (Set via PSF tool only) (Not support currently)
        ''' </summary>
        ''' <remarks></remarks>
        UserDefine = &HFE
    End Enum
End Namespace

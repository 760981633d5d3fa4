Option Explicit On
Option Strict On


Namespace com.cyteren
''' <summary>This class, when initialized, contains setting data relative to the specified profile used in the connected reader.</summary>
Public Class Profile
    ''' <summary>The connected reader's current profile ID.</summary>
    Public ReadOnly Property ProfileID() As ProfileIds
        Get
            Return _ProfileID
        End Get
    End Property
    ''' <summary>The minimum length of time to listen on a channel for interference before attempting to perform an Inventory(). Measured in 1 ms increments. Not applicable for USA Profile.</summary>
    Public ReadOnly Property ListeningTime() As Integer
        Get
            Return _ListeningTime
        End Get
    End Property
    ''' <summary>The minimum length of time between  issuing a CW to signal the start of the channel, and ceasing the transmission of the said CW. Measured in 1 ms increments. Not applicable for USA Profile.</summary>
    Public ReadOnly Property AllocationTime() As Integer
        Get
            Return _AllocationTime
        End Get
    End Property

    ''' <summary>The minimum listen-before-talk time that can occur between transmission of frames. Measured in 1 ms increments. Not applicable for USA Profile.</summary>
    Public ReadOnly Property IdleTime() As Integer
        Get
            Return _IdleTime
        End Get
    End Property

    ''' <summary>
    ''' Defaults to -40. Only the custom and copy constructors set it; the profile-ID constructor
    ''' leaves it at -40.
    ''' </summary>
    Public ReadOnly Property RssiThreshold() As Integer
        Get
            Return _RssiThreshold

        End Get
    End Property

    ''' <summary>
    ''' Returns the profile's own set, not a copy. Changes made through it alter this profile.
    ''' </summary>
    Public ReadOnly Property Frequencies() As HashSet(Of Decimal)
        Get
            Return _Frequencies
        End Get
    End Property


#Region "Attributes"

    ''' <summary>
    ''' The connected reader's current profile ID.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ProfileID As ProfileIds = ProfileIds.Europe_Default
    ''' <summary>
    ''' The minimum length of time to listen on a channel for interference before attempting to perform an Inventory(). Measured in 1 ms increments. Not applicable for USA Profile.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _ListeningTime As Integer = 1
    ''' <summary>
    ''' The minimum length of time between  issuing a CW to signal the start of the channel, and ceasing the transmission of the said CW. Measured in 1 ms increments. 
    ''' </summary>
    ''' <remarks></remarks>
    Dim _AllocationTime As Integer = 400
    ''' <summary>
    ''' The default constructor keeps these field values, 1, 400 and 0 ms, even though its ID is
    ''' Europe_Default. The ID constructor gives Europe_Default 1, 4000 and 100 instead.
    ''' </summary>
    Dim _IdleTime As Integer = 0
    Dim _RssiThreshold As Integer = -40
    ''' <summary>
    ''' This can hold a conglomeration of all the channels from the connected profile. See Reader.GetFrequencyChannelsList()
    ''' </summary>
    ''' <remarks></remarks>
    Dim _Frequencies As New HashSet(Of Decimal)
#End Region

    ''' <summary>
    ''' Build a base empty profile.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Loads the channel list for the current ID, Europe_Default, by casting it to the
        ' frequency list's profile ID type.
        Dim oFrequencyList As UHFFrequencyList = UHFFrequencyList.createFrequencyList(CType(ProfileID, UHFFrequencyList.FrequencyProfileIDConstants))
        For iFrequencyIndex As Integer = 0 To oFrequencyList.Count - 1
            ' Each channel is stored as a Decimal in MHz. The HashSet silently drops repeated
            ' channel values.
            Frequencies.Add(CDec(oFrequencyList.Item(iFrequencyIndex).FrequencyMHz))
        Next
    End Sub
    ''' <summary>
    ''' Build an empty profile sets the profile specific attributes.
    ''' </summary>
    ''' <param name="whichProfileID"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal whichProfileID As ProfileIds)

        _ProfileID = whichProfileID
        ' Sets the listening, allocation and idle times in ms for the region. Any ID not listed
        ' falls to Case Else: 1, 10000 and 0.
        Select Case whichProfileID
            Case ProfileIds.Europe, ProfileIds.Europe_Default
                _ListeningTime = 1
                _AllocationTime = 4000
                _IdleTime = 100
            ' The Japan variants are the only profiles with a 10 ms listening time.
            Case ProfileIds.Japan, ProfileIds.Japan_916_8, ProfileIds.Japan_920_4, ProfileIds.Japan_916_8_923_2, ProfileIds.Japan_916_8_922_2
                _ListeningTime = 10
                _AllocationTime = 4000
                _IdleTime = 100

            Case ProfileIds.USA
                _ListeningTime = 1
                _AllocationTime = 400
                _IdleTime = 0

            Case ProfileIds.China920
                _ListeningTime = 1
                _AllocationTime = 10000
                _IdleTime = 0
            Case ProfileIds.China840
                _ListeningTime = 1
                _AllocationTime = 10000
                _IdleTime = 0
            Case ProfileIds.Korea
                _ListeningTime = 1
                _AllocationTime = 10000
                _IdleTime = 0
            Case ProfileIds.Taiwan, ProfileIds.Taiwan_920_25
                _ListeningTime = 1
                _AllocationTime = 400
                _IdleTime = 0
            Case ProfileIds.Brazil
                _ListeningTime = 1
                _AllocationTime = 400
                _IdleTime = 0
            Case ProfileIds.Uruguay
                _ListeningTime = 1
                _AllocationTime = 400
                _IdleTime = 0
            Case ProfileIds.Israel
                _ListeningTime = 1
                _AllocationTime = 10000
                _IdleTime = 0

            Case Else
                _ListeningTime = 1
                _AllocationTime = 10000
                _IdleTime = 0
        End Select
        ' Channels are added after the timings, into the set created by the field initializer, for
        ' the same ID cast to the frequency list's type.
        Dim oFrequencyList As UHFFrequencyList = UHFFrequencyList.createFrequencyList(CType(ProfileID, UHFFrequencyList.FrequencyProfileIDConstants))
        For iFrequencyIndex As Integer = 0 To oFrequencyList.Count - 1
            Frequencies.Add(CDec(oFrequencyList.Item(iFrequencyIndex).FrequencyMHz))
        Next
    End Sub


    ''' <summary>
    ''' <para>Builds a custom profile object given specific regulatory parameters.  </para>
    ''' </summary>
    ''' <param name="ProfileID"> </param>
    ''' <param name="ListeningTime">The minimum length of time to listen on a channel for interference before attempting to perform an Inventory(). Measured in 1 ms increments.</param>
    ''' <param name="AllocationTime">The minimum length of time between  issuing a CW to signal the start of the channel, and ceasing the transmission of the said CW. Measured in 1 ms increments.</param>
    ''' <param name="IdleTime">The minimum listen-before-talk time that can occur between transmission of frames. Measured in 1 ms increments.</param>
    ''' <param name="RssiThreshold"></param>
    ''' <param name="Frequencies"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal ProfileID As Integer, ByVal ListeningTime As Integer, ByVal AllocationTime As Integer, ByVal IdleTime As Integer, ByVal RssiThreshold As Integer, ByVal Frequencies As HashSet(Of Decimal))

        ' An integer that is not a defined profile ID falls back to Europe_Default. The timings
        ' and frequencies passed in are still kept.
        If [Enum].IsDefined(GetType(ProfileIds), ProfileID) Then
            _ProfileID = CType(ProfileID, ProfileIds)
        Else
            _ProfileID = ProfileIds.Europe_Default
        End If

        _ListeningTime = ListeningTime
        _AllocationTime = AllocationTime
        _IdleTime = IdleTime
        _RssiThreshold = RssiThreshold
        ' Stores the caller's set itself. Later changes by the caller show up in this profile, and
        ' Nothing passed here makes Frequencies return Nothing.
        _Frequencies = Frequencies
        Dim oFrequencyList As UHFFrequencyList = UHFFrequencyList.createFrequencyList(CType(ProfileID, UHFFrequencyList.FrequencyProfileIDConstants))

    End Sub

    ''' <summary>
    ''' Copies every setting from another profile. Passing Nothing throws when its properties are
    ''' read.
    ''' </summary>
    Friend Sub New(ByVal another As Profile)
        _ProfileID = another.ProfileID
        _ListeningTime = another.ListeningTime
        _AllocationTime = another.AllocationTime
        _IdleTime = another.IdleTime
        _RssiThreshold = another.RssiThreshold
        ' A new set is built from the other profile's channels, so changes to one profile's
        ' frequencies do not reach the other.
        _Frequencies = New HashSet(Of Decimal)(another.Frequencies)
    End Sub
End Class
End Namespace

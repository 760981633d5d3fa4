Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Pairs a read range with a memory profile, and both are fixed at construction.
    ''' </summary>
    Public Class ImpinjQtConfig
        Public Enum Ranges
            NormalRange
            ShortRange
        End Enum

        Public Enum MemoryProfiles
            PrivateMemory
            PublicMemory
        End Enum

        Public ReadOnly Property Range() As Ranges
        Public ReadOnly Property memoryProfile() As MemoryProfiles

        Public Sub New(range As Ranges, memoryProfile As MemoryProfiles)
            Me.Range = range
            Me.memoryProfile = memoryProfile
        End Sub
    End Class

    ''' <summary>
    ''' Declares no members, so its instances carry no state.
    ''' </summary>
    Public Class ImpinjQtRead

    End Class

    ''' <summary>
    ''' Combines a configuration with whether it is written to volatile or non-volatile memory. The
    ''' constructor does not check config, so Config can be Nothing.
    ''' </summary>
    Public Class ImpinjQtWrite
        Public Enum Persistences
            VolatileMemory
            NonVolatileMemory
        End Enum

        Public ReadOnly Property Persistence() As Persistences
        Public ReadOnly Property Config() As ImpinjQtConfig

        Public Sub New(persistence As Persistences, config As ImpinjQtConfig)
            Me.Persistence = persistence
            Me.Config = config
        End Sub
    End Class

    ''' <summary>
    ''' Has its own Ranges enum with the same member names as ImpinjQtConfig.Ranges, but the two are
    ''' separate types.
    ''' </summary>
    Public Class ImpinjShortRange
        Public Enum Ranges
            NormalRange
            ShortRange
        End Enum

        Public ReadOnly Property Range() As Ranges

        Public Sub New(range As Ranges)
            Me.Range = range
        End Sub
    End Class
End Namespace

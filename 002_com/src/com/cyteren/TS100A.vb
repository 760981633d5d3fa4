Imports System.Collections.Concurrent
Imports System.Threading
Imports com.cyteren.Extensions
Imports com.cyteren.Parameters


Namespace com.cyteren
Public Class TS100A
    Inherits TS100

    'Constructor
    Public Sub New(timeout As Integer, retryTimes As Integer)
        ' Both the timeout and the retry count are passed to TS100 unchanged.
        MyBase.New(timeout, retryTimes)
    End Sub

    Public Sub New()
        ' Defaults to a timeout of 5 and a retry count of 1 through the two-argument constructor.
        Me.New(5, 1)
    End Sub


    'Public Methods
    Public Function SetInventoryActiveMode(temporary As Boolean, activeMode As Parameters.TS100A.ActiveMode) As Boolean
        Dim result As Boolean = False

        ' The mode is validated before anything is written, so an undefined enum value never
        ' reaches the device.
        Dim validResult As CheckValidResult = Parameters.TS100A.Settings.InventoryActiveModeValid(activeMode)

        If validResult.Valid Then
            Dim toByte As Byte = Parameters.TS100A.Settings.InventoryActiveModeToByte(activeMode)
            ' Register 18 is also the register GetInventoryActiveMode reads, so a set followed by
            ' a get with the same temporary flag returns the same mode. Unlike the TS50 version,
            ' no cached settings are updated and no auto-mode call follows the write.
            result = SetUM800LRegister(temporary, CByte(18), toByte)

        Else
            ' An invalid mode raises ERR_PARAM with an empty message, and the function returns
            ' False without touching the device.
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, ""))
        End If

        Return result
    End Function

    Public Function GetInventoryActiveMode(temporary As Boolean) As Parameters.TS100A.ActiveMode
        Dim register As Byte = GetUM800LRegister(temporary, CByte(18))
        Dim result As Parameters.TS100A.ActiveMode = Parameters.TS100A.Settings.ByteToInventoryActiveMode(register)

        Return result
    End Function

    Public Overloads Function SetAllSettings(temporary As Boolean, newSettings As Parameters.TS100A.Settings) As Boolean
        Return MyBase.SetAllSettings(temporary, newSettings)
    End Function

    Public Overloads Function GetAllSettings(temporary As Boolean, Optional forceRead As Boolean = False) As Parameters.TS100A.Settings
        Dim result As SettingsBase = MyBase.GetAllSettings(temporary, forceRead)
        ' Narrows the base result to TS100A.Settings. A Nothing result from the base passes
        ' through the cast as Nothing.
        Return CType(result, Parameters.TS100A.Settings)
    End Function


    'Protected Methods/Functions
    Protected Overrides Function CreateSettingsClone(newSettings As SettingsBase) As SettingsBase
        ' The copy is sized with the same EEPROMLength as every other settings object this class
        ' creates, and SetValueWithAnother fills it from newSettings.
        Dim result As New Parameters.TS100A.Settings(EEPROMLength)
        result.SetValueWithAnother(newSettings)
        Return result
    End Function

    Protected Overrides Sub ReverseInventoryMode(registerSettingsNow As SettingsBase, registerSettingsOriginal As SettingsBase)
        ' Only the inventory active mode is carried over from the original settings; every other
        ' field of registerSettingsNow is left as it is.
        CType(registerSettingsNow, Parameters.TS100A.Settings).InventoryActiveMode = CType(registerSettingsOriginal, Parameters.TS100A.Settings).InventoryActiveMode
    End Sub

    Protected Overrides Function CheckSettingsValid(newSettings As SettingsBase) As Boolean
        Dim valid As Boolean = True
        Dim registerSettings As Parameters.TS100A.Settings = CType(newSettings, Parameters.TS100A.Settings)
        Dim validResult As CheckValidResult = Nothing

        ' Both checks always run, even after the first one fails, so one call can raise two
        ' ERR_PARAM events.
        validResult = Parameters.TS100A.Settings.InventoryActiveModeValid(registerSettings.InventoryActiveMode)
        If (validResult.Valid = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, String.Format("Inventory Active Mode ({0}) is not defined.", registerSettings.InventoryActiveMode)))
        End If

        ' EncodeTypeValid returns a plain Boolean rather than a CheckValidResult, so its message
        ' is built here from the offending value.
        If (Parameters.TS100A.Settings.EncodeTypeValid(registerSettings.EncodeType) = False) Then
            valid = False
            RaiseOnError(New ErrorEventArgs(ErrorCode.ERR_PARAM, String.Format("Encode Type ({0}) is not defined.", registerSettings.EncodeType)))
        End If

        Return valid
    End Function

    Protected Overrides Function CreateSettingsWithBytes(eeprombytes As Byte()) As SettingsBase
        Dim register As New Parameters.TS100A.Settings(EEPROMLength)
        register.SetAllPropertiesWithEEPROMBytesInternal(eeprombytes)

        Return register
    End Function

    Protected Overrides Function CreateEmptySettings() As SettingsBase
        Dim settingsBase As New Parameters.TS100A.Settings(EEPROMLength)
        Return settingsBase
    End Function
End Class
End Namespace

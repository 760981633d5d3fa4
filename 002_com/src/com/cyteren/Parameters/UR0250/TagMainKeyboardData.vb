Namespace com.cyteren.Parameters.UR0250
''' <summary>
''' Specify the output of a keyboard single tag data.
''' </summary>
Public Class TagMainKeyboardData
    Inherits BaseEvent

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TagMainKeyboardData"/> class.
    ''' </summary>
    ''' <param name="TextOutputOption">Sets or gets the output options preference for Tag Data</param>
    ''' <param name="outputTID">Sets or gets the status to whether or not output Tag Transponder ID (TID) or the TID data</param>
    Public Sub New(ByVal TextOutputOption As TextOutputOptions, ByVal outputTID As Boolean)
        ' The option is stored exactly as passed, with no validity check, so whatever
        ' TextOutputOptions value the caller supplies becomes the reported setting.
        Me.TextOutputOption = TextOutputOption
        ' The TID flag is kept separate from the text option, and the public constructor requires
        ' both, so neither can be left unset when the object is built.
        Me.OutputTID = outputTID
    End Sub

    ''' <summary>
    ''' Sets or gets the output options preference for Tag Data
    ''' </summary>
    ''' <value>TextOutputOption</value>
    ''' <returns>TextOutputOption</returns>
    Public Property TextOutputOption As TextOutputOptions

    ''' <summary>
    ''' Sets or gets the status to whether or not output Tag Transponder ID (TID) or the TID data
    ''' </summary>
    ''' <value>Boolean flag</value>
    ''' <returns>Boolean flag</returns>
    Public Property OutputTID As Boolean

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TagMainKeyboardData"/> class.
    ''' </summary>
    ''' <param name="eventType">TagMainKeyboardData Object to copy from</param>
    Friend Sub New(ByVal eventType As TagMainKeyboardData)
        ' Copies from another instance without checking it for Nothing, so passing Nothing raises
        ' a NullReferenceException; being Friend, it can be called only from within this assembly.
        Me.TextOutputOption = eventType.TextOutputOption
        ' Every property must be copied here, or the copy would keep that property's default
        ' value.
        Me.OutputTID = eventType.OutputTID
    End Sub
End Class
End Namespace

Imports System.Xml.Serialization
Public Enum RepeatCycle
    ''' <summary>
    ''' RunOnce is 0, the default; reordering changes every later value.
    ''' </summary>
    RunOnce
    Hourly
    Daily
    Weekly
    Monthly
    None
    ' The server service's name for a schedule that does not repeat.
    Disabled = None
End Enum

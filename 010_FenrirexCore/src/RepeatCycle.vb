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
End Enum

' Declares a three-member choice for the XML table export, valued 0 to 2.
Namespace XMLTableExport

    Public Enum WriteStartStop
        WriteStart
        WriteStop
        WriteEmpty
    End Enum

End Namespace

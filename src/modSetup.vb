''' <summary>
''' Module-level and public, so any installer code can read or overwrite it.
''' </summary>
Module modSetup
    Public MacAdresa As String
End Module

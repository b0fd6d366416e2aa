''' <summary>
''' Holds three program-wide Boolean flags and one string, starting False and Nothing.
''' </summary>
Public Module CRMForACT

    Public Waiting As Boolean

    Public Working As Boolean

    Public BusySaving As Boolean

    Public JFP As String

End Module

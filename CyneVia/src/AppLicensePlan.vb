''' <summary>
''' The plan written in a licence file's payload: "PRO", "STD", anything else is Free.
''' </summary>
Public Enum AppLicensePlan
    Free
    STD
    PRO
End Enum

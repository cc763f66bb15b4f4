''' <summary>
''' Lists the four outcome states for a material result, with Unknown as the default zero value.
''' </summary>
Friend Enum MaterialResultStatus
    Unknown
    Success
    Unidentified
    Ignored
End Enum

''' <summary>
''' Names license check outcomes and the two text encodings, hex and base32.
''' </summary>
Enum AuthenticatedLicenseStatus
    Unvalidated
    Unauthenticated

    Valid

    InvalidComputer
    InvalidProduct
    InvalidKey
    InvalidSignature
End Enum

Enum TextEncoding
    Hex
    Base32
End Enum

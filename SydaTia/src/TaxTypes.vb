''' <summary>
''' Enumerates Xero tax type codes by region: the _AU and _UK sets hold several input and output
''' variants, while _Global and _NZ hold only INPUT, NONE and OUTPUT.
''' </summary>
Public Enum XeroTaxType_AU
    CAPEXINPUT
    EXEMPTEXPORT
    EXEMPTINPUT
    EXEMPTOUTPUT
    INPUT
    INPUTTAXED
    NONE
    OUTPUT
End Enum

Public Enum XeroTaxType_Global
    INPUT
    NONE
    OUTPUT
End Enum

Public Enum XeroTaxType_NZ
    INPUT
    NONE
    OUTPUT
End Enum

Public Enum XeroTaxType_UK
    ECZRINPUT
    ECZROUTPUT
    EXEMPTINPUT
    EXEMPTOUTPUT
    INPUT
    NONE
    OUTPUT
    RRINPUT
    RROUTPUT
    SRINPUT
    SROUTPUT
    ZERORATEDINPUT
    ZERORATEDOUTPUT
End Enum

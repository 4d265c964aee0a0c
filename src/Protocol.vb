'-----------------------------------------------
'外匯指數
'-----------------------------------------------
Public Enum ForeignType
    ForeignIndex = 0
    ForeignExchange = 1
    Commod = 2
End Enum

''' <summary>
''' Values are implicit from zero: Blank is 0, Ref is 11.
''' </summary>
Public Enum QuoteField
    Blank
    Symbol
    Prev
    Open
    High
    Low
    Close
    Change
    PercentChange
    Time
    Holiday
    Ref
End Enum

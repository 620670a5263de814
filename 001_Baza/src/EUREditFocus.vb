''' <summary>Which price of a row EuroConversion recalculates from: none, the kuna or euro price, or the retail kuna or euro price.</summary>
Public Enum EUREditFocus
    NULA = 0
    KN = 1
    EUR = 2
    MalKN = 3
    MalEUR = 4
End Enum

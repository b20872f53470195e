''' <summary>
''' Vrsta dokumenta koja se upisuje u kolonu TipDokumenta.
''' </summary>
Public Enum TipDokumenta As Byte
    Deklaracija = 1
    Export = 2
    SAZETADEKLARACIJA = 3
End Enum

''' <summary>
''' Jedan red obracuna dazbina naimenovanja; iznosi se cuvaju kao tekst.
''' </summary>
Public Class clsObracunDazbina
    Public Property BrojDeklaracije As String
    Public Property NaimRBr As Integer
    Public Property RedniBroj As Integer
    Public Property Vrsta As String
    Public Property Osnovica As String
    Public Property Stopa As String
    Public Property Iznos As String
    Public Property NacinPlacanja As String
End Class

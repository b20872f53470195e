''' <summary>
''' Stavke jednog spiska posiljki, redom po RedniBroj.
''' </summary>
Public Class SpisakPosiljkeCollection
    Inherits List(Of clsSpisakPosiljke)
End Class

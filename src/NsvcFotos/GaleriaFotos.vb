Namespace NsvcFotos
''' <summary>
''' Fotos maps each numeric photo file name to its caption, or "" when it has none.
''' </summary>
Public Class GaleriaFotos
    Public Property ID As Integer
    Public Property Fotos As Dictionary(Of String, String)
End Class
End Namespace

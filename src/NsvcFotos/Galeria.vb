Namespace NsvcFotos
''' <summary>
''' ID is the gallery folder's number; Capa is what clsFotos.Foto returns for it.
''' </summary>
Public Class Galeria
    Public Property ID As Integer
    Public Property Capa As String
End Class
End Namespace

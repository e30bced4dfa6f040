' Paging settings with zero defaults and a page size of 20.
Namespace NsvcADMUsuarios
Public Class PLista
    Public Property Atual As Integer = 0
    Public Property Pagina As Integer = 0
    Public Property QTDE As Integer = 20
End Class
End Namespace

Namespace JsonClassesADM
''' <summary>
''' Pairs the text shown with its value, both plain strings.
''' </summary>
Public Class DropDown
    Public Property Texto As String
    Public Property Valor As String
End Class
End Namespace

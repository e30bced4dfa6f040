Imports System.Xml.Linq

Public Class clsFotos
    Public Shared Function Foto(ID As Integer) As String
        Dim R As String = ""
        Try
            If IO.Directory.Exists(CaminhoW & "images\fotos\" & ID) Then
                Dim XML As XDocument
                If IO.File.Exists(CaminhoW & "images\fotos\" & ID & "\legenda.xml") Then
                    XML = XDocument.Load(CaminhoW & "images\fotos\" & ID & "\legenda.xml")
                End If
                ' Without legenda.xml, XML stays Nothing and this line throws, as it also does for
                ' a legenda element lacking Capa. The empty Catch then leads to the folder scan
                ' below.
                Dim F As IEnumerable(Of XElement) = XML.Root.Elements("legenda").Where(Function(L) L.Attribute("Capa").Value = 1)
                If Not F Is Nothing AndAlso F.Count > 0 Then
                    ' The ID attribute must match an existing file of any extension: ID 7 needs a
                    ' file such as 7.jpg.
                    If IO.Directory.GetFiles(CaminhoW & "images\fotos\" & ID, F.First().Attribute("ID").Value & ".*").Length > 0 Then
                        R = F.First().Attribute("ID").Value
                    End If
                End If
            End If
        Catch : End Try

        If R = "" AndAlso IO.Directory.Exists(CaminhoW & "images\fotos\" & ID) Then
            For Each arquivo As String In IO.Directory.GetFiles(CaminhoW & "images\fotos\" & ID, "*.*")
                ' Only numeric names count, so legenda.xml is passed over. The first match in
                ' GetFiles order wins.
                If IsNumeric(IO.Path.GetFileNameWithoutExtension(arquivo)) Then
                    R = IO.Path.GetFileNameWithoutExtension(arquivo)
                    Exit For
                End If
            Next
        End If

        Return R
    End Function
End Class

Imports System.Text

Public Module StringExtender
    ''' <summary>
    ''' Remove todas as tags HTML de um texto.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Function RemoveTagsHTML(ByVal text As String) As String
        Dim result As String = ""
        Try
            Dim regex As New System.Text.RegularExpressions.Regex("<[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.CultureInvariant)
            result = text
            result = regex.Replace(result, "")
            regex = Nothing
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Remove uma Tag específica E suas configurações de um texto.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="TAG"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Function RemoveTagEspecifica(ByVal text As String, ByVal TAG As String) As String
        Dim result As String = ""
        Try
            Dim regex As New System.Text.RegularExpressions.Regex("</?" & TAG & "\b[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.CultureInvariant)
            result = text
            result = regex.Replace(result, "")
            regex = Nothing
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Gera uma substring sem estourar os limites. Menores que o tamanho nãoservem
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="Inicio"></param>
    ''' <param name="Tamanho"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Function Substring2(ByVal text As String, ByVal Inicio As Integer, ByVal Tamanho As Integer) As String
        Dim result As String = ""
        If text.Length < Tamanho Then
            result = text
        Else
            result = Mid(text, Inicio, Tamanho)
        End If
        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToSlug(ByVal s As String) As String
        'Rotina Geradora de Slug
        Dim strbuilder As New StringBuilder()
        Dim lastCharIsHyphen As Boolean = True
        For Each c As Char In s
            If Char.IsLetterOrDigit(c) Then
                strbuilder.Append(Char.ToLower(c))
                lastCharIsHyphen = False
            ElseIf Char.IsWhiteSpace(c) AndAlso Not lastCharIsHyphen Then
                strbuilder.Append("-"c)
                lastCharIsHyphen = True
            End If
        Next
        If lastCharIsHyphen AndAlso strbuilder.Length > 0 Then
            strbuilder.Length -= 1
        End If
        Return strbuilder.ToString()
    End Function


    ''' <summary>
    ''' Transforma uma frase e criar um slug em letras minúsculas com o número máximo de letras informado. As palavras são separadas por '-'
    ''' </summary>
    ''' <param name="phrase">Frase para ser convertida para o slug.</param>
    ''' <param name="maxLength">Número máximo de letras.</param>
    ''' <returns>Slug gerado.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Function ToSlug2(ByVal phrase As String, ByVal maxLength As Integer) As String

        Dim str As String = phrase.ToLower()
        str = tira_acentos(str)
        str = System.Text.RegularExpressions.Regex.Replace(str, "[^a-z0-9\s-]", "")
        str = System.Text.RegularExpressions.Regex.Replace(str, "[\s-]+", " ").Trim()
        str = str.Substring(0, If(str.Length <= maxLength, str.Length, maxLength)).Trim()
        str = System.Text.RegularExpressions.Regex.Replace(str, "\s", "-")

        Return str

    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function isEmail(ByVal emailAddress As String) As Boolean
        'Esta função serve para validar Endereço de Email
        Dim pattern As String = "^[a-zA-Z0-9]([\w\.-]*[a-zA-Z0-9])?@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"
        Dim emailAddressMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(emailAddress, pattern)
        If emailAddressMatch.Success Then
            Return True
        Else
            Return False
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function MakeLink(ByVal txt As String) As String
        'Função para Converter textos com links em HREF
        Dim strRegex As String = "(https?://)([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&amp;\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
        Dim myRegex As New System.Text.RegularExpressions.Regex(strRegex, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Each link found is wrapped once, where it stands, however often it appears.
        txt = myRegex.Replace(txt, "<a href='$0'>$0</a>")
        Return txt
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Function MakeLinkNewAba(ByVal txt As String) As String
        'Função para Converter textos com links em HREF
        Dim strRegex As String = "(https?://)([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&amp;\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
        Dim myRegex As New System.Text.RegularExpressions.Regex(strRegex, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        txt = myRegex.Replace(txt, "<a href=""$0"" target=""_blank"">$0</a>")
        Return txt
    End Function


    <System.Runtime.CompilerServices.Extension()> _
    Public Function tira_acentos(ByVal palavra As String) As String
        Dim com_acento As String
        Dim sem_acento As String
        Dim tamanho As Integer
        Dim x As Integer
        palavra = LCase(palavra) 'Para alterar tudo p/ minusculo.
        com_acento = "aáàãâäeéèêëiíìîïoóòõôöuúùûü"
        sem_acento = ""
        tamanho = Len(com_acento)
        For x = 1 To tamanho
            Select Case x
                Case 1, 2, 3, 4, 5, 6
                    sem_acento = "a"
                Case 7, 8, 9, 10, 11
                    sem_acento = "e"
                Case 12, 13, 14, 15, 16
                    sem_acento = "i"
                Case 17, 18, 19, 20, 21, 22
                    sem_acento = "o"
                Case 23, 24, 25, 26, 27
                    sem_acento = "u"
            End Select
            palavra = Replace(palavra, Right(Left(com_acento, x), 1), sem_acento)
        Next
        palavra = Replace(palavra, "ç", "c")
        Return palavra
    End Function
End Module

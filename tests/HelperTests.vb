Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' The helper calls, from VB code as a caller would, without the site.
''' </summary>
Public Class HelperTests

    ''' <summary>
    ''' Each call makes a new folder under the temp path, so tests never share files.
    ''' </summary>
    Private Shared Function Pasta() As String
        Dim P As String = Path.Combine(Path.GetTempPath(), "helper-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(P)
        Return P
    End Function

    <Fact>
    Public Sub DescompactarExtractsFoldersAndFilesSkipsEntriesLeavingTheFolderAndRejectsNonZip()
        Dim Raiz = Pasta()
        Dim Zip = Path.Combine(Raiz, "a.zip")
        Using Z As New ZipOutputStream(File.Create(Zip))
            ' A folder entry, a file inside it, a top-level file, and an entry whose path climbs
            ' out of the destination.
            For Each E In {"pasta/", "pasta/b.txt", "a.txt", "../fora.txt"}
                Z.PutNextEntry(New ZipEntry(E))
                ' Folder entries, which end in "/", get no data. Each file holds its own name for
                ' the content checks.
                If Not E.EndsWith("/") Then Dim B = Encoding.UTF8.GetBytes("conteúdo " & E) : Z.Write(B, 0, B.Length)
            Next
        End Using
        Dim Destino = Path.Combine(Raiz, "destino")

        ' Descompactar answers 1 for a readable zip. Files go under their folders, and the "../"
        ' entry is not written beside the destination.
        Assert.Equal(1, New Compressao().Descompactar(Zip, Destino))
        Assert.Equal("conteúdo pasta/b.txt", File.ReadAllText(Path.Combine(Destino, "pasta", "b.txt")))
        Assert.Equal("conteúdo a.txt", File.ReadAllText(Path.Combine(Destino, "a.txt")))
        Assert.False(File.Exists(Path.Combine(Raiz, "fora.txt")))
        File.WriteAllText(Path.Combine(Raiz, "texto.zip"), "isto não é um zip")
        ' A file that is not a zip answers 0 instead of throwing.
        Assert.Equal(0, New Compressao().Descompactar(Path.Combine(Raiz, "texto.zip"), Destino))
    End Sub

    <Fact>
    Public Sub ImagemExistsByNameShrinksToJpegAndTurnsLeftAndRight()
        ' Outside a hosting context CaminhoW (HostingEnvironment.ApplicationPhysicalPath) is Nothing,
        ' so the folder given is the whole path.
        Assert.Null(HostModule.CaminhoW)
        Dim Raiz = Pasta() & "/"
        Using B As New Bitmap(1000, 500) : B.Save(Raiz & "largo.png", ImageFormat.Png) : End Using
        Using B As New Bitmap(500, 1000) : B.Save(Raiz & "alto.png", ImageFormat.Png) : End Using
        Using B As New Bitmap(100, 50) : B.Save(Raiz & "pequeno.png", ImageFormat.Png) : End Using
        ' ExisteImagem matches on the full name without extension, so the prefix "larg" is not
        ' found.
        Assert.True(New clsImagem().ExisteImagem(Raiz, "largo"))
        Assert.False(New clsImagem().ExisteImagem(Raiz, "larg"))

        ' Each case is a name and the expected size after fitting into 200x200. 1000x500 becomes
        ' 200x100, 500x1000 becomes 100x200, and 100x50 is left as is. Every file is rewritten as
        ' JPEG even though its name ends in .png.
        For Each C In {({"largo", 200, 100}), ({"alto", 100, 200}), ({"pequeno", 100, 50})}
            clsImagem.REDIMENSIONA(Raiz & C(0) & ".png", 200, 200)
            Using I = Image.FromFile(Raiz & C(0) & ".png")
                Assert.Equal({CInt(C(1)), CInt(C(2))}, {I.Width, I.Height})
                Assert.Equal(ImageFormat.Jpeg, I.RawFormat)
            End Using
        Next

        ' A red top-left corner: a left quarter turn takes it to the bottom-left, a right one to the top-right.
        For Each Giro In {({"esquerda", 0, 29}), ({"direita", 9, 0})}
            Dim Arquivo = Raiz & Giro(0) & ".png"
            Using B As New Bitmap(30, 10)
                B.SetPixel(0, 0, Color.Red)
                B.Save(Arquivo, ImageFormat.Png)
            End Using
            If Giro(0) = "esquerda" Then clsImagem.GirarEsquerda(Arquivo) Else clsImagem.GirarDireita(Arquivo)
            ' The case array holds Objects, so the path is converted to a String before the Bitmap
            ' is built.
            Using B As New Bitmap(CStr(Arquivo))
                ' A 30x10 image turned a quarter becomes 10x30. The left turn takes (0,0) to
                ' (0,29) and the right turn to (9,0).
                Assert.Equal({10, 30}, {B.Width, B.Height})
                Assert.Equal(Color.Red.ToArgb, B.GetPixel(CInt(Giro(1)), CInt(Giro(2))).ToArgb)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub HashGivesMd5AndSha512OfFileAndBytesInLowerCaseHex()
        Dim Arquivo = Path.Combine(Pasta(), "abc.txt")
        File.WriteAllText(Arquivo, "abc")
        Dim Bytes = Encoding.ASCII.GetBytes("abc")
        ' MD5 and SHA-512 of "abc" are the well-known test vectors. Each is checked through both
        ' the file overload and the byte overload.
        Dim MD5 = "900150983cd24fb0d6963f7d28e17f72"
        Dim SHA = "ddaf35a193617abacc417349ae20413112e6fa4e89a97ea20a9eeee64b55d39a2192992a274fc1a836ba3c23a3feebbd454d4423643ce80e2a9ac94fa54ca49f"
        Assert.Equal(MD5, CYTARIA.HASH.Arquivo.MD5CalcFile(Arquivo))
        Assert.Equal(MD5, CYTARIA.HASH.Arquivo.MD5CalcFile(Bytes))
        Assert.Equal(SHA, CYTARIA.HASH.Arquivo.SHA512CalcFile(Arquivo))
        Assert.Equal(SHA, CYTARIA.HASH.Arquivo.SHA512CalcFile(Bytes))
    End Sub

    <Fact>
    Public Sub StringExtenderStripsTagsCutsSlugsChecksEmailsAndMakesLinks()
        ' RemoveTagsHTML drops every tag. RemoveTagEspecifica drops only the named tag, with its
        ' attributes, and matches "<P>" against "p" regardless of case.
        Assert.Equal("Olá mundo", "<p class='x'>Olá <b>mundo</b></p>".RemoveTagsHTML())
        Assert.Equal("<p>um dois</p>", "<p>um <span style='a'>dois</span></p>".RemoveTagEspecifica("span"))
        Assert.Equal("um <span>dois</span>", "<P>um <span>dois</span></p>".RemoveTagEspecifica("p"))
        ' Substring2 counts from 1 and clips at the end of the string: (1,3) gives "abc", (3,2)
        ' gives "cd", and (1,3) on "ab" gives "ab".
        Assert.Equal("abc", "abcdef".Substring2(1, 3))
        Assert.Equal("cd", "abcdef".Substring2(3, 2))
        Assert.Equal("ab", "ab".Substring2(1, 3))
        ' ToSlug lower-cases and joins words with single hyphens, but keeps accents. ToSlug2
        ' strips accents, and with a limit of 15 keeps "sao-paulo-acao".
        Assert.Equal("olá-mundo-2026", "  Olá,  Mundo 2026! ".ToSlug())
        Assert.Equal("sao-paulo-acao", "São Paulo: Ação -- é hoje".ToSlug2(15))
        ' tira_acentos also lower-cases.
        Assert.Equal("cafe com acucar e pao", "Café com Açúcar e PÃO".tira_acentos())
        Assert.True("joao.silva@exemplo.com.br".isEmail())
        ' An address without a dot in the domain is not an e-mail.
        Assert.False("joao@exemplo".isEmail())
        ' A link that appears twice is wrapped once in each place.
        Dim Texto = "Fale com Thiago: http://a.com e https://www.b.org/p?x=1 hoje, http://a.com"
        ' MakeLink uses single-quoted href. MakeLinkNewAba uses double quotes and adds
        ' target="_blank".
        Assert.Equal("Fale com Thiago: <a href='http://a.com'>http://a.com</a> e <a href='https://www.b.org/p?x=1'>https://www.b.org/p?x=1</a> hoje, <a href='http://a.com'>http://a.com</a>", Texto.MakeLink())
        Assert.Equal("Fale com Thiago: <a href=""http://a.com"" target=""_blank"">http://a.com</a> e <a href=""https://www.b.org/p?x=1"" target=""_blank"">https://www.b.org/p?x=1</a> hoje, <a href=""http://a.com"" target=""_blank"">http://a.com</a>", Texto.MakeLinkNewAba())
    End Sub

    <Fact>
    Public Sub LikeKeepsItemsWhoseNamedPropertyMatchesIgnoringCase()
        Dim Itens As New List(Of Object) From {New DB.Usuario With {.Id = 1, .Nome = "Ana Souza"},
            New DB.Usuario With {.Id = 2, .Nome = "Bruno"}, New DB.Usuario With {.Id = 3, .Nome = "SOUZA"}, New Uri("http://souza/"), New DB.Usuario With {.Id = 4}}
        ' "souza$" keeps names ending in souza in any case, so users 1 and 3 remain. The Uri,
        ' which has no Nome, and user 4, whose Nome is unset, are dropped.
        Assert.Equal({1, 3}, Itens.AsQueryable().Like("Nome", "souza$").Cast(Of DB.Usuario).Select(Function(U) U.Id))
    End Sub

    ''' <summary>A request for /adm/pagina.aspx of a site in Raiz: a constructed HttpRequest has no PhysicalPath under Mono.</summary>
    Private Class Pagina
        Inherits System.Web.Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' Physical root of the fake site, used to map virtual paths to files.
        ''' </summary>
        Private ReadOnly Raiz As String
        Public Sub New(raiz As String)
            ' Virtual directory "/adm" under the temp root, page pagina.aspx, no query, output
            ' discarded.
            MyBase.New("/adm", raiz, "pagina.aspx", "", New StringWriter)
            Me.Raiz = raiz
        End Sub
        ''' <summary>
        ''' "/adm/modulo.config" maps to the file written in the temp folder.
        ''' </summary>
        Public Overrides Function MapPath(virtualPath As String) As String
            Return Raiz & virtualPath
        End Function
    End Class

    <Fact>
    Public Sub NivelPermitidoTestsTheUsersBitAndThePagesModuloConfig()
        Dim Raiz = Pasta()
        Directory.CreateDirectory(Raiz & "/adm")
        ' A constructed context, so HttpContext.Current and its session work without the site.
        HttpContext.Current = New HttpContext(New Pagina(Raiz))
        ' Adds an in-process session so Session("LoginADM") can be set and read.
        SessionStateUtility.AddHttpSessionStateToContext(HttpContext.Current, New HttpSessionStateContainer("s", New SessionStateItemCollection,
            New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Try
            ' The page's module is taken from the first entry, Nivel 4.
            File.WriteAllText(Raiz & "/adm/modulo.config", "<modulos><modulo Nivel=""4"" /><modulo Nivel=""1"" /></modulos>")
            ' With nobody logged in, both checks are False.
            Assert.Equal({False, False}, {ADM.ADMFactory.NivelPermitido(4), ADM.ADMFactory.NivelPermitido()})
            HttpContext.Current.Session("LoginADM") = New DB.Usuario With {.Nivel = 6}
            ' Nivel 6 holds bits 4 and 2 but not 1.
            Assert.Equal({True, True, False}, {ADM.ADMFactory.NivelPermitido(4), ADM.ADMFactory.NivelPermitido(2), ADM.ADMFactory.NivelPermitido(1)})
            ' VerModulo answers the first entry's level as text, and NivelPermitido() with no
            ' argument tests that level.
            Assert.Equal("4", ADM.ADMFactory.VerModulo())
            Assert.True(ADM.ADMFactory.NivelPermitido())
            ' With the entries swapped the first is now Nivel 1, which the user lacks. The file is
            ' therefore read on each call.
            File.WriteAllText(Raiz & "/adm/modulo.config", "<modulos><modulo Nivel=""1"" /><modulo Nivel=""4"" /></modulos>")
            Assert.False(ADM.ADMFactory.NivelPermitido())
        Finally
            ' Clears the static context so no later test sees this fake request.
            HttpContext.Current = Nothing
        End Try
    End Sub
End Class

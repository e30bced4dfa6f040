Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http

''' <summary>
''' The photo galleries (folders under images/fotos) and the image handler.
''' </summary>
<Collection("Site")>
Public Class FotosTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' A PNG W x H: the left half green, the right half red.
    ''' </summary>
    Private Shared Sub Imagem(arquivo As String, W As Integer, H As Integer)
        ' The whole image is cleared to red, then the left W \ 2 columns are filled lime. A
        ' pixel's colour therefore shows which half it came from after a resize or crop.
        Using B As New Bitmap(W, H), G As Graphics = Graphics.FromImage(B)
            G.Clear(Color.Red)
            G.FillRectangle(Brushes.Lime, 0, 0, W \ 2, H)
            B.Save(arquivo, ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' Decodes the response body as an image so its size and pixels can be checked.
    ''' </summary>
    Private Shared Function Baixa(c As HttpClient, caminho As String) As Bitmap
        Return New Bitmap(New MemoryStream(c.GetByteArrayAsync(caminho).Result))
    End Function

    <Fact>
    Public Sub GalleriesGiveCountPageWithCoverAndPhotosWithCaptions()
        Dim Fotos As String = Site.Pasta & "/images/fotos"
        ' Starts from an empty gallery tree, so the counts and lists below depend only on the
        ' files written here.
        If Directory.Exists(Fotos) Then Directory.Delete(Fotos, True)
        Directory.CreateDirectory(Fotos & "/1")
        Directory.CreateDirectory(Fotos & "/2")
        ' Gallery 1 holds photos 1, 3 and 5. Gallery 2 holds photo 7 and a text file that is not
        ' counted.
        For Each F In {"1/1.png", "1/3.png", "1/5.png", "2/7.png"}
            Imagem(Fotos & "/" & F, 4, 4)
        Next
        File.WriteAllText(Fotos & "/2/leiame.txt", "")
        ' Only gallery 1 has captions. Capa="1" makes photo 3 its cover, and photo 5 has no
        ' caption.
        File.WriteAllText(Fotos & "/1/legenda.xml", "<legendas><legenda ID=""1"" Capa=""0"">Um</legenda><legenda ID=""3"" Capa=""1"">Tres</legenda></legendas>")
        Dim c = Site.Cliente()

        Assert.Equal("2", c.GetStringAsync("fotos/svcFotos.svc/Galerias").Result)
        ' Non-numeric paging returns every gallery. Gallery 2, with no caption file, has its
        ' single photo 7 as cover.
        Assert.Equal("[{""Capa"":""3"",""ID"":1},{""Capa"":""7"",""ID"":2}]", c.GetStringAsync("fotos/svcFotos.svc/Galerias/x/y").Result)
        ' Skipping one gallery and taking one leaves only gallery 2.
        Assert.Equal("[{""Capa"":""7"",""ID"":2}]", c.GetStringAsync("fotos/svcFotos.svc/Galerias/1/1").Result)
        Assert.Equal("{""Fotos"":[{""Key"":""1"",""Value"":""Um""},{""Key"":""3"",""Value"":""Tres""},{""Key"":""5"",""Value"":""""}],""ID"":1}",
                     c.GetStringAsync("fotos/svcFotos.svc/Galerias/1").Result)
        ' A missing gallery and a non-numeric id both answer JSON null.
        Assert.Equal("null", c.GetStringAsync("fotos/svcFotos.svc/Galerias/9").Result)
        Assert.Equal("null", c.GetStringAsync("fotos/svcFotos.svc/Galerias/x").Result)
    End Sub

    <Fact>
    Public Sub ImagesAreServedResizedCroppedGreyOnAColourAndCached()
        Dim Pasta As String = Site.Pasta & "/images/testes"
        If Directory.Exists(Pasta) Then Directory.Delete(Pasta, True)
        Directory.CreateDirectory(Pasta)
        Imagem(Pasta & "/a.png", 400, 200)
        Dim c = Site.Cliente()

        Dim Original = c.GetAsync("images/testes/a.png").Result
        Assert.Equal("image/png", Original.Content.Headers.ContentType.MediaType)
        Assert.Equal(New Size(400, 200), New Bitmap(Original.Content.ReadAsStreamAsync().Result).Size)
        ' A missing image answers an empty body.
        Assert.Equal("", c.GetStringAsync("images/testes/nenhuma.png").Result)
        ' A missing image is not answered with another kind of file of the same name.
        File.WriteAllText(Pasta & "/b.config", "<configuration />")
        Assert.Equal("", c.GetStringAsync("images/testes/b.png").Result)

        ' Fitted on a white 100x100 canvas, the image 100x50 in the middle.
        Dim Ajustada = Baixa(c, "images/testes/a.png?w=100&h=100")
        Assert.Equal(New Size(100, 100), Ajustada.Size)
        ' 400x200 scaled into 100x100 becomes 100x50, centred between y 25 and 75. So (0,0) is the
        ' white margin and (90,50) lies in the red right half.
        Assert.Equal(Color.White.ToArgb, Ajustada.GetPixel(0, 0).ToArgb)
        Assert.Equal(Color.Red.ToArgb, Ajustada.GetPixel(90, 50).ToArgb)
        ' The resized copy is kept in a folder named WxH beside the original.
        Assert.True(File.Exists(Pasta & "/100x100/a.png"))
        Assert.Equal("image/png", c.GetAsync("images/testes/a.png?w=100&h=100").Result.Content.Headers.ContentType.MediaType)
        ' Sizes are whole numbers of pixels, up to 4000; others make no image and no folder.
        Assert.Equal(400, CInt(c.GetAsync("images/testes/a.png?w=-5&h=100").Result.StatusCode))
        Assert.False(Directory.Exists(Pasta & "/-5x100"))
        ' cor=ff0000 paints the margin red. The height 101 sends this request to a size other than
        ' the 100x100 cached above.
        Assert.Equal(Color.Red.ToArgb, Baixa(c, "images/testes/a.png?w=100&h=101&cor=ff0000").GetPixel(0, 0).ToArgb)

        ' Shrunk to fit, never enlarged; cropped to fill.
        Assert.Equal(New Size(100, 50), Baixa(c, "images/testes/a.png?w=100&h=100&c=0").Size)
        Assert.Equal(New Size(400, 200), Baixa(c, "images/testes/a.png?w=1000&h=1000&c=1").Size)
        ' c=2 fills, then crops: 400x200 scales to 200x100, and the middle 100x100 (x 50..150) is
        ' kept. Pixel (0,0) is therefore lime, and the copy is cached under 100x100_2.
        Dim Cortada = Baixa(c, "images/testes/a.png?w=100&h=100&c=2")
        Assert.Equal(New Size(100, 100), Cortada.Size)
        Assert.Equal(Color.Lime.ToArgb, Cortada.GetPixel(0, 0).ToArgb)
        Assert.True(File.Exists(Pasta & "/100x100_2/a.png"))

        ' bw=1 turns the red half grey: equal non-zero channels. The same request without bw is
        ' still red, so the greyscale copy does not replace the colour one.
        Dim Cinza = Baixa(c, "images/testes/a.png?w=100&h=102&bw=1").GetPixel(90, 51)
        Assert.True(Cinza.R > 0 AndAlso Cinza.R = Cinza.G AndAlso Cinza.G = Cinza.B)
        Assert.Equal(Color.Red.ToArgb, Baixa(c, "images/testes/a.png?w=100&h=102").GetPixel(90, 51).ToArgb)
    End Sub
End Class

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text


Public Class ImagemHandler
    Implements System.Web.IHttpHandler

    Dim width As Double = 0
    Dim height As Double = 0
    ''' <summary>
    ''' Colour taken from the cor query value, stored untrimmed once it is non-blank. The value
    ''' padrao makes the generators sample the source image's own pixel, and any other value is read
    ''' as an HTML colour with a # put in front. ProcessRequest sets it and the three generators
    ''' read it, so it is per-request state.
    ''' </summary>
    Dim COR As String = ""
    ''' <summary>
    ''' Folder-name suffix for grey or coloured outputs: _bw, or an underscore plus the cor value
    ''' with every non-word character removed, or empty. ProcessRequest adds it to the cache folder
    ''' it checks, and each generator adds it to the folder it writes. The two names must therefore
    ''' stay built the same way.
    ''' </summary>
    Dim VARIANTE As String = ""

    ''' <summary>
    ''' False makes ASP.NET create a fresh handler for each request. COR and VARIANTE are instance
    ''' fields that start empty and are filled only when the matching query values are present, so a
    ''' reused instance would carry one request's colour into the next.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Serves the image at the request's physical path, resized if asked. If the folder is missing,
    ''' the response is empty. If the file itself is missing, another image with the same base name
    ''' is used. When w and h are both given, a cached copy is streamed from a subfolder named from
    ''' w, h, c and VARIANTE, or a new copy is generated and cached. Otherwise the file is streamed
    ''' unchanged.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' A blank or whitespace-only cor leaves COR empty, so the white background is used and no
        ' colour suffix is added.
        If Trim(context.Request("cor")) <> "" Then
            COR = context.Request("cor")
        End If
        ' Grey or on a colour, a resized copy is kept apart from the plain one.
        If context.Request("bw") = "1" Then
            ' bw wins over cor. With both given, the suffix is _bw and every generator takes its
            ' grey branch before it looks at COR.
            VARIANTE = "_bw"
        ElseIf COR <> "" Then
            ' Example: cor=ff0000 gives _ff0000. Non-word characters are stripped only from this
            ' folder suffix, not from COR itself.
            VARIANTE = "_" & System.Text.RegularExpressions.Regex.Replace(COR, "\W", "")
        End If

        Dim arquivo As String = ""
        ' Starts as the application root but is replaced by the file's own folder before the
        ' search uses it.
        Dim PASTA As String = context.Request.ServerVariables("APPL_PHYSICAL_PATH")
        ' The physical path of the URL as requested. It fixes the folder, the base name for the
        ' fallback search and, for resized output, the encoder and content type.
        arquivo = context.Request.PhysicalPath

        ' A request into a folder that does not exist is answered with an empty body and ended at
        ' once.
        If Not Directory.Exists(Path.GetDirectoryName(arquivo)) Then
            context.Response.Flush()
            context.Response.End()
        Else
            Try
                ' Removing the file name from the physical path leaves the folder with its
                ' trailing separator. For example, C:\web\fotos\casa.jpg gives C:\web\fotos\,
                ' which GetFiles searches below.
                PASTA = context.Request.PhysicalPath.Replace(Path.GetFileName(arquivo), "")
                If Not File.Exists(arquivo) Then
                    ' When the exact file is missing, files with the same base name and any
                    ' extension are listed. For example, a request for casa.jpg can be answered
                    ' from casa.png, and the first match in the order GetFiles returns wins. Any
                    ' exception in this search is swallowed and leaves arquivo unchanged.
                    For Each t As String In Directory.GetFiles(PASTA, Path.GetFileNameWithoutExtension(arquivo) & ".*")
                        ' Only another image of that name stands in for it.
                        If Not GetContentType(t).StartsWith("image/") Then Continue For
                        ' From here arquivo may name a different file than the request. Resized
                        ' output still takes its format and content type from the requested path,
                        ' so casa.png found for casa.jpg is re-encoded as JPEG, while the
                        ' unresized branch sends it as image/png.
                        arquivo = t
                        Exit For
                    Next
                End If
            Catch
            End Try
            ' Reached when neither the file nor a same-named image exists. Every later step opens
            ' arquivo, so the request is ended here with an empty body.
            If Not File.Exists(arquivo) Then
                context.Response.Flush()
                context.Response.End()
            End If

            ' Both w and h must pass IsNumeric for any resizing. If either is missing or not
            ' numeric, the found file is sent as it is.
            If IsNumeric(context.Request("w")) And IsNumeric(context.Request("h")) Then
                ' IsNumeric lets through values such as 0, 1.5, -20 or 5000. Tamanho rejects these
                ' with status 400 before any folder is created, which also caps every canvas at
                ' 4000 by 4000 pixels.
                If Not Tamanho(context.Request("w")) Or Not Tamanho(context.Request("h")) Then
                    context.Response.StatusCode = 400
                    context.Response.End()
                End If

                Dim SUFIX As String = ""
                ' Only c values 0, 1 and 2 become part of the folder name. Any other value, or
                ' none, uses the letterbox mode with no mode suffix.
                If context.Request("c") = "2" Or context.Request("c") = "1" Or context.Request("c") = "0" Then
                    SUFIX = "_" & context.Request("c")
                End If
                ' Example: w=200, h=150, c=2, bw=1 gives the folder 200x150_2_bw beside the
                ' original image. GeraIMG and GeraIMGCROP build the same names when they save, and
                ' that is what makes a later cache hit possible.
                SUFIX &= VARIANTE

                ' Created here before generating. The generators repeat the existence check before
                ' they save, so the folder is never created twice.
                If Not Directory.Exists(Path.GetDirectoryName(arquivo) & "\" & context.Request("w") & "x" & context.Request("h") & SUFIX) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(arquivo) & "\" & context.Request("w") & "x" & context.Request("h") & SUFIX)
                End If
                ' Each combination of size, mode and colour has its own subfolder, which holds
                ' copies under the original file names.
                Dim DIRARQUIVO As String = Path.GetDirectoryName(arquivo) & "\" & context.Request("w") & "x" & context.Request("h") & SUFIX & "\"

                ' Cache hit: the stored copy is streamed with the content type of the requested
                ' path, without decoding any image.
                If File.Exists(DIRARQUIVO & "\" & Path.GetFileName(arquivo)) Then
                    context.Response.ContentType = GetContentType(context.Request.PhysicalPath)
                    context.Response.WriteFile(DIRARQUIVO & Path.GetFileName(arquivo))
                Else
                    ' Generation writes the image to the response first and then to the cache
                    ' folder. Any exception is swallowed, such as an unreadable image or a cor
                    ' value that is not a valid colour, and the response keeps whatever was
                    ' written so far.
                    Try
                        ' c=0 and c=1 both go to the shrink-only GeraIMG overload and c=2 goes to
                        ' the cover-and-crop GeraIMGCROP. Anything else goes to the letterboxing
                        ' GeraIMG overload.
                        If context.Request("c") = "1" Or context.Request("c") = "0" Then
                            GeraIMG(context, arquivo, context.Request("w"), context.Request("h"), context.Request("c"))
                        ElseIf context.Request("c") = "2" Then
                            GeraIMGCROP(context, arquivo, context.Request("w"), context.Request("h"))
                        Else
                            GeraIMG(context, arquivo, context.Request("w"), context.Request("h"))
                        End If
                    Catch

                    End Try
                End If
            Else
                ' No resize requested: the found file, which may be a same-named substitute, goes
                ' out with a content type from its own extension.
                context.Response.Clear()
                context.Response.ContentType = GetContentType(arquivo)
                context.Response.WriteFile(arquivo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Letterbox mode. The image is scaled to fit inside W by H keeping its ratio and centred on a
    ''' canvas of exactly W by H filled with the background. It is then sent and cached in the
    ''' folder WxH plus VARIANTE. W and H arrive as request strings converted implicitly, and
    ''' Tamanho has already limited them to 1 to 4000.
    ''' </summary>
    Sub GeraIMG(ByVal context As HttpContext, ByVal arquivo As String, ByVal W As Integer, ByVal H As Integer)
        ' Image.FromFile keeps the source file open until the bitmap is disposed at the end of
        ' this method.
        Dim bitmapOriginal As Bitmap = System.Drawing.Image.FromFile(arquivo)

        Dim w_dest As Integer = W
        ' Height at full width W, keeping the ratio. For example, 800x600 into 200x200 gives 600 /
        ' (800 / 200) = 150.
        Dim h_dest As Integer = CInt(bitmapOriginal.Height / (bitmapOriginal.Width / w_dest))
        ' Too tall at full width, so the height is pinned to H and the width is derived from it
        ' instead. For example, 600x800 into 200x200 first gives about 267, then height 200 and
        ' width 600 / 4 = 150. Either way the result fits inside W by H.
        If h_dest > H Then
            h_dest = H
            w_dest = CInt(bitmapOriginal.Width / (bitmapOriginal.Height / h_dest))
        End If
        Dim newSize As New Size(w_dest, h_dest)

        ' The canvas is always the full requested size, so the margins around the scaled image
        ' show the background colour.
        Dim canvas As New Bitmap(W, H, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim graphic As Graphics = Graphics.FromImage(canvas)
        ' Grey output swaps bitmapOriginal for a grey copy, and ImagemTonsDeCinza disposes the
        ' colour one. The background here is white whatever cor says.
        If context.Request("bw") = "1" Then
            bitmapOriginal = ImagemTonsDeCinza(bitmapOriginal)
            graphic.Clear(Color.White)
        ElseIf Trim(COR) = "" Then
            graphic.Clear(Color.White)
        Else
            ' padrao takes the colour of the source's top-left pixel, including its alpha, so the
            ' margins match the image's corner.
            If COR.ToLower = "padrao" Then
                graphic.Clear(Color.FromArgb(bitmapOriginal.GetPixel(0, 0).ToArgb))
            Else
                ' Any other cor is parsed as an HTML colour after a # is put in front, for example
                ' ff0000 for red. A value it cannot parse throws and ends generation in
                ' ProcessRequest's catch.
                graphic.Clear(ColorTranslator.FromHtml("#" & COR))
            End If
        End If

        ' High-quality compositing, smoothing, bicubic interpolation and pixel offset are set
        ' before drawing, and they only affect DrawImage calls made after them.
        graphic.CompositingQuality = CompositingQuality.HighQuality
        graphic.SmoothingMode = SmoothingMode.HighQuality
        graphic.InterpolationMode = InterpolationMode.HighQualityBicubic
        graphic.PixelOffsetMode = PixelOffsetMode.HighQuality
        ' Centring: 800x600 into 200x200 is drawn at 200x150, so X = 0 and Y = (200 - 150) / 2 =
        ' 25. The division is floating point and is converted to Integer on assignment, with
        ' halves rounding to even, so 24.5 becomes 24.
        Dim retbarra As New Rectangle(0, 0, newSize.Width, newSize.Height)
        retbarra.X = (W - w_dest) / 2
        retbarra.Y = (H - h_dest) / 2


        graphic.DrawImage(bitmapOriginal, retbarra)
        retbarra = Nothing
        ' The Graphics is released before the canvas is encoded. The canvas and the source stay
        ' alive until both saves are done.
        graphic.Dispose()

        ' Content type and encoder follow the extension of the requested path, not of the file
        ' actually read. Extensions other than jpg, jpeg, gif, png and bmp are encoded as JPEG.
        context.Response.ContentType = GetContentType(context.Request.PhysicalPath)
        Dim ext As String = Path.GetExtension(context.Request.PhysicalPath).ToLower
        Dim formato As System.Drawing.Imaging.ImageFormat
        If ext = ".jpg" Or ext = ".jpeg" Then
            formato = System.Drawing.Imaging.ImageFormat.Jpeg
        ElseIf ext = ".gif" Then
            formato = System.Drawing.Imaging.ImageFormat.Gif
        ElseIf ext = ".png" Then
            formato = System.Drawing.Imaging.ImageFormat.Png
        ElseIf ext = ".bmp" Then
            formato = System.Drawing.Imaging.ImageFormat.Bmp
        Else
            formato = System.Drawing.Imaging.ImageFormat.Jpeg
        End If

        ' The response is written first. The cached copy is saved afterwards, and only if no copy
        ' exists yet, so an existing cached file is never overwritten here.
        canvas.Save(context.Response.OutputStream, formato)
        ' Folder WxH plus VARIANTE, the same name ProcessRequest checks when c is absent or is not
        ' 0, 1 or 2.
        If Not Directory.Exists(Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & VARIANTE) Then
            Directory.CreateDirectory(Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & VARIANTE)
        End If
        Dim DIRARQUIVO As String = Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & VARIANTE & "\"
        If Not File.Exists(DIRARQUIVO & Path.GetFileName(arquivo)) Then
            ' GDI+ takes the path as is (MONO_IOMAP does not map it): backslashes to the host's separator.
            canvas.Save((DIRARQUIVO & Path.GetFileName(arquivo)).Replace("\"c, Path.DirectorySeparatorChar), formato)
        End If
        formato = Nothing
        ' Disposing the source releases the file that FromFile opened.
        bitmapOriginal.Dispose()
        canvas.Dispose()
    End Sub

    ''' <summary>
    ''' Shrink-only mode for c=0 and c=1. An image larger than W by H in either dimension is scaled
    ''' to fit inside it keeping its ratio, and a smaller one keeps its own size. The canvas is
    ''' exactly the resulting size, so there are no margins. crop only names the cache folder, so
    ''' both values produce the same image.
    ''' </summary>
    Sub GeraIMG(ByVal context As HttpContext, ByVal arquivo As String, ByVal W As Integer, ByVal H As Integer, ByVal crop As Integer)
        Dim bitmapOriginal As Bitmap = System.Drawing.Image.FromFile(arquivo)

        Dim w_org As Integer = bitmapOriginal.Width
        Dim h_org As Integer = bitmapOriginal.Height

        Dim w_dest As Integer
        Dim h_dest As Integer
        ' Example: 100x80 into 200x200 stays 100x80, while 800x600 into 200x200 becomes 200x150 by
        ' the same fit as the letterbox overload.
        If w_org > W Or h_org > H Then
            w_dest = W
            h_dest = CInt(bitmapOriginal.Height / (bitmapOriginal.Width / w_dest))
            If h_dest > H Then
                h_dest = H
                w_dest = CInt(bitmapOriginal.Width / (bitmapOriginal.Height / h_dest))
            End If
        Else
            w_dest = w_org
            h_dest = h_org
        End If
        Dim newSize As New Size(w_dest, h_dest)

        ' Sized to the result itself and built with no alpha channel.
        Dim canvas As New Bitmap(newSize.Width, newSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
        Dim graphic As Graphics = Graphics.FromImage(canvas)
        ' In grey mode the canvas is not cleared. ImagemTonsDeCinza makes every pixel opaque, and
        ' the grey copy is drawn over the whole canvas.
        If context.Request("bw") = "1" Then
            bitmapOriginal = ImagemTonsDeCinza(bitmapOriginal)
        ElseIf Trim(COR) = "" Then
            graphic.Clear(Color.White)
        Else
            If COR.ToLower = "padrao" Then
                ' padrao here samples pixel (1, 1), not the corner, so the source needs at least 2
                ' pixels in each dimension for GetPixel to succeed.
                graphic.Clear(Color.FromArgb(bitmapOriginal.GetPixel(1, 1).ToArgb))
            Else
                graphic.Clear(ColorTranslator.FromHtml("#" & COR))
            End If
        End If

        graphic.CompositingQuality = CompositingQuality.HighQuality
        graphic.SmoothingMode = SmoothingMode.HighQuality
        graphic.InterpolationMode = InterpolationMode.HighQualityBicubic
        graphic.PixelOffsetMode = PixelOffsetMode.HighQuality
        ' The destination is the whole canvas at the origin, so the entire source is scaled into
        ' it.
        Dim retbarra As New Rectangle(0, 0, newSize.Width, newSize.Height)

        graphic.DrawImage(bitmapOriginal, retbarra)
        retbarra = Nothing
        graphic.Dispose()

        context.Response.ContentType = GetContentType(context.Request.PhysicalPath)
        Dim ext As String = Path.GetExtension(context.Request.PhysicalPath).ToLower
        Dim formato As System.Drawing.Imaging.ImageFormat
        If ext = ".jpg" Or ext = ".jpeg" Then
            formato = System.Drawing.Imaging.ImageFormat.Jpeg
        ElseIf ext = ".gif" Then
            formato = System.Drawing.Imaging.ImageFormat.Gif
        ElseIf ext = ".png" Then
            formato = System.Drawing.Imaging.ImageFormat.Png
        ElseIf ext = ".bmp" Then
            formato = System.Drawing.Imaging.ImageFormat.Bmp
        Else
            formato = System.Drawing.Imaging.ImageFormat.Jpeg
        End If

        canvas.Save(context.Response.OutputStream, formato)
        ' Folder WxH_0 or WxH_1 plus VARIANTE, matching the SUFIX ProcessRequest builds for c=0
        ' and c=1.
        If Not Directory.Exists(Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & "_" & crop & VARIANTE) Then
            Directory.CreateDirectory(Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & "_" & crop & VARIANTE)
        End If
        Dim DIRARQUIVO As String = Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & "_" & crop & VARIANTE & "\"
        If Not File.Exists(DIRARQUIVO & Path.GetFileName(arquivo)) Then
            ' GDI+ takes the path as is (MONO_IOMAP does not map it): backslashes to the host's separator.
            canvas.Save((DIRARQUIVO & Path.GetFileName(arquivo)).Replace("\"c, Path.DirectorySeparatorChar), formato)
        End If
        formato = Nothing
        bitmapOriginal.Dispose()
        canvas.Dispose()
    End Sub

    ''' <summary>
    ''' Cover-and-crop mode for c=2. The canvas is exactly W by H, and a larger source is scaled so
    ''' it covers both dimensions. It is anchored at the top-left, so the excess on the right or
    ''' bottom is cut off. Output is cached under WxH_2 plus VARIANTE.
    ''' </summary>
    Sub GeraIMGCROP(ByVal context As HttpContext, ByVal arquivo As String, ByVal W As Integer, ByVal H As Integer)
        Dim bitmapOriginal As Bitmap = System.Drawing.Image.FromFile(arquivo)

        Dim w_org As Integer = bitmapOriginal.Width
        Dim h_org As Integer = bitmapOriginal.Height

        Dim w_dest As Integer
        Dim h_dest As Integer
        ' Example: 800x600 into 200x200 first gives 200x150, which is too short. The height
        ' becomes 200 and the width 800 / (600 / 200), about 267, so 67 columns past the right
        ' edge fall outside the canvas.
        If w_org > W Or h_org > H Then
            w_dest = W
            h_dest = CInt(bitmapOriginal.Height / (bitmapOriginal.Width / w_dest))
            If h_dest < H Then
                h_dest = H
                w_dest = CInt(bitmapOriginal.Width / (bitmapOriginal.Height / h_dest))
            End If
        Else
            ' A source that fits within W by H in both dimensions is stretched to exactly W by H
            ' without keeping its ratio. For example, 100x50 into 200x200 becomes 200x200.
            w_dest = W
            h_dest = H
        End If
        Dim newSize As New Size(w_dest, h_dest)

        ' In both branches the scaled size is at least W by H, so the drawn image covers the whole
        ' canvas. The background shows only through transparent source pixels.
        Dim canvas As New Bitmap(W, H, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim graphic As Graphics = Graphics.FromImage(canvas)
        If context.Request("bw") = "1" Then
            bitmapOriginal = ImagemTonsDeCinza(bitmapOriginal)
        ElseIf Trim(COR) = "" Then
            graphic.Clear(Color.White)
        Else
            If COR.ToLower = "padrao" Then
                graphic.Clear(Color.FromArgb(bitmapOriginal.GetPixel(1, 1).ToArgb))
            Else
                graphic.Clear(ColorTranslator.FromHtml("#" & COR))
            End If
        End If

        graphic.CompositingQuality = CompositingQuality.HighQuality
        graphic.SmoothingMode = SmoothingMode.HighQuality
        graphic.InterpolationMode = InterpolationMode.HighQualityBicubic
        graphic.PixelOffsetMode = PixelOffsetMode.HighQuality
        Dim retbarra As New Rectangle(0, 0, newSize.Width, newSize.Height)

        ' The source rectangle skips a 1-pixel border on every side, so the outer rows and columns
        ' of the source never appear. The remaining (width - 2) by (height - 2) pixels are scaled
        ' into the destination.
        graphic.DrawImage(bitmapOriginal, retbarra, 1, 1, bitmapOriginal.Width - 2, bitmapOriginal.Height - 2, GraphicsUnit.Pixel)

        retbarra = Nothing
        graphic.Dispose()

        context.Response.ContentType = GetContentType(context.Request.PhysicalPath)
        Dim ext As String = Path.GetExtension(context.Request.PhysicalPath).ToLower
        Dim formato As System.Drawing.Imaging.ImageFormat
        If ext = ".jpg" Or ext = ".jpeg" Then
            formato = System.Drawing.Imaging.ImageFormat.Jpeg
        ElseIf ext = ".gif" Then
            formato = System.Drawing.Imaging.ImageFormat.Gif
        ElseIf ext = ".png" Then
            formato = System.Drawing.Imaging.ImageFormat.Png
        ElseIf ext = ".bmp" Then
            formato = System.Drawing.Imaging.ImageFormat.Bmp
        Else
            formato = System.Drawing.Imaging.ImageFormat.Jpeg
        End If

        canvas.Save(context.Response.OutputStream, formato)
        ' The suffix _2 is fixed here and has to match the SUFIX ProcessRequest builds for c=2.
        If Not Directory.Exists(Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & "_2" & VARIANTE) Then
            Directory.CreateDirectory(Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & "_2" & VARIANTE)
        End If
        Dim DIRARQUIVO As String = Path.GetDirectoryName(arquivo) & "\" & W & "x" & H & "_2" & VARIANTE & "\"
        If Not File.Exists(DIRARQUIVO & Path.GetFileName(arquivo)) Then
            ' GDI+ takes the path as is (MONO_IOMAP does not map it): backslashes to the host's separator.
            canvas.Save((DIRARQUIVO & Path.GetFileName(arquivo)).Replace("\"c, Path.DirectorySeparatorChar), formato)
        End If

        formato = Nothing
        bitmapOriginal.Dispose()
        canvas.Dispose()
    End Sub

    ''' <summary>
    ''' True for a whole number of pixels from 1 to 4000, written with no sign, point or leading zero.
    ''' </summary>
    Private Shared Function Tamanho(valor As String) As Boolean
        ' The checks run left to right and stop at the first failure, so CInt only ever sees 1 to
        ' 4 digits and cannot overflow. For example, 4000 passes, 4001 fails the last test, 0400
        ' fails the first and 12345 fails the length test.
        Return valor Like "[1-9]*" AndAlso Not valor Like "*[!0-9]*" AndAlso valor.Length <= 4 AndAlso CInt(valor) <= 4000
    End Function

    ''' <summary>
    ''' Returns a grey copy of im and disposes im itself. Callers must replace their reference with
    ''' the result, as the three generators do.
    ''' </summary>
    Private Function ImagemTonsDeCinza(im As Image) As Image
        Dim bm As Bitmap = New Bitmap(im)
        im.Dispose()
        ' Reads each pixel three times and writes it once through GetPixel and SetPixel. The cost
        ' follows the source's own dimensions, not the requested output size.
        For i As Int32 = 0 To bm.Size.Height - 1
            For j As Int32 = 0 To bm.Size.Width - 1
                Dim r As Int32 = bm.GetPixel(j, i).R
                Dim g As Int32 = bm.GetPixel(j, i).G
                Dim b As Int32 = bm.GetPixel(j, i).B
                ' Each weighted channel is truncated before summing. The weights add up to 0.96,
                ' so white (255, 255, 255) becomes 76 + 153 + 15 = 244, and every result stays
                ' between 0 and 244.
                Dim result As Int32 = CInt(Int(0.3 * r) + Int(0.6 * g) + Int(0.06 * b))
                ' FromArgb with three values gives a fully opaque colour, so any transparency in
                ' the source is lost.
                bm.SetPixel(j, i, Color.FromArgb(result, result, result))
            Next
        Next
        ImagemTonsDeCinza = bm
    End Function

    Private Sub Contador(ByVal foto As String)
        Try
            Dim DIR As String = Path.GetDirectoryName(foto)
            Dim NOMEFOTO As String = Path.GetFileNameWithoutExtension(foto)
            If Directory.Exists(DIR) Then
                Dim xDoc As XDocument
                If File.Exists(DIR & "\contador.xml") Then
                    xDoc = XDocument.Load(DIR & "\contador.xml")

                    Dim Contagem = From ELEMENTO As XElement In xDoc.Root.Elements("foto")
                                Where ELEMENTO.Attribute("ID").Value = NOMEFOTO
                                Select ELEMENTO
                    If Contagem IsNot Nothing AndAlso Contagem.Count > 0 Then
                        Contagem.First.Attribute("Contador").Value = CDbl(Contagem.First.Attribute("Contador").Value) + 1
                    Else
                        xDoc.Element("contador").Add(New XElement("foto",
                                                         New XAttribute("ID", NOMEFOTO),
                                                         New XAttribute("Contador", 0)))
                    End If
                Else
                    xDoc = New XDocument()
                    xDoc.Add(New XElement("contador"))
                    xDoc.Element("contador").Add(New XElement("foto",
                                                     New XAttribute("ID", NOMEFOTO),
                                                     New XAttribute("Contador", 0)))
                End If
                xDoc.Save(DIR & "\contador.xml")
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' ProcessRequest and the generators all get MIME types through this one call. An unknown or
    ''' missing extension gives an empty string, which fails the image/ test in the fallback search.
    ''' </summary>
    Public Function GetContentType(ByRef FileName As String) As String
        GetContentType = MimeTypes.GetMimeType(FileName)
    End Function

    ''' <summary>
    ''' Lookup table from extension to MIME type, filled once when the class is first used and only
    ''' read after that.
    ''' </summary>
    Public Class MimeTypes
        ''' <summary>
        ''' Shared by every handler instance and every request.
        ''' </summary>
        Private Shared D As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ''' <summary>
        ''' Keys are lowercase extensions without the dot. Dictionary.Add throws on a repeated key,
        ''' so adding an extension already present would make this shared constructor fail and every
        ''' later lookup throw.
        ''' </summary>
        Shared Sub New()
            'list is sourced by
            'http://www.webmaster-toolkit.com/mime-types.shtml
            D.Add("3dm", "x-world/x-3dmf")
            D.Add("3dmf", "x-world/x-3dmf")
            D.Add("a", "application/octet-stream")
            D.Add("aab", "application/x-authorware-bin")
            D.Add("aam", "application/x-authorware-map")
            D.Add("aas", "application/x-authorware-seg")
            D.Add("abc", "text/vnd.abc")
            D.Add("acgi", "text/html")
            D.Add("afl", "video/animaflex")
            D.Add("ai", "application/postscript")
            D.Add("aif", "audio/aiff")
            D.Add("aifc", "audio/aiff")
            D.Add("aiff", "audio/aiff")
            D.Add("aim", "application/x-aim")
            D.Add("aip", "text/x-audiosoft-intra")
            D.Add("ani", "application/x-navi-animation")
            D.Add("aos", "application/x-nokia-9000-communicator-add-on-software")
            D.Add("aps", "application/mime")
            D.Add("arc", "application/octet-stream")
            D.Add("arj", "application/arj")
            D.Add("art", "image/x-jg")
            D.Add("asf", "video/x-ms-asf")
            D.Add("asm", "text/x-asm")
            D.Add("asp", "text/asp")
            D.Add("asx", "application/x-mplayer2")
            D.Add("au", "audio/basic")
            D.Add("avi", "video/avi")
            D.Add("avs", "video/avs-video")
            D.Add("bcpio", "application/x-bcpio")
            D.Add("bin", "application/octet-stream")
            D.Add("bm", "image/bmp")
            D.Add("bmp", "image/bmp")
            D.Add("boo", "application/book")
            D.Add("book", "application/book")
            D.Add("boz", "application/x-bzip2")
            D.Add("bsh", "application/x-bsh")
            D.Add("bz", "application/x-bzip")
            D.Add("bz2", "application/x-bzip2")
            D.Add("c", "text/plain")
            D.Add("c++", "text/plain")
            D.Add("cat", "application/vnd.ms-pki.seccat")
            D.Add("cc", "text/plain")
            D.Add("ccad", "application/clariscad")
            D.Add("cco", "application/x-cocoa")
            D.Add("cdf", "application/cdf")
            D.Add("cer", "application/pkix-cert")
            D.Add("cha", "application/x-chat")
            D.Add("chat", "application/x-chat")
            D.Add("class", "application/java")
            D.Add("com", "application/octet-stream")
            D.Add("conf", "text/plain")
            D.Add("cpio", "application/x-cpio")
            D.Add("cpp", "text/x-c")
            D.Add("cpt", "application/x-cpt")
            D.Add("crl", "application/pkcs-crl")
            D.Add("css", "text/css")
            D.Add("def", "text/plain")
            D.Add("der", "application/x-x509-ca-cert")
            D.Add("dif", "video/x-dv")
            D.Add("dir", "application/x-director")
            D.Add("dl", "video/dl")
            D.Add("doc", "application/msword")
            D.Add("dot", "application/msword")
            D.Add("dp", "application/commonground")
            D.Add("drw", "application/drafting")
            D.Add("dump", "application/octet-stream")
            D.Add("dv", "video/x-dv")
            D.Add("dvi", "application/x-dvi")
            D.Add("dwf", "drawing/x-dwf (old)")
            D.Add("dwg", "application/acad")
            D.Add("dxf", "application/dxf")
            D.Add("eps", "application/postscript")
            D.Add("es", "application/x-esrehber")
            D.Add("etx", "text/x-setext")
            D.Add("evy", "application/envoy")
            D.Add("exe", "application/octet-stream")
            D.Add("f", "text/plain")
            D.Add("f90", "text/x-fortran")
            D.Add("fdf", "application/vnd.fdf")
            D.Add("fif", "image/fif")
            D.Add("fli", "video/fli")
            D.Add("for", "text/x-fortran")
            D.Add("fpx", "image/vnd.fpx")
            D.Add("g", "text/plain")
            D.Add("g3", "image/g3fax")
            D.Add("gif", "image/gif")
            D.Add("gl", "video/gl")
            D.Add("gsd", "audio/x-gsm")
            D.Add("gtar", "application/x-gtar")
            D.Add("gz", "application/x-compressed")
            D.Add("h", "text/plain")
            D.Add("help", "application/x-helpfile")
            D.Add("hgl", "application/vnd.hp-hpgl")
            D.Add("hh", "text/plain")
            D.Add("hlp", "application/x-winhelp")
            D.Add("htc", "text/x-component")
            D.Add("htm", "text/html")
            D.Add("html", "text/html")
            D.Add("htmls", "text/html")
            D.Add("htt", "text/webviewhtml")
            D.Add("htx", "text/html")
            D.Add("ice", "x-conference/x-cooltalk")
            D.Add("ico", "image/x-icon")
            D.Add("idc", "text/plain")
            D.Add("ief", "image/ief")
            D.Add("iefs", "image/ief")
            D.Add("iges", "application/iges")
            D.Add("igs", "application/iges")
            D.Add("ima", "application/x-ima")
            D.Add("imap", "application/x-httpd-imap")
            D.Add("inf", "application/inf")
            D.Add("ins", "application/x-internett-signup")
            D.Add("ip", "application/x-ip2")
            D.Add("isu", "video/x-isvideo")
            D.Add("it", "audio/it")
            D.Add("iv", "application/x-inventor")
            D.Add("ivr", "i-world/i-vrml")
            D.Add("ivy", "application/x-livescreen")
            D.Add("jam", "audio/x-jam")
            D.Add("jav", "text/plain")
            D.Add("java", "text/plain")
            D.Add("jcm", "application/x-java-commerce")
            D.Add("jfif", "image/jpeg")
            D.Add("jfif-tbnl", "image/jpeg")
            D.Add("jpe", "image/jpeg")
            D.Add("jpeg", "image/jpeg")
            D.Add("jpg", "image/jpeg")
            D.Add("jps", "image/x-jps")
            D.Add("js", "application/x-javascript")
            D.Add("jut", "image/jutvision")
            D.Add("kar", "audio/midi")
            D.Add("ksh", "application/x-ksh")
            D.Add("la", "audio/nspaudio")
            D.Add("lam", "audio/x-liveaudio")
            D.Add("latex", "application/x-latex")
            D.Add("lha", "application/lha")
            D.Add("lhx", "application/octet-stream")
            D.Add("list", "text/plain")
            D.Add("lma", "audio/nspaudio")
            D.Add("log", "text/plain")
            D.Add("lsp", "application/x-lisp")
            D.Add("lst", "text/plain")
            D.Add("lsx", "text/x-la-asf")
            D.Add("ltx", "application/x-latex")
            D.Add("lzh", "application/octet-stream")
            D.Add("lzx", "application/lzx")
            D.Add("m", "text/plain")
            D.Add("m1v", "video/mpeg")
            D.Add("m2a", "audio/mpeg")
            D.Add("m2v", "video/mpeg")
            D.Add("m3u", "audio/x-mpequrl")
            D.Add("man", "application/x-troff-man")
            D.Add("map", "application/x-navimap")
            D.Add("mar", "text/plain")
            D.Add("mbd", "application/mbedlet")
            D.Add("mc$", "application/x-magic-cap-package-1.0")
            D.Add("mcd", "application/mcad")
            D.Add("mcf", "image/vasa")
            D.Add("mcp", "application/netmc")
            D.Add("me", "application/x-troff-me")
            D.Add("mht", "message/rfc822")
            D.Add("mhtml", "message/rfc822")
            D.Add("mid", "audio/midi")
            D.Add("midi", "audio/midi")
            D.Add("mif", "application/x-frame")
            D.Add("mime", "message/rfc822")
            D.Add("mjf", "audio/x-vnd.audioexplosion.mjuicemediafile")
            D.Add("mjpg", "video/x-motion-jpeg")
            D.Add("mm", "application/base64")
            D.Add("mme", "application/base64")
            D.Add("mod", "audio/mod")
            D.Add("moov", "video/quicktime")
            D.Add("mov", "video/quicktime")
            D.Add("movie", "video/x-sgi-movie")
            D.Add("mp2", "audio/mpeg")
            D.Add("mp3", "audio/mpeg3")
            D.Add("mpa", "audio/mpeg")
            D.Add("mpc", "application/x-project")
            D.Add("mpe", "video/mpeg")
            D.Add("mpeg", "video/mpeg")
            D.Add("mpg", "video/mpeg")
            D.Add("mpga", "audio/mpeg")
            D.Add("mpp", "application/vnd.ms-project")
            D.Add("mpt", "application/x-project")
            D.Add("mpv", "application/x-project")
            D.Add("mpx", "application/x-project")
            D.Add("mrc", "application/marc")
            D.Add("ms", "application/x-troff-ms")
            D.Add("mv", "video/x-sgi-movie")
            D.Add("my", "audio/make")
            D.Add("mzz", "application/x-vnd.audioexplosion.mzz")
            D.Add("nap", "image/naplps")
            D.Add("naplps", "image/naplps")
            D.Add("nc", "application/x-netcdf")
            D.Add("ncm", "application/vnd.nokia.configuration-message")
            D.Add("nif", "image/x-niff")
            D.Add("niff", "image/x-niff")
            D.Add("nix", "application/x-mix-transfer")
            D.Add("nsc", "application/x-conference")
            D.Add("nvd", "application/x-navidoc")
            D.Add("o", "application/octet-stream")
            D.Add("oda", "application/oda")
            D.Add("omc", "application/x-omc")
            D.Add("omcd", "application/x-omcdatamaker")
            D.Add("omcr", "application/x-omcregerator")
            D.Add("p", "text/x-pascal")
            D.Add("p10", "application/pkcs10")
            D.Add("p12", "application/pkcs-12")
            D.Add("p7a", "application/x-pkcs7-signature")
            D.Add("p7c", "application/pkcs7-mime")
            D.Add("pas", "text/pascal")
            D.Add("pbm", "image/x-portable-bitmap")
            D.Add("pcl", "application/vnd.hp-pcl")
            D.Add("pct", "image/x-pict")
            D.Add("pcx", "image/x-pcx")
            D.Add("pdf", "application/pdf")
            D.Add("pfunk", "audio/make")
            D.Add("pgm", "image/x-portable-graymap")
            D.Add("pic", "image/pict")
            D.Add("pict", "image/pict")
            D.Add("pkg", "application/x-newton-compatible-pkg")
            D.Add("pko", "application/vnd.ms-pki.pko")
            D.Add("pl", "text/plain")
            D.Add("plx", "application/x-pixclscript")
            D.Add("pm", "image/x-xpixmap")
            D.Add("png", "image/png")
            D.Add("pnm", "application/x-portable-anymap")
            D.Add("pot", "application/mspowerpoint")
            D.Add("pov", "model/x-pov")
            D.Add("ppa", "application/vnd.ms-powerpoint")
            D.Add("ppm", "image/x-portable-pixmap")
            D.Add("pps", "application/mspowerpoint")
            D.Add("ppt", "application/mspowerpoint")
            D.Add("ppz", "application/mspowerpoint")
            D.Add("pre", "application/x-freelance")
            D.Add("prt", "application/pro_eng")
            D.Add("ps", "application/postscript")
            D.Add("psd", "application/octet-stream")
            D.Add("pvu", "paleovu/x-pv")
            D.Add("pwz", "application/vnd.ms-powerpoint")
            D.Add("py", "text/x-script.phyton")
            D.Add("pyc", "applicaiton/x-bytecode.python")
            D.Add("qcp", "audio/vnd.qcelp")
            D.Add("qd3", "x-world/x-3dmf")
            D.Add("qd3d", "x-world/x-3dmf")
            D.Add("qif", "image/x-quicktime")
            D.Add("qt", "video/quicktime")
            D.Add("qtc", "video/x-qtc")
            D.Add("qti", "image/x-quicktime")
            D.Add("qtif", "image/x-quicktime")
            D.Add("ra", "audio/x-pn-realaudio")
            D.Add("ram", "audio/x-pn-realaudio")
            D.Add("ras", "application/x-cmu-raster")
            D.Add("rast", "image/cmu-raster")
            D.Add("rexx", "text/x-script.rexx")
            D.Add("rf", "image/vnd.rn-realflash")
            D.Add("rgb", "image/x-rgb")
            D.Add("rm", "application/vnd.rn-realmedia")
            D.Add("rmi", "audio/mid")
            D.Add("rmm", "audio/x-pn-realaudio")
            D.Add("rmp", "audio/x-pn-realaudio")
            D.Add("rng", "application/ringing-tones")
            D.Add("rnx", "application/vnd.rn-realplayer")
            D.Add("roff", "application/x-troff")
            D.Add("rp", "image/vnd.rn-realpix")
            D.Add("rpm", "audio/x-pn-realaudio-plugin")
            D.Add("rt", "text/richtext")
            D.Add("rtf", "text/richtext")
            D.Add("rtx", "application/rtf")
            D.Add("rv", "video/vnd.rn-realvideo")
            D.Add("s", "text/x-asm")
            D.Add("s3m", "audio/s3m")
            D.Add("saveme", "application/octet-stream")
            D.Add("sbk", "application/x-tbook")
            D.Add("scm", "application/x-lotusscreencam")
            D.Add("sdml", "text/plain")
            D.Add("sdp", "application/sdp")
            D.Add("sdr", "application/sounder")
            D.Add("sea", "application/sea")
            D.Add("set", "application/set")
            D.Add("sgm", "text/sgml")
            D.Add("sgml", "text/sgml")
            D.Add("sh", "application/x-bsh")
            D.Add("shtml", "text/html")
            D.Add("sid", "audio/x-psid")
            D.Add("sit", "application/x-sit")
            D.Add("skd", "application/x-koan")
            D.Add("skm", "application/x-koan")
            D.Add("skp", "application/x-koan")
            D.Add("skt", "application/x-koan")
            D.Add("sl", "application/x-seelogo")
            D.Add("smi", "application/smil")
            D.Add("smil", "application/smil")
            D.Add("snd", "audio/basic")
            D.Add("sol", "application/solids")
            D.Add("spc", "application/x-pkcs7-certificates")
            D.Add("spl", "application/futuresplash")
            D.Add("spr", "application/x-sprite")
            D.Add("sprite", "application/x-sprite")
            D.Add("src", "application/x-wais-source")
            D.Add("ssi", "text/x-server-parsed-html")
            D.Add("ssm", "application/streamingmedia")
            D.Add("sst", "application/vnd.ms-pki.certstore")
            D.Add("step", "application/step")
            D.Add("stl", "application/sla")
            D.Add("stp", "application/step")
            D.Add("sv4cpio", "application/x-sv4cpio")
            D.Add("sv4crc", "application/x-sv4crc")
            D.Add("svf", "image/vnd.dwg")
            D.Add("svr", "application/x-world")
            D.Add("swf", "application/x-shockwave-flash")
            D.Add("t", "application/x-troff")
            D.Add("talk", "text/x-speech")
            D.Add("tar", "application/x-tar")
            D.Add("tbk", "application/toolbook")
            D.Add("tcl", "application/x-tcl")
            D.Add("tcsh", "text/x-script.tcsh")
            D.Add("tex", "application/x-tex")
            D.Add("texi", "application/x-texinfo")
            D.Add("texinfo", "application/x-texinfo")
            D.Add("text", "text/plain")
            D.Add("tgz", "application/x-compressed")
            D.Add("tif", "image/tiff")
            D.Add("tr", "application/x-troff")
            D.Add("tsi", "audio/tsp-audio")
            D.Add("tsp", "audio/tsplayer")
            D.Add("tsv", "text/tab-separated-values")
            D.Add("turbot", "image/florian")
            D.Add("txt", "text/plain")
            D.Add("uil", "text/x-uil")
            D.Add("uni", "text/uri-list")
            D.Add("unis", "text/uri-list")
            D.Add("unv", "application/i-deas")
            D.Add("uri", "text/uri-list")
            D.Add("uris", "text/uri-list")
            D.Add("ustar", "application/x-ustar")
            D.Add("uu", "application/octet-stream")
            D.Add("vcd", "application/x-cdlink")
            D.Add("vcs", "text/x-vcalendar")
            D.Add("vda", "application/vda")
            D.Add("vdo", "video/vdo")
            D.Add("vew", "application/groupwise")
            D.Add("viv", "video/vivo")
            D.Add("vivo", "video/vivo")
            D.Add("vmd", "application/vocaltec-media-desc")
            D.Add("vmf", "application/vocaltec-media-file")
            D.Add("voc", "audio/voc")
            D.Add("vos", "video/vosaic")
            D.Add("vox", "audio/voxware")
            D.Add("vqe", "audio/x-twinvq-plugin")
            D.Add("vqf", "audio/x-twinvq")
            D.Add("vql", "audio/x-twinvq-plugin")
            D.Add("vrml", "application/x-vrml")
            D.Add("vrt", "x-world/x-vrt")
            D.Add("vsd", "application/x-visio")
            D.Add("vst", "application/x-visio")
            D.Add("vsw", "application/x-visio")
            D.Add("w60", "application/wordperfect6.0")
            D.Add("w61", "application/wordperfect6.1")
            D.Add("w6w", "application/msword")
            D.Add("wav", "audio/wav")
            D.Add("wb1", "application/x-qpro")
            D.Add("wbmp", "image/vnd.wap.wbmp")
            D.Add("web", "application/vnd.xara")
            D.Add("wiz", "application/msword")
            D.Add("wk1", "application/x-123")
            D.Add("wmf", "windows/metafile")
            D.Add("wml", "text/vnd.wap.wml")
            D.Add("wmlc", "application/vnd.wap.wmlc")
            D.Add("wmls", "text/vnd.wap.wmlscript")
            D.Add("wmlsc", "application/vnd.wap.wmlscriptc")
            D.Add("word", "application/msword")
            D.Add("wp", "application/wordperfect")
            D.Add("wp5", "application/wordperfect")
            D.Add("wp6", "application/wordperfect")
            D.Add("wpd", "application/wordperfect")
            D.Add("wq1", "application/x-lotus")
            D.Add("wri", "application/mswrite")
            D.Add("wrl", "application/x-world")
            D.Add("wrz", "model/vrml")
            D.Add("wsc", "text/scriplet")
            D.Add("wsrc", "application/x-wais-source")
            D.Add("wtk", "application/x-wintalk")
            D.Add("xbm", "image/x-xbitmap")
            D.Add("xdr", "video/x-amt-demorun")
            D.Add("xgz", "xgl/drawing")
            D.Add("xif", "image/vnd.xiff")
            D.Add("xl", "application/excel")
            D.Add("xla", "application/excel")
            D.Add("xlb", "application/excel")
            D.Add("xlc", "application/excel")
            D.Add("xld", "application/excel")
            D.Add("xlk", "application/excel")
            D.Add("xll", "application/excel")
            D.Add("xlm", "application/excel")
            D.Add("xls", "application/excel")
            D.Add("xlt", "application/excel")
            D.Add("xlv", "application/excel")
            D.Add("xlw", "application/excel")
            D.Add("xm", "audio/xm")
            D.Add("xml", "text/xml")
            D.Add("xmz", "xgl/movie")
            D.Add("xpix", "application/x-vnd.ls-xpix")
            D.Add("xpm", "image/x-xpixmap")
            D.Add("x-png", "image/png")
            D.Add("xsr", "video/x-amt-showrun")
            D.Add("xwd", "image/x-xwd")
            D.Add("xyz", "chemical/x-pdb")
            D.Add("z", "application/x-compress")
            D.Add("zip", "application/x-compressed")
            D.Add("zoo", "application/octet-stream")
            D.Add("zsh", "text/x-script.zsh")
        End Sub

        Public Shared Function GetMimeType(ByVal arquivo As String) As String
            ' Lowercases the extension and strips the dot. For example, Foto.JPG gives jpg and
            ' then image/jpeg, and for a.tar.gz only the last extension, gz, is looked up.
            Dim ext As String = Path.GetExtension(arquivo).ToLower.Replace(".", "")
            If D.ContainsKey(ext) Then
                Return D.Item(ext)
            Else
                ' Unknown extensions and names without an extension return an empty string rather
                ' than a default type.
                Return ""
            End If
        End Function
    End Class

End Class

' Image file helpers that work in place. They check for a file by base name with any extension,
' shrink a picture to fit a box, and rotate it a quarter turn. Every change is written back over
' the same path.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class clsImagem
    ''' <summary>
    ''' Matches IMG.* under HostModule.CaminhoW plus caminho and stops at the first hit, so any
    ''' extension counts.
    ''' </summary>
    Public Function ExisteImagem(caminho As String, IMG As String) As Boolean
        Dim val As Boolean = False
        For Each f As String In Directory.GetFiles(HostModule.CaminhoW & caminho, IMG & ".*")
            val = True
            Exit For
        Next
        Return val
    End Function

    ''' <summary>
    ''' Fits the image inside W by H while keeping its proportions, and never enlarges it. Example:
    ''' 500x1000 into 200x200 first tries width 200, which gives height 400. That is too tall, so
    ''' the height becomes 200 and the width becomes 100. The result always goes to the same path as
    ''' JPEG on a white background.
    ''' </summary>
    Shared Sub REDIMENSIONA(arquivo As String, W As Integer, H As Integer)
        Dim origImg As Image = Image.FromFile(arquivo)
        Dim imgWidth As Integer = origImg.Width
        Dim imgHeight As Integer = origImg.Height
        Dim nw As Integer
        Dim nh As Integer

        If (imgWidth > W) Or (imgHeight > H) Then
            nw = W
            nh = (origImg.Height / (origImg.Width / nw))
            If (nh > H) Then
                nh = H
                nw = (origImg.Width / (origImg.Height / nh))
            End If
        Else
            nw = imgWidth
            nh = imgHeight
        End If

        Dim newSize As New Size(nw, nh)
        Dim newImg As Image = New Bitmap(newSize.Width, newSize.Height, PixelFormat.Format32bppArgb)
        Dim grphImg As Graphics = Graphics.FromImage(newImg)
        grphImg.Clear(Color.White)
        grphImg.SmoothingMode = SmoothingMode.AntiAlias
        Dim rectImg As New Rectangle(0, 0, newSize.Width, newSize.Height)

        grphImg.DrawImage(origImg, rectImg)
        grphImg.Dispose()
        ' The source must be disposed before saving: Image.FromFile keeps the file locked, and
        ' writing over it would fail.
        origImg.Dispose()

        newImg.Save(arquivo, ImageFormat.Jpeg)
        newImg.Dispose()
    End Sub

    Shared Sub GirarEsquerda(ByVal arquivo As String)
        ' Read from a copy in memory: Image.FromFile would keep the file locked, and saving over it would fail.
        Dim image As Bitmap = Bitmap.FromStream(New MemoryStream(File.ReadAllBytes(arquivo)))
        image.RotateFlip(RotateFlipType.Rotate270FlipNone)
        image.Save(arquivo)
        image.Dispose()
    End Sub
    ''' <summary>
    ''' Same in-memory read as GirarEsquerda, turned a quarter turn clockwise.
    ''' </summary>
    Shared Sub GirarDireita(ByVal arquivo As String)
        Dim image As Bitmap = Bitmap.FromStream(New MemoryStream(File.ReadAllBytes(arquivo)))
        image.RotateFlip(RotateFlipType.Rotate90FlipNone)
        image.Save(arquivo)
        image.Dispose()
    End Sub
End Class

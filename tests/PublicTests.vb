''' <summary>
''' The public blog and partners, from data put in through the driver.
''' </summary>
<Collection("Site")>
Public Class PublicTests
    ''' <summary>
    ''' The one fixture shared by every class in the "Site" collection, so the site is started once
    ''' for all of them.
    ''' </summary>
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub BlogShowsOnlyPublishedPostsNewestFirstAndFindsOneBySlugOrId()
        Dim TB = Site.Banco.GetCollection(Of DB.Blog)("tbBlog")
        ' Emptying the collection first means the counts and orders below depend only on the three
        ' posts inserted here.
        TB.RemoveAll()
        ' The draft comes first, its slug holding another post's whole slug.
        For Each P In {New DB.Blog With {.Id = 2, .Titulo = "Rascunho", .Slug = "rascunho-primeiro", .Status = False, .DataHora = "2026-02-01T10:30:00", .DHC = "2026-02-01T10:30:00"},
                       New DB.Blog With {.Id = 1, .Titulo = "Primeiro", .Slug = "primeiro", .Status = True, .DataHora = "2026-01-01T10:30:00", .DHC = "2026-01-01T10:30:00"},
                       New DB.Blog With {.Id = 3, .Titulo = "Terceiro", .Slug = "terceiro", .Status = True, .DataHora = "2026-03-01T10:30:00", .DHC = "2026-03-01T10:30:00"}}
            TB.Insert(P)
        Next
        Dim c = Site.Cliente()

        ' Only the two posts with Status True are counted; the draft is left out.
        Assert.Equal(2, SiteFixture.Pede(Of Integer)(c, "GET", "blog/svcBlog.svc/Textos"))
        ' Ordered by DataHora descending: post 3 (March), then post 1 (January). The draft's
        ' February date would place it between them if it were listed.
        Assert.Equal({3, 1}, SiteFixture.Pede(Of List(Of DB.Blog))(c, "GET", "blog/svcBlog.svc/Textos/0/10").Select(Function(P) P.Id))
        ' Either reading of 1/1, an offset of one or the second page of one, lands on post 1, the
        ' second of the ordered pair.
        Assert.Equal({1}, SiteFixture.Pede(Of List(Of DB.Blog))(c, "GET", "blog/svcBlog.svc/Textos/1/1").Select(Function(P) P.Id))
        ' The slug must match as a whole: the draft's slug starts with "primeiro" and was inserted
        ' first, yet post 1 is returned.
        Dim PorSlug = SiteFixture.Pede(Of DB.Blog)(c, "GET", "blog/svcBlog.svc/Texto/primeiro")
        Assert.Equal(1, PorSlug.Id)
        ' The stored text "2026-01-01T10:30:00" is returned as "01/01/2026 10:30" in the response.
        Assert.Equal("01/01/2026 10:30", PorSlug.DataHora)
        ' A numeric segment is looked up as an Id, here post 3.
        Assert.Equal("Terceiro", SiteFixture.Pede(Of DB.Blog)(c, "GET", "blog/svcBlog.svc/Texto/3").Titulo)
    End Sub

    <Fact>
    Public Sub PartnersShowsOnlyActiveOnesNewestFirst()
        Dim TB = Site.Banco.GetCollection(Of DB.Parceiro)("tbParceiros")
        TB.RemoveAll()
        For Each P In {New DB.Parceiro With {.Id = 1, .Titulo = "Antigo", .Status = True, .DHC = "2026-01-01T10:00:00"},
                       New DB.Parceiro With {.Id = 2, .Titulo = "Inativo", .Status = False, .DHC = "2026-02-01T10:00:00"},
                       New DB.Parceiro With {.Id = 3, .Titulo = "Novo", .Status = True, .DHC = "2026-03-01T10:00:00"}}
            TB.Insert(P)
        Next
        Dim c = Site.Cliente()

        ' Only the active partners, 1 and 3, are counted.
        Assert.Equal(2, SiteFixture.Pede(Of Integer)(c, "GET", "parceiros/svcParceiros.svc/Parceiros"))
        ' Ordered by DHC descending, and inactive partner 2 is skipped.
        Assert.Equal({3, 1}, SiteFixture.Pede(Of List(Of DB.Parceiro))(c, "GET", "parceiros/svcParceiros.svc/Parceiros/0/10").Select(Function(P) P.Id))
    End Sub
End Class

Public Class EditorTests

    <Fact>
    Public Sub PoljeSePomeraIMenjaVelicinuUMilimetrima()
        Dim povrsina As New EditorSurface() With {.Size = New Size(500, 350)}
        Dim polje As New PrintField() With {.Bounds = New Rectangle(100, 100, 120, 30)}
        povrsina.Controls.Add(polje)
        Using f As Form = Forma(povrsina)
            ' a click selects the field: it grows a 6 px handle margin around the same real bounds
            Klik(polje, 10, 10)
            Assert.True(polje.SelectedMode)
            Assert.Equal(New Rectangle(94, 94, 132, 42), polje.Bounds)
            Assert.Equal(New Point(100, 100), polje.RealLocation)

            ' dragging the selected field by (50, 40) moves it by as much
            Mis(polje, WM_LBUTTONDOWN, 20, 20, 1)
            Mis(polje, WM_MOUSEMOVE, 45, 40, 1)
            Mis(polje, WM_MOUSEMOVE, 70, 60, 1)
            Mis(polje, WM_LBUTTONUP, 70, 60)
            Assert.Equal(New Point(150, 140), polje.RealLocation)

            ' dragging the bottom-right handle by (30, 20) grows it and keeps its place
            Mis(polje, WM_MOUSEMOVE, 128, 38)
            Mis(polje, WM_LBUTTONDOWN, 128, 38, 1)
            Mis(polje, WM_MOUSEMOVE, 158, 58, 1)
            Mis(polje, WM_LBUTTONUP, 158, 58)
            Assert.Equal(New Size(150, 50), polje.RealSize)
            Assert.Equal(New Point(150, 140), polje.RealLocation)

            ' millimetres at the surface's 96 dpi
            Assert.Equal(39.688, polje.LeftInMilimeters, 3)
            Assert.Equal(37.042, polje.TopInMilimeters, 3)
            Assert.Equal(39.688, polje.WidthInMilimeters, 3)
            Assert.Equal(13.229, polje.HeightInMilimeters, 3)

            ' the top-left handle dragged past the opposite corner and let go there changes nothing
            Mis(polje, WM_MOUSEMOVE, 2, 2)
            Mis(polje, WM_LBUTTONDOWN, 2, 2, 1)
            Mis(polje, WM_MOUSEMOVE, 12, 12, 1)
            Mis(polje, WM_MOUSEMOVE, 250, 100, 1)
            Mis(polje, WM_LBUTTONUP, 250, 100)
            Assert.Equal(New Point(150, 140), polje.RealLocation)
            Assert.Equal(New Size(150, 50), polje.RealSize)
            ' Shift+arrow, the keyboard resize, reaches the field as an input key
            Assert.True(CBool(Pozovi(polje, "IsInputKey", Keys.Shift Or Keys.Right)))

            ' a drag that leaves the surface puts nothing down
            Mis(polje, WM_LBUTTONDOWN, 20, 20, 1)
            Mis(polje, WM_MOUSEMOVE, 900, 20, 1)
            Mis(polje, WM_LBUTTONUP, 900, 20)
            Assert.Equal(New Point(150, 140), polje.RealLocation)
        End Using
    End Sub

    <Fact>
    Public Sub PoravnanjeIIzjednacavanjePremaVodecemPolju()
        Dim povrsina As New EditorSurface() With {.Size = New Size(500, 350)}
        Dim polja() As PrintField = {New PrintField() With {.Bounds = New Rectangle(10, 10, 50, 20)},
                                     New PrintField() With {.Bounds = New Rectangle(100, 60, 80, 30)},
                                     New PrintField() With {.Bounds = New Rectangle(200, 150, 40, 25)}}
        povrsina.Controls.AddRange(polja)
        Dim granice = Function() polja.Select(Function(p) p.Bounds).ToArray()
        Using f As Form = Forma(povrsina)
            povrsina.SelectAll()
            ' without a lead field the commands do nothing
            Dim pre As Rectangle() = granice()
            povrsina.UravnajLevo()
            povrsina.IzjednaciVisinuSirinu()
            Assert.Equal(pre, granice())

            Dim vodece As PrintField = polja(1)
            vodece.SelectedInGroup = True
            Assert.Same(vodece, povrsina.SelectedFieldInGroup)
            povrsina.UravnajLevo()
            Assert.All(polja, Sub(p) Assert.Equal(vodece.Left, p.Left))
            povrsina.UravnajDesno()
            Assert.All(polja, Sub(p) Assert.Equal(vodece.Right, p.Right))
            povrsina.UravnajGore()
            Assert.All(polja, Sub(p) Assert.Equal(vodece.Top, p.Top))
            povrsina.UravnajDole()
            Assert.All(polja, Sub(p) Assert.Equal(vodece.Bottom, p.Bottom))
            povrsina.IzjednaciSirinu()
            Assert.All(polja, Sub(p) Assert.Equal(vodece.Width, p.Width))
            Assert.Equal(pre(0).Height, polja(0).Height)
            povrsina.IzjednaciVisinu()
            Assert.All(polja, Sub(p) Assert.Equal(vodece.Size, p.Size))
            polja(0).Size = New Size(10, 10)
            povrsina.IzjednaciVisinuSirinu()
            Assert.Equal(vodece.Size, polja(0).Size)
        End Using
    End Sub

End Class

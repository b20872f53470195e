Imports System.Globalization
Imports System.Threading

''' <summary>
''' Each test drives DataGridEx, its column styles or its edit boxes. It builds the control, shows
''' it on a form with Forma, and calls protected members or sends mouse and key messages through
''' Pozovi, as the framework would.
''' </summary>
Public Class GridTests

    <Fact>
    Public Sub RedSeAktiviraDvoklikomIBiraDesnimKlikom()
        Dim tabela As New DataTable("T")
        tabela.Columns.Add("A")
        tabela.Columns.Add("B")
        For i As Integer = 0 To 3
            tabela.Rows.Add("a" & i, "b" & i)
        Next
        ' No table style is added, so the grid shows the table through the columns it builds for A
        ' and B on its own.
        Dim grid As New DataGridEx() With {.Size = New Size(400, 200), .DataSource = tabela}
        Dim aktiviran As ItemActivatedEventArgs = Nothing
        Dim dvoklik As Integer
        ' The handler keeps the last arguments raised, so Nothing afterwards means ItemActivated
        ' did not fire.
        AddHandler grid.ItemActivated, Sub(s, e) aktiviran = e
        AddHandler grid.DoubleClick, Sub(s, e) dvoklik += 1
        Using f As Form = Forma(grid)
            ' Cell bounds come in grid client coordinates. OnDoubleClick is handed
            ' EventArgs.Empty, which carries no point, so the screen pointer is first moved 5 px
            ' inside row 2, column 1.
            Dim celija As Rectangle = grid.GetCellBounds(2, 1)
            Cursor.Position = grid.PointToScreen(New Point(celija.X + 5, celija.Y + 5))
            Pozovi(grid, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal(2, aktiviran.RowIndex)
            Assert.Equal(1, aktiviran.ColumnIndex)
            ' off the cells the ordinary DoubleClick runs instead
            aktiviran = Nothing
            ' (395, 195) lies inside the 400 x 200 grid, near its bottom-right corner, below the
            ' four rows.
            Cursor.Position = grid.PointToScreen(New Point(395, 195))
            Pozovi(grid, "OnDoubleClick", EventArgs.Empty)
            Assert.Null(aktiviran)
            ' The count is 1, so only this second call reached DoubleClick; the earlier call over
            ' a cell raised ItemActivated instead.
            Assert.Equal(1, dvoklik)

            ' a right click makes the row under the pointer current; off the rows it changes nothing
            Mis(grid, WM_RBUTTONDOWN, celija.X + 5, grid.GetCellBounds(3, 0).Y + 5, 2)
            ' The click kept column 1's x and took its y from row 3's bounds. The wParam of 2 is
            ' the right-button flag.
            Assert.Equal(3, grid.CurrentRowIndex)
            Mis(grid, WM_RBUTTONDOWN, 395, 195, 2)
            ' A right click off the rows leaves the current row at 3 rather than resetting it.
            Assert.Equal(3, grid.CurrentRowIndex)
        End Using
    End Sub

    <Fact>
    Public Sub IznosSeFormatiraINuleSeSkrivaju()
        Dim kultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The invariant culture makes "#,##0.00" group with a comma and use a point for decimals,
        ' as in "1,250.50". The Finally block restores the saved culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' V is drawn through Format; S holds the text V should come out as, drawn as it is
            Dim tabela As New DataTable("T")
            ' V is typed Object so one column can hold both numbers and empty strings.
            tabela.Columns.Add("V", GetType(Object))
            tabela.Columns.Add("S", GetType(String))
            ' Rows by index: 1 is a plain number, 2 is zero, 3 is 0.004 (under two decimals it
            ' rounds to 0.00), and 4 gives S the text "0" to compare with an unformatted zero.
            tabela.Rows.Add("", "")
            tabela.Rows.Add(1250.5, "1,250.50")
            tabela.Rows.Add(0, "")
            tabela.Rows.Add(0.004, "0.00")
            tabela.Rows.Add("", "0")
            Dim v As New DataGridNoControlColumn() With {.MappingName = "V", .Format = "#,##0.00", .SakriNule = True}
            Dim s As New DataGridNoControlColumn() With {.MappingName = "S"}
            ' PreferredRowHeight 0: under Mono FontHeight is -1 and the text band is the row less PreferredRowHeight + 1
            Dim stil As New DataGridTableStyle() With {.MappingName = "T", .PreferredRowHeight = 0}
            stil.GridColumnStyles.AddRange(New DataGridColumnStyle() {v, s})
            Dim grid As New DataGridEx()
            grid.TableStyles.Add(stil)
            grid.DataSource = tabela
            Using f As Form = Forma(grid)
                ' Paint reads the row value through this CurrencyManager, the same binding the
                ' grid shows.
                Dim izvor As CurrencyManager = CType(grid.BindingContext(tabela), CurrencyManager)
                ' The cell is painted into a 100 x 20 bitmap, and all 2000 pixels come back as
                ' ARGB values. Two results match only if every pixel matches.
                Dim slika = Function(kolona As DataGridColumnStyle, red As Integer) As Integer()
                                Using b As New Bitmap(100, 20), g As Graphics = Graphics.FromImage(b)
                                    ' These arguments select the Paint overload that also takes
                                    ' alignToRight, given here as False.
                                    Pozovi(kolona, "Paint", g, New Rectangle(0, 0, 100, 20), izvor, red, Brushes.White, Brushes.Black, False)
                                    Return (From x In Enumerable.Range(0, 100) From y In Enumerable.Range(0, 20) Select b.GetPixel(x, y).ToArgb()).ToArray()
                                End Using
                            End Function
                ' Row 2 of S holds "", so this is the picture of a blank cell.
                Dim prazno As Integer() = slika(s, 2)
                ' This proves the formatted number really draws text, so the equalities with
                ' prazno are not empty checks.
                Assert.NotEqual(prazno, slika(v, 1))
                Assert.Equal(slika(s, 1), slika(v, 1))
                ' zeros, also those that only format to zero, are left blank
                Assert.Equal(prazno, slika(v, 2))
                Assert.Equal(prazno, slika(v, 3))
                v.SakriNule = False
                ' With hiding off, 0.004 draws exactly as S's "0.00".
                Assert.Equal(slika(s, 3), slika(v, 3))
                ' without a Format the zero shows as it is
                v.Format = ""
                v.SakriNule = True
                ' Row 2's zero, without a Format, draws like row 4's S text "0", even though
                ' SakriNule is True.
                Assert.Equal(slika(s, 4), slika(v, 2))
            End Using
        Finally
            Thread.CurrentThread.CurrentCulture = kultura
        End Try
    End Sub

    <Fact>
    Public Sub ApostrofSeUpisujeUTekst()
        ' The edit box is tested alone on a form, with no grid around it.
        Dim box As New DataGridTextBoxEx() With {.Text = "ab"}
        Using f As Form = Forma(box)
            ' This puts the caret between "a" and "b" with nothing selected, so the character is
            ' inserted there.
            box.Select(1, 0)
            ' the apostrophe as Windows sends it: WM_CHAR 39 with the scan code of its key, 0x28
            Pozovi(box, "WndProc", Message.Create(box.Handle, WM_CHAR, New IntPtr(39), New IntPtr(&H280001)))
            Assert.Equal("a'b", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub KolonaDrziJedanRukovalacIzmene()
        Dim tabela As New DataTable("T")
        tabela.Columns.Add("A")
        For i As Integer = 0 To 3
            tabela.Rows.Add("a" & i)
        Next
        ' This column style's handlers are the ones counted on its TextBox.
        Dim kolona As New DataGridTextBoxExColumn() With {.MappingName = "A"}
        Dim stil As New DataGridTableStyle() With {.MappingName = "T"}
        stil.GridColumnStyles.Add(kolona)
        Dim grid As New DataGridEx() With {.Size = New Size(300, 200)}
        grid.TableStyles.Add(stil)
        grid.DataSource = tabela
        ' the column's handlers among the TextChanged handlers of its edit box
        Dim rukovaoci = Function() As Integer
                            ' The count reads the non-public Component.Events list, takes every
                            ' static Object field along the box's type chain as a candidate event
                            ' key, and counts delegates whose method is TekstBoxTextChanged.
                            Dim box As Control = kolona.TextBox
                            Dim lista = CType(GetType(System.ComponentModel.Component).GetProperty("Events", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(box), System.ComponentModel.EventHandlerList)
                            Dim kljucevi As New List(Of Object)
                            Dim t As Type = box.GetType()
                            While t IsNot Nothing
                                ' A field that is no event key finds Nothing in the list, and
                                ' OfType(Of [Delegate]) then drops it.
                                kljucevi.AddRange(t.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Where(Function(p) p.FieldType Is GetType(Object)).Select(Function(p) p.GetValue(Nothing)))
                                t = t.BaseType
                            End While
                            Return kljucevi.Select(Function(k) lista(k)).OfType(Of [Delegate]).SelectMany(Function(d) d.GetInvocationList()).Count(Function(d) d.Method.Name = "TekstBoxTextChanged")
                        End Function
        Using f As Form = Forma(grid)
            ' every move commits one cell and edits the next; the grid also edits again without a commit
            For red As Integer = 0 To 3
                grid.CurrentCell = New DataGridCell(red, 0)
            Next
            ' Edit is called for row 3 with readOnly False, no instant text and a visible cell,
            ' with no commit in between.
            Pozovi(kolona, "Edit", grid.BindingContext(tabela), 3, grid.GetCellBounds(3, 0), False, Nothing, True)
            Assert.Equal(1, rukovaoci())
        End Using
    End Sub

    ''' <summary>
    ''' This empty subclass shows that a type derived from NumericTextBoxCell is accepted, not only
    ''' that exact type.
    ''' </summary>
    Private Class PosebnaCelija
        Inherits NumericTextBoxCell
    End Class

    <Fact>
    Public Sub BrojcanaKolonaPrimaSamoBrojcaneCelije()
        Dim kolona As New DataGridViewNumericTextBoxColumn()
        kolona.CellTemplate = New PosebnaCelija()
        Assert.IsType(Of PosebnaCelija)(kolona.CellTemplate)
        ' A plain text cell is refused with InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Sub() kolona.CellTemplate = New DataGridViewTextBoxCell())
    End Sub

End Class

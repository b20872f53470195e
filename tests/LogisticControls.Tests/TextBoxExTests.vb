Imports System.Globalization
Imports System.Threading

Public Class TextBoxExTests

    <Fact>
    Public Sub SamoBrojeviSaDecimalama()
        Dim kultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Dim broj As New TextBoxEx() With {.NumberOnly = True, .BrojDecimala = 2}
            Dim ceo As New TextBoxEx() With {.NumberOnly = True, .Left = 150}
            Using f As Form = Forma(broj, ceo)
                broj.Focus()
                ' a point only after a digit and only once, a minus only once, no letters
                Kucaj(broj, ".-12a.3-4.")
                Assert.Equal("-12.34", broj.Text)
                broj.Text = "1234.5"
                ceo.Focus()
                Assert.Equal("1,234.50", broj.Text)
                ' without decimals the point is refused
                Kucaj(ceo, "7.5")
                Assert.Equal("75", ceo.Text)
            End Using

            ' under a comma culture the typed point becomes a comma
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Dim zarez As New TextBoxEx() With {.NumberOnly = True, .BrojDecimala = 2}
            Using f As Form = Forma(zarez)
                Kucaj(zarez, "3.5,")
                Assert.Equal("3,5", zarez.Text)
            End Using
        Finally
            Thread.CurrentThread.CurrentCulture = kultura
        End Try
    End Sub

    <Fact>
    Public Sub ZakljucavanjeIGreskaMenjajuBoje()
        Dim box As New TextBoxEx() With {.BackColor = Color.White, .BojaBlokirano = Color.Gray, .UseFocusColor = True, .FocusColor = Color.Yellow}
        Dim drugi As New TextBox() With {.Left = 150}
        Using f As Form = Forma(box, drugi)
            box.Blokirano = True
            Assert.Equal(Color.Gray, box.BackColor)
            Assert.True(box.ReadOnly)
            Assert.False(box.TabStop)
            ' a locked box keeps its lock colour on focus; unlocked while focused it takes the focus colour
            box.Focus()
            Assert.Equal(Color.Gray, box.BackColor)
            box.Blokirano = False
            Assert.Equal(Color.Yellow, box.BackColor)
            Assert.False(box.ReadOnly)
            ' locked while focused, the colour it had before focus comes back after unlocking
            box.Blokirano = True
            drugi.Focus()
            box.Blokirano = False
            Assert.Equal(Color.White, box.BackColor)
            ' totally locked stays read-only after unlocking
            box.TotalnoBlokirano = True
            box.Blokirano = True
            box.Blokirano = False
            Assert.True(box.ReadOnly)

            ' the error colour, set twice, still restores the colour from before
            box.ForeColor = Color.Black
            box.Greska = True
            box.Greska = True
            Assert.Equal(Color.Red, box.ForeColor)
            box.Greska = False
            Assert.Equal(Color.Black, box.ForeColor)
        End Using
    End Sub

    <Fact>
    Public Sub KeyPressStizeDoDomacina()
        Dim kutije() As TextBox = {New TextBoxEx() With {.NumberOnly = True}, New DataGridTextBoxEx() With {.NumberOnly = True, .Left = 150},
                                   New NumericTextBoxEditingControl() With {.Left = 300}}
        Dim pritisnute As New List(Of Object)
        For Each k As TextBox In kutije
            AddHandler k.KeyPress, Sub(s, e) pritisnute.Add(s)
        Next
        Using f As Form = Forma(kutije)
            ' a refused letter too reaches the host's handler
            For Each k As TextBox In kutije
                Kucaj(k, "a")
            Next
            Assert.Equal(kutije, pritisnute)
        End Using
    End Sub

    <Fact>
    Public Sub KopiranjeILepljenjeProlazeFilter()
        Dim kutije() As TextBox = {New NumericTextBoxEditingControl(), New TextBoxEx() With {.NumberOnly = True}, New DataGridTextBoxEx() With {.NumberOnly = True}}
        ' Ctrl+C, Ctrl+V and Ctrl+X arrive as the characters 3, 22 and 24
        For Each k As TextBox In kutije
            For Each znak As Integer In {3, 22, 24}
                Dim e As New KeyPressEventArgs(ChrW(znak))
                Pozovi(k, "OnKeyPress", e)
                Assert.False(e.Handled)
            Next
        Next
    End Sub

End Class

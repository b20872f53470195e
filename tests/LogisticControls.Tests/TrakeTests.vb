Imports System.Runtime.InteropServices

''' <summary>
''' Covers the toolbar, Outlook bar, status bar, splitters and panels, plus the example form. The
''' status-bar test sets keyboard locks on the X server through libX11, so it needs an X display.
''' </summary>
Public Class TrakeTests

    <Fact>
    Public Sub PreklopnoDugmeNaTraci()
        ' ButtonSize gives each ordinary and toggle button its 40 x 30 size.
        Dim traka As New ToolBarEx() With {.ButtonSize = New Size(40, 30)}
        Dim obicno As New ToolbarButtonEx() With {.Text = "N"}
        Dim separator As New ToolbarButtonEx() With {.Style = ButtonStyle.Separator}
        Dim preklopno As New ToolbarButtonEx() With {.Text = "Z", .Style = ButtonStyle.Toggle}
        traka.Buttons.Add(obicno)
        traka.Buttons.Add(separator)
        traka.Buttons.Add(preklopno)
        Dim ulaz, lebdenje, klikovi As Integer
        AddHandler preklopno.MouseEnter, Sub(s, e) ulaz += 1
        AddHandler preklopno.MouseHover, Sub(s, e) lebdenje += 1
        AddHandler preklopno.Click, Sub(s, e) klikovi += 1
        Using f As Form = Forma(traka)
            traka.Refresh()
            ' the buttons sit left to right at ButtonSize, a separator 4 wide
            Assert.Equal({0, 40, 44}, {obicno.Left, separator.Left, preklopno.Left})
            ' Worked through: the first button spans 0 to 40 and the separator 40 to 44, so the
            ' toggle starts at 44. The separator keeps the 30 px height.
            Assert.Equal(New Size(4, 30), separator.Size)

            ' Entering raises MouseEnter once; lebdenje stays 0, so entering alone does not raise
            ' MouseHover.
            Pozovi(preklopno, "OnMouseEnter", EventArgs.Empty)
            Assert.Equal(1, ulaz)
            Assert.Equal(0, lebdenje)
            ' The first click pushes the toggle and the second releases it, and each one raises
            ' Click, hence 2.
            Klik(preklopno, 5, 5)
            Assert.True(preklopno.Pushed)
            Klik(preklopno, 5, 5)
            Assert.False(preklopno.Pushed)
            Assert.Equal(2, klikovi)

            ' buttons added to a new collection given to Buttons go onto the toolbar too
            traka.Buttons = New ButtonCollection()
            ' The collection assigned to Buttons is tied to the toolbar, so Add makes traka the
            ' parent of the new button.
            Dim novo As New ToolbarButtonEx() With {.Text = "D"}
            traka.Buttons.Add(novo)
            Assert.Same(traka, novo.Parent)
        End Using
    End Sub

    <Fact>
    Public Sub OutlookBiraGrupuISkupljaDugmad()
        Dim bar As New OutlookBar() With {.Dock = DockStyle.Left, .Width = 200}
        Dim dugmad(2) As OutlookbarButton
        For i As Integer = 0 To 2
            dugmad(i) = New OutlookbarButton() With {.ButtonText = "G" & i}
            bar.Controls.Add(dugmad(i))
            ' Each group's items get a parent only through selection; the assertions below check
            ' which group's items sit on bar.
            dugmad(i).OutlookbarItems = New OutlookbarItems()
            dugmad(i).SmallImage = SystemIcons.Information.ToBitmap()
        Next
        Dim izabrani As New List(Of OutlookbarButton)
        ' Each ItemSelected appends its Item, so the list keeps both the order and the number of
        ' selections.
        AddHandler bar.ItemSelected, Sub(s, e) izabrani.Add(e.Item)
        Using f As Form = Forma(bar)
            Klik(dugmad(1), 5, 5)
            Assert.Equal({dugmad(1)}, izabrani)
            ' One click selects group 1 alone and raises exactly one event. Only its items end up
            ' parented on bar and visible.
            Assert.Equal({False, True, False}, dugmad.Select(Function(d) d.Selected))
            Assert.Equal({False, True, False}, dugmad.Select(Function(d) d.OutlookbarItems.Parent Is bar AndAlso d.OutlookbarItems.Visible))

            ' dragging the splitter down by more than a button moves the last button into the bottom strip
            Dim razdelnik As Control = bar.Controls.Cast(Of Control).Single(Function(c) c.Cursor Is Cursors.HSplit)
            ' The strip is the only button with AllowClick False, and Single asserts that it is
            ' unique.
            Dim strip As OutlookbarButton = bar.Controls.OfType(Of OutlookbarButton).Single(Function(d) Not d.AllowClick)
            ' Moving with the left-button flag at y 40 drags the splitter down 40 px. The strip
            ' then holds its own child plus the small button, at index 1.
            Mis(razdelnik, WM_MOUSEMOVE, 10, 40, 1)
            Assert.False(dugmad(2).Visible)
            Assert.Equal(2, strip.Controls.Count)
            ' its small button there selects it
            Klik(strip.Controls(1), 5, 5)
            ' The small button reports the same ItemSelected event a full button raises, and it
            ' shows that group's items.
            Assert.Same(dugmad(2), izabrani.Last())
            Assert.True(dugmad(2).OutlookbarItems.Visible)
            ' choosing another group repaints that small button, now no longer selected
            Dim malo As Control = strip.Controls(1)
            Dim osvezavanja As Integer
            ' Counting Invalidated shows that the small button repaints when the selection moves
            ' to group 0.
            AddHandler malo.Invalidated, Sub(s, e) osvezavanja += 1
            Klik(dugmad(0), 5, 5)
            Assert.NotEqual(0, osvezavanja)
            ' dragging up by more than a button brings it back
            Mis(razdelnik, WM_MOUSEMOVE, 10, -40, 1)
            ' The drag up by 40 px puts group 2 back and leaves the strip with its one original
            ' child.
            Assert.True(dugmad(2).Visible)
            Assert.Equal(1, strip.Controls.Count)
        End Using
    End Sub

    ' the example starts as a host would: one group of its Outlook bar selected
    <Fact>
    Public Sub PrimerPocinjeSaJednomIzabranomGrupom()
        ' The example form is built and shown the way a host starts it.
        Using f As New Logistic.Controls.Example.Primer()
            f.Show()
            Application.DoEvents()
            Dim bar As OutlookBar = f.Controls.OfType(Of OutlookBar)().Single()
            Dim izabrana = bar.Controls.OfType(Of OutlookbarButton)().Where(Function(d) d.Selected).Select(Function(d) d.ButtonText)
            ' Exactly one group, "Deklaracije", is selected at start.
            Assert.Equal({"Deklaracije"}, izabrana)
        End Using
    End Sub

    ''' <summary>
    ''' These libX11 entry points let the test set the X keyboard's lock state directly.
    ''' </summary>
    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ime As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XkbKeysymToModifiers(dpy As IntPtr, ks As UIntPtr) As UInteger
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XkbLockModifiers(dpy As IntPtr, uredjaj As UInteger, menja As UInteger, vrednosti As UInteger) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XSync(dpy As IntPtr, odbaci As Integer) As Integer
    End Function

    <Fact>
    Public Sub PoljaStatusnogRedaPokazujuTastere()
        ' The last panel has no TipPolja and must keep its "x".
        Dim polja() As StatusBarPanelEx = {New StatusBarPanelEx() With {.TipPolja = TipDugmeta.CAPSLOCK}, New StatusBarPanelEx() With {.TipPolja = TipDugmeta.NUMLOCK},
                                           New StatusBarPanelEx() With {.TipPolja = TipDugmeta.INSERT}, New StatusBarPanelEx() With {.Text = "x"}}
        Dim status As New StatusBarEx() With {.ShowPanels = True}
        status.Panels.AddRange(polja)
        ' the X keyboard's locks, as a user would set them
        Dim dpy As IntPtr = XOpenDisplay(IntPtr.Zero)
        ' caps and num hold the modifier masks the X keyboard maps these keysyms to. They are used
        ' only as masks below.
        Dim caps As UInteger = XkbKeysymToModifiers(dpy, New UIntPtr(&HFFE5UI))
        Dim num As UInteger = XkbKeysymToModifiers(dpy, New UIntPtr(&HFF7FUI))
        Using f As Form = Forma(status)
            Try
                ' Both masks are affected, but only caps is set, so caps lock goes on and num lock
                ' goes off.
                XkbLockModifiers(dpy, &H100UI, caps Or num, caps)
                ' XSync waits until the server has applied the change, so the idle handlers below
                ' read the new state.
                XSync(dpy, 0)
                ' The panels update their text when Application.Idle is raised.
                Application.RaiseIdle(EventArgs.Empty)
                ' OVR stays whichever lock is set, and the plain panel keeps "x".
                Assert.Equal({"CAP", "", "OVR", "x"}, polja.Select(Function(p) p.Text))
                XkbLockModifiers(dpy, &H100UI, caps Or num, num)
                XSync(dpy, 0)
                Application.RaiseIdle(EventArgs.Empty)
                Assert.Equal({"", "NUM", "OVR", "x"}, polja.Select(Function(p) p.Text))
            Finally
                ' Both locks are cleared even when an assertion fails, so the keyboard does not
                ' stay locked.
                XkbLockModifiers(dpy, &H100UI, caps Or num, 0)
                XSync(dpy, 0)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RazdvajaciIPaneliNalazeSvojeSlike()
        Dim levo As New SplitterEx() With {.Dock = DockStyle.Left}
        Dim dole As New SplitterEx() With {.Dock = DockStyle.Bottom}
        Dim paneli() As Panel = {New clsPanelJCI(), New clsPanelBIS()}
        Using f As Form = Forma(paneli(0), paneli(1), levo, dole)
            ' Once shown, each splitter's background image has the splitter's own size.
            Assert.Equal(levo.Size, levo.BackgroundImage.Size)
            Assert.Equal(dole.Size, dole.BackgroundImage.Size)
            For Each p As Panel In paneli
                Using b As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(b)
                    ' Only painting without an exception is checked; the bitmap is never
                    ' inspected.
                    Pozovi(p, "OnPaint", New PaintEventArgs(g, New Rectangle(0, 0, 100, 100)))
                End Using
            Next
        End Using
    End Sub

End Class

''' <summary>
''' Drives the real Main form as a user would: the file field, the two buttons and the dialogs
''' and message boxes they open, answered by a timer.
''' </summary>
Public Class MainTests
    Implements IDisposable

    ' Holes in 0.0001 inch. The third, X1000Y1500, sits in the lower left corner of the board's
    ' bounds, so the route starts there.
    Private Shared ReadOnly Board As String() = {"X3000Y1700", "X4000Y4000", "X1000Y1500", "X1200Y3700", "X3400Y4500"}

    ''' <summary>
    ''' Each test instance gets its own random temporary directory, so the drill files and job files
    ''' it writes never meet those of another test.
    ''' </summary>
    Private ReadOnly dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly form As Main

    Public Sub New()
        ' The invariant culture makes '.' the decimal separator, which the expected coordinate
        ' strings such as "2.000" depend on.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        IO.Directory.CreateDirectory(dir)
        form = New Main()
        ' Showing the form and pumping pending messages lets it finish loading before any
        ' assertion reads its controls.
        form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' The recursive delete also removes the job file that a test generates beside the drill
        ' file.
        IO.Directory.Delete(dir, True)
    End Sub

    ''' <summary>Runs action while a timer presses OK (or Cancel) in every dialog it opens.</summary>
    Private Sub Answer(action As Action, Optional cancel As Boolean = False)
        ' The timer ticks on the UI thread, and it can fire while action is still blocked in a
        ' modal dialog because that dialog pumps messages.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick,
                Sub()
                    ' The open forms are copied first, since pressing a button can close a form
                    ' and change the collection during the loop.
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        Dim b As IButtonControl = If(cancel, f.CancelButton, f.AcceptButton)
                        ' The main form is skipped, so only the dialogs that action opened get
                        ' answered.
                        If f.Visible AndAlso f IsNot form AndAlso b IsNot Nothing Then b.PerformClick()
                    Next
                End Sub
            t.Start()
            action()
        End Using
    End Sub

    Private Sub ClickFileField(Optional cancel As Boolean = False)
        ' OnClick is protected, so reflection raises the text field's Click handlers as a user's
        ' click would.
        Dim onClick = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Answer(Sub() onClick.Invoke(form.T_File, {EventArgs.Empty}), cancel)
    End Sub

    Private Function LoadBoard(holes As String()) As String
        Dim cmp = IO.Path.Combine(dir, "board.cmp")
        ' Writes a minimal Excellon drill file in inches with one tool, then the hole lines and
        ' the end code.
        IO.File.WriteAllLines(cmp, {"M48", "INCH,TZ", "T01C0.0320", "%", "T01"}.Concat(holes).Concat({"M30"}))
        ' Presetting the file name means that accepting the dialog loads exactly this file.
        form.OpenFileDialog1.FileName = cmp
        ClickFileField()
        Return cmp
    End Function

    Private Shared Function Via(x As Double, y As Double) As Main.Via
        Return New Main.Via With {.x = x, .y = y}
    End Function

    <Fact>
    Public Sub StartDisablesRouteAndJobFile()
        Assert.False(form.B_Route.Enabled)
        Assert.False(form.B_FileGen.Enabled)
    End Sub

    <Fact>
    Public Sub LoadReadsTheHolesInMillimetres()
        Dim cmp = LoadBoard(Board)

        Assert.Equal(cmp, form.T_File.Text)
        Assert.Equal(5, form.Vias.Length)
        ' X3000 is 0.3 inch, which is 7.62 mm; Y1700 gives 4.318 mm.
        Assert.Equal(7.62, form.Vias(0).x, 9)
        Assert.Equal(4.318, form.Vias(0).y, 9)
        Assert.Equal(8.636, form.Vias(4).x, 9)
        Assert.Equal(11.43, form.Vias(4).y, 9)
        Assert.NotNull(form.G_Img.Image)
        Assert.True(form.B_Route.Enabled)
        Assert.False(form.B_FileGen.Enabled)
    End Sub

    <Fact>
    Public Sub RouteStartsAtTheCornerHoleAndGoesToTheNearestHole()
        LoadBoard(Board)
        form.B_Route.PerformClick()

        Dim v = form.Vias
        ' From X1000Y1500 the nearest hole is X3000Y1700 (about 2010 units away, against 2209 for
        ' X1200Y3700), then X4000Y4000, X3400Y4500 and finally X1200Y3700.
        Assert.Equal({v(2), v(0), v(1), v(4), v(3)}, form.ResVias)
        Assert.Equal(v(2), Via(form.j1x, form.j1y))
        Assert.Equal(v(1), Via(form.j2x, form.j2y))
        Assert.True(form.B_FileGen.Enabled)
    End Sub

    <Fact>
    Public Sub RouteTakesTheShorterOfTheTwoCornerStartsOfTenHoles()
        ' X1100Y1400 lies nearest a corner, but the route from X3400Y100, the second nearest, is
        ' shorter.
        LoadBoard({"X2800Y700", "X1700Y1000", "X3000Y1400", "X3400Y100", "X1700Y1600",
                   "X1100Y1400", "X2900Y900", "X3700Y500", "X2000Y1600", "X2500Y1300"})
        form.B_Route.PerformClick()

        Assert.Equal(form.Vias(3), form.ResVias(0))
    End Sub

    <Fact>
    Public Sub JobFileHoldsHeaderAndMovesFromTheStartHole()
        Dim cmp = LoadBoard(Board)
        ' The thickness is written to the job file as DIK:2.000.
        form.N_thick.Value = 2D
        form.B_Route.PerformClick()
        Answer(Sub() form.B_FileGen.PerformClick())

        ' The job file sits beside the drill file, with the same name and a .kca extension.
        Dim kca = IO.File.ReadAllLines(IO.Path.ChangeExtension(cmp, "kca"))
        Assert.StartsWith("BES:Bohrautomatenfile zu ", kca(0))
        Assert.EndsWith("board.brd", kca(0))
        ' Moves are offsets from the start hole, rounded to 5 µm: the first hole lies 7.62 − 2.54
        ' = 5.08 mm right and 4.318 − 3.81 = 0.508 mm up, which is written as 0.510.
        Assert.Equal({"MAT:Platine", "DIK:2.000", "BNP:Gruen markierte Bohrung", "BJP:Rot markierte Bohrung",
                      "JXD:7.620", "JYD:6.350", "JZD:0,000", "SSZ:1", "VMX:15", "FRS:Bohrer", "#ABLAUFPLAN#",
                      "Drop 2.500", "Lift 3.000",
                      "MovA 5.080 0.510", "Dril 3.000",
                      "MovA 7.620 6.350", "Dril 3.000",
                      "MovA 6.095 7.620", "Dril 3.000",
                      "MovA 0.510 5.590", "Dril 3.000",
                      "Lift 10"}, kca.Skip(1))
    End Sub

    <Fact>
    Public Sub LargeBoardKeepsTheWorkAreaFromTheUpperLeftHole()
        ' X60000 lies 152.4 mm right of the left edge, Y0 lies 50.8 mm below the top edge.
        LoadBoard({"X0Y20000", "X60000Y20000", "X10000Y15000", "X5000Y0"})

        ' Only the two holes inside the work area remain, measured in millimetres from the upper
        ' left hole.
        Assert.Equal({Via(0, 50.8), Via(25.4, 38.1)}, form.Vias)
        Assert.Equal(0, form.ViaMinX)
        Assert.Equal(25.4, form.ViaMaxX, 9)
        Assert.Equal(38.1, form.ViaMinY, 9)
        Assert.Equal(50.8, form.ViaMaxY, 9)
    End Sub

    <Fact>
    Public Sub CNCRoundStrRoundsToFiveMicronSteps()
        ' 1.2345 / 0.005 = 246.9, which rounds to 247 steps, giving 1.235; −0.0074 gives −1.48,
        ' which rounds to −1 step.
        Assert.Equal("1.235", form.CNCRoundStr(1.2345))
        Assert.Equal("-0.005", form.CNCRoundStr(-0.0074))
    End Sub

    <Fact>
    Public Sub CancelInTheFileDialogKeepsTheLoadedBoard()
        Dim cmp = LoadBoard(Board)
        form.B_Route.PerformClick()
        form.OpenFileDialog1.FileName = IO.Path.Combine(dir, "other.cmp")
        ' Cancelling must leave the loaded file, its holes and the computed route in place.
        ClickFileField(cancel:=True)

        Assert.Equal(cmp, form.T_File.Text)
        Assert.Equal(5, form.Vias.Length)
        Assert.True(form.B_FileGen.Enabled)
    End Sub

End Class

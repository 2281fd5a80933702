''' <summary>
''' Loads drill holes from a CMP file, plots them, orders them into a short drilling route and
''' writes that route as a .kca job file for a drilling machine. LoadCMPFile fills Vias and the
''' extent fields ViaMinX to ViaMaxY, and ReduceVias may then trim both to the milling area.
''' DrawVias derives grafikscale and the picture size from those extents, and DrawOptVias reuses
''' them. Routing ranks vias by distance to their nearest board corner in cornerdists, tries the
''' best-ranked ones as start points for a nearest-neighbour ordering into ResVias, and picks the
''' alignment points j1 and j2. File generation reads ResVias and j1/j2, so B_Route is enabled only
''' after a load and B_FileGen only after routing.
''' </summary>
Public Class Main

    Public Const GRAF As Integer = 500  'Grafikfenster Pixel Breite/Höhe
    Public Const RAND As Byte = 10      'Abstand der äusseren Bohrpunkte vom Grafikrand
    Public Const FMAXX As Double = 128  'Fraesbereich MaxX [mm]
    Public Const FMAXY As Double = 45   'Fraesbereich MaxY [mm]


    Public Structure Via
        Dim x As Double
        Dim y As Double
    End Structure
    Public Structure CornerDist
        Dim ViaIx As Integer
        Dim dist As Double
    End Structure
    ''' <summary>
    ''' Holds vias in file order, possibly trimmed by ReduceVias. Each start trial copies it into
    ''' ResVias and swaps index 0 with the chosen start via, so its order decides which via takes
    ''' the start's old slot.
    ''' </summary>
    Public Vias() As Via            'Erstmal verwendete Bohrungen (EXCELLON)
    Public ResVias() As Via         'Berechnete Platzierungsreihenfolge der Bohrungen
    Public ViaMaxX As Double        'Maximum X der vorkommenden Vias
    Public ViaMaxY As Double        'Maximum Y der vorkommenden Vias
    Public ViaMinX As Double        'Minimum X der vorkommenden Vias
    Public ViaMinY As Double        'Minimum Y der vorkommenden Vias
    Public CornerViaIds() As Integer    'Liste der vorkommenden Vias in ViaIndizes (Array-Index der Vias-Array)
    ''' <summary>
    ''' Ascending by dist after GenerateCornerDists, so the first entries are the vias closest to
    ''' any bounding-box corner; ViaIx points back into Vias.
    ''' </summary>
    Public cornerdists() As CornerDist  'Liste der Cornerentfernungen der einzelnen Vias, sortiert

    ''' <summary>
    ''' Set only by DrawVias; DrawOptVias relies on it and on the G_Img size from the same call, so
    ''' DrawVias must run for the current board first.
    ''' </summary>
    Public grafikscale As Double    'Verhältnis Grafikpixel/reale Größe
    ''' <summary>
    ''' Overwritten by FindJustierpunkte after every routing; B_FileGen_Click writes only the
    ''' differences j2 - j1 to the file header.
    ''' </summary>
    Public j1x As Double            'erster Justierpunkt in CNC-Bezugspunktwertung (Begin als 0/0)
    Public j1y As Double            'erster Justierpunkt in CNC-Bezugspunktwertung (Begin als 0/0)
    Public j2x As Double            'zweite Justierpunkt in CNC-Bezugspunktwertung (Begin als 0/0)
    Public j2y As Double            'zweite Justierpunkt in CNC-Bezugspunktwertung (Begin als 0/0)

    ''' <summary>
    ''' Both actions depend on loaded vias, so they stay off until a file has been read.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        B_Route.Enabled = False
        B_FileGen.Enabled = False
    End Sub

    Private Sub T_File_Click(sender As Object, e As EventArgs) Handles T_File.Click
        With OpenFileDialog1
            .Title = "CMP File auswählen"
            .InitialDirectory = "D:\Entwicklung\elektro"
            .Filter = "CMP Files|*.cmp"
        End With
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            T_File.Text = OpenFileDialog1.FileName
            LoadCMPFile(OpenFileDialog1.FileName)
            ' Only the spans are compared, not the absolute positions, so a board lying far from
            ' the origin still fits if its spread is small enough.
            If ViaMaxX - ViaMinX > FMAXX Or ViaMaxY - ViaMinY > FMAXY Then   'Wenn Platine größer als Fräsbereich 
                ReduceVias(FMAXX, FMAXY)
                ' The limits are in mm, so dividing by 10 shows them in cm, e.g. 128 becomes 12.8.
                MsgBox("Platine ist größer als für Fräse möglicher Arbeitsbereich (x=" & (FMAXX / 10).ToString & "cm / y=" & (FMAXY / 10).ToString & "cm). Vias wurden auf die im Arbeitsbereich liegenden reduziert. Übrig bleiben " & Vias.Count.ToString & " Löcher.")
            Else
                MsgBox("Platine passt in den Fraesbereich. Platine hat " & Vias.Count.ToString & " Löcher.")
            End If
            DrawVias()
            B_Route.Enabled = True
            ' A new board makes any earlier ResVias and j1/j2 stale, so file generation waits for
            ' a new routing run.
            B_FileGen.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reads only lines starting with X, expected as X&lt;int&gt;Y&lt;int&gt;, and scales each
    ''' integer by 2.54/1000, so 10000 becomes 25.4. The extents start from the first via (cix = 0)
    ''' and then widen as each further via comes in.
    ''' </summary>
    Private Sub LoadCMPFile(Filename As String)
        Dim CMPLine As String
        Dim cix As Integer = 0  'Via Array Index
        Dim ch As Byte

        FileOpen(1, Filename, OpenMode.Input)
        ' Finally releases file number 1 even when a line fails to parse, so the next load can
        ' open it again.
        Try
            Do While Not EOF(1)
                CMPLine = LineInput(1)
                If Mid(CMPLine, 1, 1) = "X" Then 'Wenn Beginn der Bohrlochbehcrigun
                    ReDim Preserve Vias(cix)
                    ' For "X1000Y2000", ch is 6, so Mid(2, 4) yields "1000" for x and Mid(7)
                    ' yields "2000" for y.
                    ch = InStr(CMPLine, "Y")
                    Vias(cix).x = (CInt(Mid(CMPLine, 2, ch - 2))) * 2.54 / 1000
                    Vias(cix).y = (CInt(Mid(CMPLine, ch + 1))) * 2.54 / 1000
                    If cix = 0 Or Vias(cix).x > ViaMaxX Then
                        ViaMaxX = Vias(cix).x
                    End If
                    If cix = 0 Or Vias(cix).x < ViaMinX Then
                        ViaMinX = Vias(cix).x
                    End If
                    If cix = 0 Or Vias(cix).y > ViaMaxY Then
                        ViaMaxY = Vias(cix).y
                    End If
                    If cix = 0 Or Vias(cix).y < ViaMinY Then
                        ViaMinY = Vias(cix).y
                    End If
                    cix += 1
                End If
            Loop
        Finally
            FileClose(1)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps vias within MaxX to the right of the leftmost via and within MaxY below the topmost
    ''' via, so the kept window is anchored at the top-left corner of the board.
    ''' </summary>
    Private Sub ReduceVias(MaxX As Double, MaxY As Double)
        Dim ReducedVias(0) As Via
        Dim i2 As Integer = 0
        Dim i As Integer

        For Each v As Via In Vias
            If v.x - ViaMinX <= MaxX And ViaMaxY - v.y <= MaxY Then
                ReDim Preserve ReducedVias(i2)
                ReducedVias(i2).x = v.x
                ReducedVias(i2).y = v.y
                i2 += 1
            End If
        Next
        ' This array is rebuilt at exactly the kept count. The extents are then recomputed from
        ' the survivors, because DrawVias and the corner ranking depend on them.
        ReDim Vias(i2 - 1)
        For i = 0 To ReducedVias.Count - 1
            Vias(i).x = ReducedVias(i).x
            Vias(i).y = ReducedVias(i).y
            If i = 0 Or Vias(i).x > ViaMaxX Then
                ViaMaxX = Vias(i).x
            End If
            If i = 0 Or Vias(i).x < ViaMinX Then
                ViaMinX = Vias(i).x
            End If
            If i = 0 Or Vias(i).y > ViaMaxY Then
                ViaMaxY = Vias(i).y
            End If
            If i = 0 Or Vias(i).y < ViaMinY Then
                ViaMinY = Vias(i).y
            End If
        Next
    End Sub

    Private Sub DrawVias()
        Dim pic As Bitmap
        Dim oldpic As Image
        Dim pn As Pen
        Dim X As Integer    'Pixel-Koordinate
        Dim Y As Integer    'Pixel-Koordinate
        Dim ViaW As Double  'Breite der gesamten von Vias genutzten Platinenfläche (echt)
        Dim ViaH As Double  'Höhe der gesamten von Vias genutzten Platinenfläche (echt)
        Dim PicW As Integer 'kleinmöglichste Grafikbreite für Gesamtplatinennutzung
        Dim PicH As Integer 'kleinmöglichste Grafikhöhe für Gesamtplatinennutzung

        ViaW = ViaMaxX - ViaMinX
        ViaH = ViaMaxY - ViaMinY
        ' The longer side fills GRAF minus both margins. For example, W = 100 and H = 40 give a
        ' scale of 4.8, a width of 500 and a height of 212.
        grafikscale = (GRAF - 2 * RAND) / Math.Max(ViaW, ViaH)
        PicW = CInt(ViaW * grafikscale) + RAND * 2
        PicH = CInt(ViaH * grafikscale) + RAND * 2
        G_Img.Width = PicW  'PictureBox Setzen
        G_Img.Height = PicH 'PictureBox Setzen
        pic = New Bitmap(PicW, PicH)
        pn = New Pen(Color.Black)
        Using gr As Graphics = Graphics.FromImage(pic)
            gr.Clear(Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            For Each v As Via In Vias
                X = RAND + CInt(Math.Round((v.x - ViaMinX) * grafikscale, 0))
                ' This is subtracted from the picture height, so larger board y is drawn higher,
                ' as on the board rather than in screen coordinates.
                Y = PicH - (RAND + CInt(Math.Round((v.y - ViaMinY) * grafikscale, 0)))
                ' A 5x5 circle offset by 2 centres the mark on the pixel.
                gr.DrawEllipse(pn, X - 2, Y - 2, 5, 5)
            Next
        End Using
        pn.Dispose()
        ' The old bitmap is disposed only after the new one is assigned, so the PictureBox never
        ' holds a disposed image.
        oldpic = G_Img.Image
        G_Img.Image = pic
        If oldpic IsNot Nothing Then oldpic.Dispose()
    End Sub

    ''' <summary>
    ''' The order is required: the start trials read cornerdists, SortGreedy writes into the resized
    ''' ResVias, and DrawOptVias draws the j1/j2 set during the search.
    ''' </summary>
    Private Sub B_Route_Click(sender As Object, e As EventArgs) Handles B_Route.Click
        GenerateCornerDists()
        ReDim ResVias(Vias.Count - 1)
        FindBestOfCornerGreedy()
        DrawOptVias()
    End Sub

    ''' <summary>
    ''' Each via's distance is measured to the corner of its own quadrant, with the quadrants split
    ''' at the midpoint of the extents. A via on the vertical midline with y exactly on the
    ''' horizontal midline falls through to the last branch and is measured to the bottom-right
    ''' corner.
    ''' </summary>
    Private Sub GenerateCornerDists()
        Dim vc As Integer = Vias.Count
        Dim swapped As Boolean
        Dim temp1 As Double
        Dim temp2 As Integer

        ReDim cornerdists(vc - 1)
        Dim unsortedcount As Integer
        Dim halfviaw As Double = (ViaMaxX - ViaMinX) / 2 + ViaMinX
        Dim halfvih As Double = (ViaMaxY - ViaMinY) / 2 + ViaMinY
        For i = 0 To vc - 1
            cornerdists(i).ViaIx = i
            If Vias(i).x < halfviaw And Vias(i).y < halfvih Then
                cornerdists(i).dist = Math.Sqrt(Math.Pow(Vias(i).x - ViaMinX, 2) + Math.Pow(Vias(i).y - ViaMinY, 2))
            ElseIf Vias(i).x < halfviaw And Vias(i).y >= halfvih Then
                cornerdists(i).dist = Math.Sqrt(Math.Pow(Vias(i).x - ViaMinX, 2) + Math.Pow((ViaMaxY - Vias(i).y), 2))
            ElseIf Vias(i).x >= halfviaw And Vias(i).y > halfvih Then
                cornerdists(i).dist = Math.Sqrt(Math.Pow(ViaMaxX - Vias(i).x, 2) + Math.Pow((ViaMaxY - Vias(i).y), 2))
            Else
                cornerdists(i).dist = Math.Sqrt(Math.Pow(ViaMaxX - Vias(i).x, 2) + Math.Pow(Vias(i).y - ViaMinY, 2))
            End If
        Next
        'Sortierung
        unsortedcount = vc
        ' Bubble sort. After each pass the largest remaining distance sits at the end, so
        ' unsortedcount shrinks by one.
        swapped = True
        Do While swapped
            swapped = False
            For x = 0 To unsortedcount - 2
                If cornerdists(x).dist > cornerdists(x + 1).dist Then
                    swapped = True
                    temp1 = cornerdists(x).dist
                    temp2 = cornerdists(x).ViaIx
                    cornerdists(x).dist = cornerdists(x + 1).dist
                    cornerdists(x).ViaIx = cornerdists(x + 1).ViaIx
                    cornerdists(x + 1).dist = temp1
                    cornerdists(x + 1).ViaIx = temp2
                End If
            Next
            unsortedcount -= 1
        Loop

    End Sub

    ''' <summary>
    ''' Replays every corner-ranked start with the log, redraw and one-second pause for each one.
    ''' DoEvents lets the picture repaint between trials. j1/j2 are not recomputed here, so the
    ''' markers keep their last values.
    ''' </summary>
    Private Sub RunThroughAllGreedy()
        Dim sumdist As Double
        Dim i, x As Integer

        For i = 0 To cornerdists.Count - 1
            For x = 0 To Vias.Count - 1
                ResVias(x).x = Vias(x).x
                ResVias(x).y = Vias(x).y
            Next
            ' Puts the candidate via first by swapping it with via 0. When ViaIx is 0, both writes
            ' hit slot 0 and leave it unchanged.
            ResVias(0).x = Vias(cornerdists(i).ViaIx).x
            ResVias(0).y = Vias(cornerdists(i).ViaIx).y
            ResVias(cornerdists(i).ViaIx).x = Vias(0).x
            ResVias(cornerdists(i).ViaIx).y = Vias(0).y
            sumdist = SortGreedy()
            Console.WriteLine("Start bei Cornerdist(" & i.ToString & "), Cornerdist=" & cornerdists(i).dist.ToString & ": TotDist=" & sumdist.ToString)
            DrawOptVias()
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(1000)
        Next

    End Sub

    ''' <summary>
    ''' Tries every via as a start and keeps the shortest total. The winner is then rebuilt, because
    ''' later trials overwrote ResVias.
    ''' </summary>
    Private Sub FindBestOfAllGreedy()
        Dim sumdist As Double
        Dim bestdist As Double
        Dim i, x, bestix As Integer

        For i = 0 To cornerdists.Count - 1
            For x = 0 To Vias.Count - 1
                ResVias(x).x = Vias(x).x
                ResVias(x).y = Vias(x).y
            Next
            ResVias(0).x = Vias(cornerdists(i).ViaIx).x
            ResVias(0).y = Vias(cornerdists(i).ViaIx).y
            ResVias(cornerdists(i).ViaIx).x = Vias(0).x
            ResVias(cornerdists(i).ViaIx).y = Vias(0).y
            sumdist = SortGreedy()
            If i = 0 Or sumdist < bestdist Then
                bestdist = sumdist
                bestix = i
            End If
        Next
        For x = 0 To Vias.Count - 1
            ResVias(x).x = Vias(x).x
            ResVias(x).y = Vias(x).y
        Next
        ResVias(0).x = Vias(cornerdists(bestix).ViaIx).x
        ResVias(0).y = Vias(cornerdists(bestix).ViaIx).y
        ResVias(cornerdists(bestix).ViaIx).x = Vias(0).x
        ResVias(cornerdists(bestix).ViaIx).y = Vias(0).y
        sumdist = SortGreedy()
        FindJustierpunkte()
        B_FileGen.Enabled = True
    End Sub

    Private Sub FindBestOfCornerGreedy()
        Dim sumdist As Double
        Dim bestdist As Double
        Dim i, x, bestix As Integer

        ' Only the best 20 percent of the corner ranking is tried. CInt rounds to the nearest
        ' value, so 12 vias give 2 trials and 3 give 1. With 2 vias, 0.4 rounds to 0, the loop is
        ' skipped, and bestix stays 0, so the via closest to a corner is used.
        For i = 0 To CInt(cornerdists.Count * 0.2) - 1
            For x = 0 To Vias.Count - 1
                ResVias(x).x = Vias(x).x
                ResVias(x).y = Vias(x).y
            Next
            ResVias(0).x = Vias(cornerdists(i).ViaIx).x
            ResVias(0).y = Vias(cornerdists(i).ViaIx).y
            ResVias(cornerdists(i).ViaIx).x = Vias(0).x
            ResVias(cornerdists(i).ViaIx).y = Vias(0).y
            sumdist = SortGreedy()
            If i = 0 Or sumdist < bestdist Then
                bestdist = sumdist
                bestix = i
            End If
        Next
        For x = 0 To Vias.Count - 1
            ResVias(x).x = Vias(x).x
            ResVias(x).y = Vias(x).y
        Next
        ResVias(0).x = Vias(cornerdists(bestix).ViaIx).x
        ResVias(0).y = Vias(cornerdists(bestix).ViaIx).y
        ResVias(cornerdists(bestix).ViaIx).x = Vias(0).x
        ResVias(cornerdists(bestix).ViaIx).y = Vias(0).y
        sumdist = SortGreedy()
        FindJustierpunkte()
        B_FileGen.Enabled = True
    End Sub

    ''' <summary>
    ''' j1 is the start via. j2 is the via farthest from it, and the strict comparison keeps the
    ''' first one found on ties. If every via sits on the start point, hix stays 0 and j2 equals j1.
    ''' </summary>
    Private Sub FindJustierpunkte()
        Dim hix As Integer
        Dim hdist As Double
        Dim i As Integer
        Dim tempdist As Double

        j1x = ResVias(0).x  'Bohrungen kommen an hier schon sortiert an, Anfangspunkt wird 1. Justierpunkt
        j1y = ResVias(0).y
        hix = 0
        hdist = 0
        For i = 1 To ResVias.Count - 1  'weiteste Entfernung wird 2. Justierpunkt
            tempdist = Math.Sqrt(Math.Pow(ResVias(i).x - j1x, 2) + Math.Pow(ResVias(i).y - j1y, 2))
            If tempdist > hdist Then
                hdist = tempdist
                hix = i
            End If
        Next
        j2x = ResVias(hix).x
        j2y = ResVias(hix).y
    End Sub

    ''' <summary>
    ''' Builds the nearest-neighbour order in place. For each slot i, it swaps the closest remaining
    ''' via into slot i + 1 and adds that distance. It returns the open path length with no return
    ''' to the start, and ties go to the lowest index.
    ''' </summary>
    Private Function SortGreedy() As Double
        Dim Vc As Integer = ResVias.Count
        Dim hdist As Double
        Dim lowd As Double
        Dim hx As Double
        Dim hy As Double
        Dim lowix As Integer
        Dim i, b As Integer
        Dim sumdist As Double = 0
        ' The search stops two slots early because the last two vias need no choice; their
        ' connecting leg is added after the loop.
        For i = 0 To Vc - 3
            ' This starting minimum lies far above any distance on a board limited to FMAXX by
            ' FMAXY mm.
            lowd = 200000000
            lowix = 0
            For b = i + 1 To Vc - 1
                hdist = Math.Sqrt(Math.Pow(ResVias(i).x - ResVias(b).x, 2) + Math.Pow(ResVias(i).y - ResVias(b).y, 2))
                If hdist < lowd Then
                    lowd = hdist
                    lowix = b
                End If
            Next
            sumdist += lowd
            hx = ResVias(i + 1).x
            hy = ResVias(i + 1).y
            ResVias(i + 1).x = ResVias(lowix).x
            ResVias(i + 1).y = ResVias(lowix).y
            ResVias(lowix).x = hx
            ResVias(lowix).y = hy
        Next
        hdist = Math.Sqrt(Math.Pow(ResVias(Vc - 2).x - ResVias(Vc - 1).x, 2) + Math.Pow(ResVias(Vc - 2).y - ResVias(Vc - 1).y, 2))
        sumdist += hdist
        Return sumdist
    End Function
    ''' <summary>
    ''' Draws the route as a polyline in ResVias order. Each circle is drawn for the previous point,
    ''' so the first pass draws a zero-length line and the start circle. The circle after the loop
    ''' marks the last via, and j1 and j2 are then drawn in green and red.
    ''' </summary>
    Private Sub DrawOptVias()
        Dim oldx As Integer
        Dim oldy As Integer
        Dim x As Integer
        Dim y As Integer
        Dim pic As Bitmap
        Dim oldpic As Image
        Dim pn As Pen
        Dim ppnkt1 As Pen
        Dim ppnkt2 As Pen

        pic = New Bitmap(G_Img.Width, G_Img.Height)
        pn = New Pen(Color.Black)
        ppnkt1 = New Pen(Color.LightGreen, 2)
        ppnkt2 = New Pen(Color.Red, 2)
        Using gr As Graphics = Graphics.FromImage(pic)
            gr.Clear(Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            oldx = RAND + CInt(Math.Round((ResVias(0).x - ViaMinX) * grafikscale, 0))
            ' Uses the height from DrawVias through G_Img.Height, so the y flip matches the plain
            ' via plot.
            oldy = G_Img.Height - (RAND + CInt(Math.Round((ResVias(0).y - ViaMinY) * grafikscale, 0)))
            For Each v As Via In ResVias
                x = RAND + CInt(Math.Round((v.x - ViaMinX) * grafikscale, 0))
                y = G_Img.Height - (RAND + CInt(Math.Round((v.y - ViaMinY) * grafikscale, 0)))
                gr.DrawLine(pn, oldx, oldy, x, y)
                gr.DrawEllipse(pn, oldx - 2, oldy - 2, 5, 5)
                oldx = x
                oldy = y
            Next
            gr.DrawEllipse(pn, oldx - 2, oldy - 2, 5, 5)
            x = RAND + CInt(Math.Round((j1x - ViaMinX) * grafikscale, 0))
            y = G_Img.Height - (RAND + CInt(Math.Round((j1y - ViaMinY) * grafikscale, 0)))
            gr.DrawEllipse(ppnkt1, x - 2, y - 2, 5, 5)
            x = RAND + CInt(Math.Round((j2x - ViaMinX) * grafikscale, 0))
            y = G_Img.Height - (RAND + CInt(Math.Round((j2y - ViaMinY) * grafikscale, 0)))
            gr.DrawEllipse(ppnkt2, x - 2, y - 2, 5, 5)


        End Using
        pn.Dispose()
        ppnkt1.Dispose()
        ppnkt2.Dispose()
        oldpic = G_Img.Image
        G_Img.Image = pic
        If oldpic IsNot Nothing Then oldpic.Dispose()
    End Sub

    Private Sub B_FileGen_Click(sender As Object, e As EventArgs) Handles B_FileGen.Click
        Dim kcaname As String
        Dim brdname As String
        Dim kcawrite As IO.StreamWriter
        Dim kcastream As IO.FileStream
        Dim i As Integer
        Dim movx As String
        Dim movy As String
        Dim brl As String
        Dim drill As String
        'Filename Berechnungen sw fest
        kcaname = Mid(T_File.Text, 1, Len(T_File.Text) - 3) & "kca"
        brdname = Mid(kcaname, InStrRev(kcaname, "\") + 1)
        brdname = Mid(brdname, 1, Len(brdname) - 4) & ".brd"
        'sw fest Ende

        drill = CNCRoundStr(CDbl(N_thick.Value) + 1)
        brl = "Dril " & drill

        'Dateien Erstellung
        'Kopfdaten sw fest schreiben
        kcastream = New IO.FileStream(kcaname, IO.FileMode.Create)
        kcawrite = New IO.StreamWriter(kcastream)
        kcawrite.WriteLine("BES:Bohrautomatenfile zu " & brdname)
        kcawrite.WriteLine("MAT:Platine")
        kcawrite.WriteLine("DIK:" & N_thick.Value.ToString("F3"))
        kcawrite.WriteLine("BNP:Gruen markierte Bohrung")
        kcawrite.WriteLine("BJP:Rot markierte Bohrung")
        kcawrite.WriteLine("JXD:" & CNCRoundStr(j2x - j1x))
        kcawrite.WriteLine("JYD:" & CNCRoundStr(j2y - j1y))
        kcawrite.WriteLine("JZD:0,000")
        kcawrite.WriteLine("SSZ:1")
        kcawrite.WriteLine("VMX:15")
        kcawrite.WriteLine("FRS:Bohrer")
        kcawrite.WriteLine("#ABLAUFPLAN#")
        kcawrite.WriteLine("Drop " & CNCRoundStr(CDbl(N_thick.Value) + 0.5))
        kcawrite.WriteLine("Lift " & drill)
        For i = 1 To ResVias.Count - 1
            ' Positions are relative to the start via, which is the origin. The loop begins at 1,
            ' so the start via gets no MovA line of its own.
            movx = CNCRoundStr(ResVias(i).x - ResVias(0).x)
            movy = CNCRoundStr(ResVias(i).y - ResVias(0).y)
            kcawrite.WriteLine("MovA " & movx & " " & movy)
            kcawrite.WriteLine(brl)
        Next
        kcawrite.WriteLine("Lift 10")
        ' Closing the writer first flushes its buffer into the stream before the stream is closed.
        kcawrite.Close()
        kcastream.Close()
        MsgBox(".kca-File wurde ins Projektverzeichnis geschrieben. Start- und Justierpunkte (grün und rot) noch auf der Platine markieren, damit diese bei Justieren gefunden werden.")
    End Sub

    ''' <summary>
    ''' Rounds to the nearest 1/200, which is 0.005. For example, 1.2347 gives 246.94, which rounds
    ''' to 247 and becomes 1.235. Math.Round sends exact halves to the even value, and F3 prints
    ''' three decimals with the current culture's separator.
    ''' </summary>
    Function CNCRoundStr(wert As Double) As String
        Dim cvw As Double
        cvw = wert * (80 / 0.4)
        cvw = Math.Round(cvw, 0)
        cvw = cvw / (80 / 0.4)
        Return cvw.ToString("F3")
    End Function

End Class

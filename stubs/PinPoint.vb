' Stand-in for the astrometry engine's COM class PinPoint.Plate, which can't be had here, with
' the members that frmMain calls. It does the real work on small data: FITS headers and 16-bit
' images, star detection, a catalogue read from stars.csv in the catalogue folder (a line a
' star: RA in hours, Dec in degrees, magnitude) and plate solving by matching star pairs.
' CreateObject finds it by its full name.
Namespace PinPoint

  Public Class Star
    Public X As Double
    Public Y As Double
    Public RawFlux As Double
    Public RightAscension As Double
    Public Declination As Double
    Public Magnitude As Double
  End Class

  Public Class Plate
    Public Catalog As Integer
    Public CatalogPath As String
    Public CatalogExpansion As Double
    Public CatalogMaximumMagnitude As Double = 20
    Public ExposureStartTime As Date
    Public SigmaAboveMean As Double = 4
    Public MinimumStarSize As Double = 2
    Public MaxSolveTime As Double = 60
    Public ArcsecPerPixelHoriz As Double = 1
    Public ArcsecPerPixelVert As Double = 1
    Public RightAscension As Double
    Public Declination As Double
    Public TargetRightAscension As Double
    Public TargetDeclination As Double

    Private Const ArcsecPerRadian As Double = 206264.806
    Private Const Deg As Double = Math.PI / 180
    ' Brightest image and catalogue stars that the pair matching of Solve tries, and how close in
    ' pixels a star must fall to count as matched.
    Private Const SolveImageStars As Integer = 15
    Private Const SolveCatalogStars As Integer = 150
    Private Const MatchPixels As Double = 2

    Private fitsPath As String
    Private cards As List(Of String)
    Private dataStart As Integer
    Private fileBytes() As Byte
    Private pixels(,) As Double
    Private catalogStarList As List(Of Star)
    Private rowCount As Integer
    Private columnCount As Integer
    Private fwhm As Double
    Private solvedFlag As Boolean
    Private imageStarCollection As Collection
    Private catalogStarCollection As Collection

    Public ReadOnly Property Rows() As Integer
      Get
        Return rowCount
      End Get
    End Property

    Public ReadOnly Property Columns() As Integer
      Get
        Return columnCount
      End Get
    End Property

    Public ReadOnly Property FullWidthHalfMax() As Double
      Get
        Return fwhm
      End Get
    End Property

    Public ReadOnly Property Solved() As Boolean
      Get
        Return solvedFlag
      End Get
    End Property

    ''' <summary>1-based, brightest first.</summary>
    Public ReadOnly Property ImageStars() As Collection
      Get
        Return imageStarCollection
      End Get
    End Property

    ''' <summary>1-based.</summary>
    Public ReadOnly Property CatalogStars() As Collection
      Get
        Return catalogStarCollection
      End Get
    End Property

    Public Sub AttachFITS(ByVal path As String)
      Attach(path)
      Dim bzero As Double = HeaderNumber("BZERO", 0)
      Dim bscale As Double = HeaderNumber("BSCALE", 1)
      ReDim pixels(rowCount - 1, columnCount - 1)
      Dim i As Integer = dataStart
      For r As Integer = 0 To rowCount - 1
        For c As Integer = 0 To columnCount - 1
          ' 16-bit big-endian two's complement
          Dim raw As Integer = fileBytes(i) * 256 + fileBytes(i + 1)
          If raw >= 32768 Then raw -= 65536
          pixels(r, c) = bzero + bscale * raw
          i += 2
        Next
      Next
    End Sub

    Public Sub AttachNoImage(ByVal path As String)
      Attach(path)
    End Sub

    Private Sub Attach(ByVal path As String)
      fileBytes = IO.File.ReadAllBytes(path)
      fitsPath = path
      cards = New List(Of String)
      pixels = Nothing
      solvedFlag = False
      Dim position As Integer = 0
      Do
        Dim card As String = Text.Encoding.ASCII.GetString(fileBytes, position, 80)
        position += 80
        If card.TrimEnd() = "END" Then Exit Do
        cards.Add(card)
      Loop
      dataStart = CInt(Math.Ceiling(position / 2880)) * 2880
      columnCount = CInt(ReadFITSValue("NAXIS1"))
      rowCount = CInt(ReadFITSValue("NAXIS2"))
    End Sub

    Public Sub DetachFITS()
      fitsPath = Nothing
      fileBytes = Nothing
      pixels = Nothing
    End Sub

    ''' <summary>
    ''' A number as Double, a quoted string without its quotes; a missing keyword raises an error.
    ''' </summary>
    Public Function ReadFITSValue(ByVal key As String) As Object
      Dim index As Integer = CardIndex(key)
      If index < 0 Then Throw New ArgumentException("FITS keyword " & key & " not found")
      Dim text As String = cards(index).Substring(10)
      If text.TrimStart().StartsWith("'") Then
        text = text.TrimStart().Substring(1)
        Return text.Substring(0, text.IndexOf("'"c)).TrimEnd()
      End If
      If text.Contains("/") Then text = text.Substring(0, text.IndexOf("/"c))
      Dim number As Double
      If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
        Return number
      End If
      Return text.Trim()
    End Function

    Private Function HeaderNumber(ByVal key As String, ByVal fallback As Double) As Double
      If CardIndex(key) < 0 Then Return fallback
      Return CDbl(ReadFITSValue(key))
    End Function

    Private Function CardIndex(ByVal key As String) As Integer
      Return cards.FindIndex(Function(card) card.Length > 8 AndAlso card.Substring(8, 1) = "=" AndAlso
                                             card.Substring(0, 8).Trim() = key.ToUpperInvariant())
    End Function

    Public Sub WriteFITSString(ByVal key As String, ByVal value As String)
      Dim card As String = (key.ToUpperInvariant().PadRight(8) & "= " & ("'" & value.Replace("'", "''").PadRight(8) & "'").PadRight(20)).PadRight(80)
      Dim index As Integer = CardIndex(key)
      If index < 0 Then
        cards.Add(card)
      Else
        cards(index) = card
      End If
    End Sub

    Public Sub WriteHistory(ByVal text As String)
      For start As Integer = 0 To text.Length - 1 Step 72
        cards.Add(("HISTORY " & text.Substring(start, Math.Min(72, text.Length - start))).PadRight(80))
      Next
    End Sub

    ''' <summary>
    ''' Writes the header, with the target coordinates as OBJCTRA and OBJCTDEC, back into the
    ''' attached file; the pixel data is copied unchanged.
    ''' </summary>
    Public Sub UpdateFITS()
      WriteFITSString("OBJCTRA", Sexagesimal(TargetRightAscension, ""))
      WriteFITSString("OBJCTDEC", Sexagesimal(TargetDeclination, "+"))
      Dim header As String = String.Concat(cards) & "END".PadRight(80)
      header = header.PadRight(CInt(Math.Ceiling(header.Length / 2880)) * 2880)
      Dim headerBytes() As Byte = Text.Encoding.ASCII.GetBytes(header)
      Using output As IO.FileStream = IO.File.Create(fitsPath)
        output.Write(headerBytes, 0, headerBytes.Length)
        output.Write(fileBytes, dataStart, fileBytes.Length - dataStart)
      End Using
      fileBytes = IO.File.ReadAllBytes(fitsPath)
      dataStart = headerBytes.Length
    End Sub

    ''' <summary>"HH MM SS.SS", seconds to two places.</summary>
    Private Shared Function Sexagesimal(ByVal value As Double, ByVal plus As String) As String
      Dim seconds As Double = Math.Round(Math.Abs(value) * 3600, 2)
      Dim minutes As Integer = CInt(Math.Floor(seconds / 60))
      Return If(value < 0, "-", plus) & (minutes \ 60).ToString("00") & " " & (minutes Mod 60).ToString("00") & " " &
             (seconds - minutes * 60).ToString("00.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Pixels above the mean by SigmaAboveMean standard deviations, joined into stars no smaller
    ''' across than MinimumStarSize. X and Y are flux-weighted centroids in pixel indices.
    ''' </summary>
    Public Function FindImageStars() As Boolean
      If pixels Is Nothing Then Return False
      Dim sum, sumSquares As Double
      For Each value As Double In pixels
        sum += value
        sumSquares += value * value
      Next
      Dim count As Integer = rowCount * columnCount
      Dim mean As Double = sum / count
      Dim threshold As Double = mean + SigmaAboveMean * Math.Sqrt(Math.Max(0, sumSquares / count - mean * mean))

      Dim visited(rowCount - 1, columnCount - 1) As Boolean
      Dim found As New List(Of Star)
      Dim widths As New List(Of Double)
      For r As Integer = 0 To rowCount - 1
        For c As Integer = 0 To columnCount - 1
          If visited(r, c) OrElse pixels(r, c) <= threshold Then Continue For
          ' Flood fill of the 8-connected pixels above the threshold
          Dim members As New List(Of Integer)
          Dim pending As New Stack(Of Integer)
          visited(r, c) = True
          pending.Push(r * columnCount + c)
          While pending.Count > 0
            Dim cell As Integer = pending.Pop()
            members.Add(cell)
            Dim cr As Integer = cell \ columnCount, cc As Integer = cell Mod columnCount
            For nr As Integer = Math.Max(0, cr - 1) To Math.Min(rowCount - 1, cr + 1)
              For nc As Integer = Math.Max(0, cc - 1) To Math.Min(columnCount - 1, cc + 1)
                If Not visited(nr, nc) AndAlso pixels(nr, nc) > threshold Then
                  visited(nr, nc) = True
                  pending.Push(nr * columnCount + nc)
                End If
              Next
            Next
          End While

          Dim flux, sumX, sumY, peak As Double
          Dim minR As Integer = Integer.MaxValue, maxR As Integer = -1, minC As Integer = Integer.MaxValue, maxC As Integer = -1
          flux = 0 : sumX = 0 : sumY = 0 : peak = 0
          For Each cell As Integer In members
            Dim cr As Integer = cell \ columnCount, cc As Integer = cell Mod columnCount
            Dim weight As Double = pixels(cr, cc) - mean
            flux += weight
            sumX += weight * cc
            sumY += weight * cr
            peak = Math.Max(peak, weight)
            minR = Math.Min(minR, cr) : maxR = Math.Max(maxR, cr)
            minC = Math.Min(minC, cc) : maxC = Math.Max(maxC, cc)
          Next
          If Math.Max(maxR - minR, maxC - minC) + 1 < MinimumStarSize Then Continue For
          found.Add(New Star With {.X = sumX / flux, .Y = sumY / flux, .RawFlux = flux})
          ' The width where the whole half-maximum disc stands above the threshold
          If peak / 2 >= threshold - mean Then
            Dim halfArea As Integer = members.FindAll(Function(cell) pixels(cell \ columnCount, cell Mod columnCount) - mean >= peak / 2).Count
            widths.Add(2 * Math.Sqrt(halfArea / Math.PI))
          End If
        Next
      Next

      found.Sort(Function(a, b) b.RawFlux.CompareTo(a.RawFlux))
      imageStarCollection = ToCollection(found)
      widths.Sort()
      fwhm = If(widths.Count = 0, 0, widths(widths.Count \ 2))
      Return True
    End Function

    ''' <summary>
    ''' Catalogue stars no fainter than CatalogMaximumMagnitude within the plate's field, with
    ''' their pixel positions by a tangent-plane projection about the plate centre.
    ''' </summary>
    Public Function FindCatalogStars() As Boolean
      Dim inField As New List(Of Star)
      For Each star As Star In StarsAround(Math.Sqrt((columnCount * ArcsecPerPixelHoriz) ^ 2 + (rowCount * ArcsecPerPixelVert) ^ 2) / 2)
        Dim x As Double = (columnCount - 1) / 2 - star.X / ArcsecPerPixelHoriz
        Dim y As Double = (rowCount - 1) / 2 - star.Y / ArcsecPerPixelVert
        If x >= -0.5 AndAlso x < columnCount - 0.5 AndAlso y >= -0.5 AndAlso y < rowCount - 0.5 Then
          star.X = x
          star.Y = y
          inField.Add(star)
        End If
      Next
      catalogStarCollection = ToCollection(inField)
      Return True
    End Function

    ''' <summary>
    ''' Catalogue stars no fainter than CatalogMaximumMagnitude within radius arcseconds of the
    ''' plate centre, brightest first; X and Y hold the standard coordinates in arcseconds
    ''' (east and north).
    ''' </summary>
    Private Function StarsAround(ByVal radius As Double) As List(Of Star)
      If catalogStarList Is Nothing Then catalogStarList = ReadCatalog()
      Dim near As New List(Of Star)
      Dim d0 As Double = Declination * Deg
      For Each entry As Star In catalogStarList
        If entry.Magnitude > CatalogMaximumMagnitude OrElse Math.Abs(entry.Declination - Declination) * 3600 > radius Then Continue For
        Dim d As Double = entry.Declination * Deg
        Dim da As Double = (entry.RightAscension - RightAscension) * 15 * Deg
        Dim cosc As Double = Math.Sin(d0) * Math.Sin(d) + Math.Cos(d0) * Math.Cos(d) * Math.Cos(da)
        If cosc <= 0 Then Continue For
        Dim xi As Double = Math.Cos(d) * Math.Sin(da) / cosc * ArcsecPerRadian
        Dim eta As Double = (Math.Cos(d0) * Math.Sin(d) - Math.Sin(d0) * Math.Cos(d) * Math.Cos(da)) / cosc * ArcsecPerRadian
        If xi * xi + eta * eta > radius * radius Then Continue For
        near.Add(New Star With {.RightAscension = entry.RightAscension, .Declination = entry.Declination,
                                .Magnitude = entry.Magnitude, .X = xi, .Y = eta})
      Next
      near.Sort(Function(a, b) a.Magnitude.CompareTo(b.Magnitude))
      Return near
    End Function

    Private Function ReadCatalog() As List(Of Star)
      Dim stars As New List(Of Star)
      For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(CatalogPath, "stars.csv"))
        Dim fields() As String = line.Split(","c)
        If fields.Length < 3 Then Continue For
        Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        stars.Add(New Star With {.RightAscension = Double.Parse(fields(0), invariant),
                                 .Declination = Double.Parse(fields(1), invariant),
                                 .Magnitude = Double.Parse(fields(2), invariant)})
      Next
      Return stars
    End Function

    ''' <summary>
    ''' Matches the brightest image stars against the catalogue stars around the start position
    ''' at the plate's scale. Each pair of image stars and catalogue pair of the same length gives
    ''' a rotation, mirrored or not, and an offset; the one that places most image stars on
    ''' catalogue stars is refined over all matched stars and gives the image centre.
    ''' </summary>
    Public Function Solve() As Boolean
      solvedFlag = False
      If imageStarCollection Is Nothing Then Return False
      Dim clock As Stopwatch = Stopwatch.StartNew()
      Dim tolerance As Double = MatchPixels * (ArcsecPerPixelHoriz + ArcsecPerPixelVert) / 2

      ' Image stars in arcseconds from the image centre, brightest first
      Dim image As New List(Of Double())
      For Each star As Star In imageStarCollection
        image.Add(New Double() {(star.X - (columnCount - 1) / 2) * ArcsecPerPixelHoriz, (star.Y - (rowCount - 1) / 2) * ArcsecPerPixelVert})
      Next
      If image.Count < 3 Then Return False
      Dim sky As List(Of Star) = StarsAround(Math.Sqrt((columnCount * ArcsecPerPixelHoriz) ^ 2 + (rowCount * ArcsecPerPixelVert) ^ 2))
      Dim k As Integer = Math.Min(SolveImageStars, image.Count)
      Dim m As Integer = Math.Min(SolveCatalogStars, sky.Count)

      Dim bestCount As Integer = 0
      Dim bestAngle, bestParity, bestX, bestY As Double
      For a As Integer = 0 To k - 2
        For b As Integer = a + 1 To k - 1
          Dim imageLength As Double = Distance(image(a)(0), image(a)(1), image(b)(0), image(b)(1))
          For c As Integer = 0 To m - 1
            For d As Integer = 0 To m - 1
              If c = d OrElse Math.Abs(Distance(sky(c).X, sky(c).Y, sky(d).X, sky(d).Y) - imageLength) > tolerance Then Continue For
              For parity As Integer = -1 To 1 Step 2
                Dim angle As Double = Math.Atan2(sky(d).Y - sky(c).Y, sky(d).X - sky(c).X) -
                                      Math.Atan2(image(b)(1) - image(a)(1), parity * (image(b)(0) - image(a)(0)))
                Dim offsetX As Double = sky(c).X - (Math.Cos(angle) * parity * image(a)(0) - Math.Sin(angle) * image(a)(1))
                Dim offsetY As Double = sky(c).Y - (Math.Sin(angle) * parity * image(a)(0) + Math.Cos(angle) * image(a)(1))
                Dim count As Integer = 0
                For i As Integer = 0 To k - 1
                  If Nearest(sky, m, angle, parity, offsetX, offsetY, image(i), tolerance) >= 0 Then count += 1
                Next
                If count > bestCount Then
                  bestCount = count : bestAngle = angle : bestParity = parity : bestX = offsetX : bestY = offsetY
                End If
              Next
            Next
          Next
          If bestCount * 3 >= k * 2 Then Exit For
          If clock.Elapsed.TotalSeconds > MaxSolveTime Then Return False
        Next
        If bestCount * 3 >= k * 2 Then Exit For
      Next
      If bestCount * 3 < k * 2 Then Return False

      ' Least-squares rotation and offset over every image star that lands on a catalogue star
      Dim pairs As New List(Of Double())
      For Each point As Double() In image
        Dim match As Integer = Nearest(sky, sky.Count, bestAngle, bestParity, bestX, bestY, point, tolerance)
        If match >= 0 Then pairs.Add(New Double() {bestParity * point(0), point(1), sky(match).X, sky(match).Y})
      Next
      Dim meanImageX, meanImageY, meanSkyX, meanSkyY, dot, cross As Double
      For Each pair As Double() In pairs
        meanImageX += pair(0) / pairs.Count : meanImageY += pair(1) / pairs.Count
        meanSkyX += pair(2) / pairs.Count : meanSkyY += pair(3) / pairs.Count
      Next
      For Each pair As Double() In pairs
        dot += (pair(0) - meanImageX) * (pair(2) - meanSkyX) + (pair(1) - meanImageY) * (pair(3) - meanSkyY)
        cross += (pair(0) - meanImageX) * (pair(3) - meanSkyY) - (pair(1) - meanImageY) * (pair(2) - meanSkyX)
      Next
      Dim rotation As Double = Math.Atan2(cross, dot)
      Dim centreX As Double = (meanSkyX - (Math.Cos(rotation) * meanImageX - Math.Sin(rotation) * meanImageY)) / ArcsecPerRadian
      Dim centreY As Double = (meanSkyY - (Math.Sin(rotation) * meanImageX + Math.Cos(rotation) * meanImageY)) / ArcsecPerRadian

      ' From the tangent plane back to the sky
      Dim d0 As Double = Declination * Deg
      Dim ra As Double = RightAscension + Math.Atan2(centreX, Math.Cos(d0) - centreY * Math.Sin(d0)) / Deg / 15
      Declination = Math.Asin((Math.Sin(d0) + centreY * Math.Cos(d0)) / Math.Sqrt(1 + centreX * centreX + centreY * centreY)) / Deg
      RightAscension = (ra + 24) Mod 24
      solvedFlag = True
      Return True
    End Function

    ''' <summary>
    ''' Index of the first of count catalogue stars within tolerance of the image point placed on
    ''' the sky by the rotation, mirroring and offset; -1 for none.
    ''' </summary>
    Private Shared Function Nearest(ByVal sky As List(Of Star), ByVal count As Integer, ByVal angle As Double, ByVal parity As Double,
                                    ByVal offsetX As Double, ByVal offsetY As Double, ByVal point As Double(), ByVal tolerance As Double) As Integer
      Dim x As Double = Math.Cos(angle) * parity * point(0) - Math.Sin(angle) * point(1) + offsetX
      Dim y As Double = Math.Sin(angle) * parity * point(0) + Math.Cos(angle) * point(1) + offsetY
      For i As Integer = 0 To count - 1
        If Distance(x, y, sky(i).X, sky(i).Y) <= tolerance Then Return i
      Next
      Return -1
    End Function

    Private Shared Function Distance(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
      Return Math.Sqrt((x1 - x2) ^ 2 + (y1 - y2) ^ 2)
    End Function

    Private Shared Function ToCollection(ByVal stars As List(Of Star)) As Collection
      Dim result As New Collection
      For Each star As Star In stars
        result.Add(star)
      Next
      Return result
    End Function
  End Class

End Namespace

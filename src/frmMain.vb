' Plate-solves astronomical images by matching star patterns against a prebuilt index, and builds
' that index from a star catalog. GenerateIndex walks the sky in overlapping areas and turns runs
' of four bright catalog stars into shapes made of distance ratios, angles and distances. It
' stores them in a SQL Server Compact file, which SortIndex rewrites in sigma order with lookup
' indexes. SolveImage detects image stars, picks the index file whose field best fits, searches
' three-star then four-star shapes, and confirms each hit with a full solve seeded at the matched
' star. Everything logs through LogMessage, so logfile must be open first.
Imports System.Runtime.InteropServices
Imports System.Data.SqlServerCe
Imports System.Math
Imports System.Data.OleDb
Imports System.IO

Friend Class frmMain
	Inherits System.Windows.Forms.Form

	'API declarations
	Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
	' Milliseconds since the system started, as kernel32's GetTickCount.
	Private Function GetTickCount() As Integer
		Return Environment.TickCount
	End Function
	Private Declare Function BeepAPI Lib "kernel32" Alias "Beep" (ByVal dwFrequency As Integer, ByVal dwMilliseconds As Integer) As Integer

	''' <summary>
	''' Late-bound objects shared across methods: plate is the catalog-only plate used by
	''' GenerateIndex and FindMinimumFov, imagePlate is the plate for the image being solved
	''' (created in GetImageStars and used throughout SolveImage), and logfile is the StreamWriter
	''' that LogMessage writes to, opened by GenerateIndex or SolveImageFile.
	''' </summary>
	Dim plate, imagePlate, logfile

	Private Const AppVersion As Single = 1.5

	Const Rad As Double = 0.0174532925199433 'Conversion degrees to radians (radians = degrees * Rad)
	Const PI As Double = 3.14159265358979

	''' <summary>
	''' Smallest target field in arcminutes per catalog. When the image field is below twice this
	''' value the target field is pinned to it, otherwise it is half the image field, and
	''' ButtonCreateDatabase demands a reference field of at least this plus 6.
	''' </summary>
	Const MinTargetFovGSC As Integer = 8
	Const MinTargetFovUSNOB1 As Integer = 6
	Const MinTargetFovNOMAD As Integer = 6
	Const MinTargetFovUSNOA2_0 As Integer = 6

	''' <summary>
	''' Per-solve tolerances set in SolveImage as the base constants times geometryTolerance;
	''' alphaDeltaThreshold is an absolute window on angles in degrees and sigmaThreshold a relative
	''' window on distance ratios.
	''' </summary>
	Dim alphaDeltaThreshold As Single
	Dim sigmaThreshold As Single

	Private verboseDebug As Boolean = False

	Const iTarget As Integer = 1
	Const jTarget As Integer = 1
	Const kTarget As Integer = 1
	Const lTarget As Integer = 1
	Const RATarget As Single = 20.2
	Const DecTarget As Single = 38.4
	''' <summary>
	''' Fallback star-detection threshold, used when the first detection at 5 finds fewer than 200
	''' stars.
	''' </summary>
	Const pinpointSigma As Single = 2.5
	Const alphaDeltaThresholdBase As Double = 0.1
	Const sigmaThresholdBase As Double = 0.005
	''' <summary>
	''' lastStarScanLimit caps how many fainter stars past the third star are tried as a fourth
	''' star. tailShapeScanLimit caps the valid four-star shapes tried per matched triangle, sets
	''' the over-full count (52 × 10 = 520) at which GenerateIndex lowers the magnitude limit, and
	''' sets how often SolveImage logs progress.
	''' </summary>
	Const lastStarScanLimit As Integer = 100
	Const tailShapeScanLimit As Integer = 10

	Const closeMargin As Short = 2

	''' <summary>
	''' Passed as Max Database Size in every SQL Server Compact connection string; the value is in
	''' megabytes.
	''' </summary>
	Const maxDatabaseSize As Integer = 4090

	''' <summary>
	''' Set by RemoveDuplicateStars and subtracted from the star count by GetImageStars once the
	''' zeroed duplicates have been sorted to the end.
	''' </summary>
	Dim duplicateStarCount As Integer

	''' <summary>
	''' One star pattern. baseToA, baseToB and baseToC are distances from the base star, in pixels
	''' inside GetGeometry and in arcseconds after MakeShape. sigma and sigma2 are baseToB and
	''' baseToC divided by baseToA, and alpha and alpha2 are signed turns in degrees from the
	''' base-to-A direction to the other two. angleA is the base-to-A direction itself, and
	''' baseRA/baseDec mean something only for catalog shapes. Field order matches the Shapes table
	''' columns.
	''' </summary>
	Private Structure myShapeType
		Dim baseRA As Double
		Dim baseDec As Double
		Dim baseToA As Single
		Dim baseToB As Single
		Dim baseToC As Single
		Dim sigma As Single
		Dim alpha As Single
		Dim sigma2 As Single
		Dim alpha2 As Single
		Dim angleA As Single
	End Structure

	''' <summary>
	''' Magnitude holds a catalog magnitude for catalog stars but the raw flux for image stars, so
	''' larger values are brighter for image stars; RA and Dec are filled only for catalog stars.
	''' </summary>
	Private Structure myStarType
		Dim Magnitude As Single '+ve = fainter
		Dim RA As Double
		Dim Dec As Double
		Dim X As Double
		Dim Y As Double
	End Structure

	''' <summary>
	''' Formats degrees or hours as whole units, minutes and seconds separated by spaces, each
	''' truncated, with a leading minus for negatives: 12.5 gives "12 30 0" and -1.25 gives "-1 15
	''' 0". The ByRef argument is not modified.
	''' </summary>
	Public Function DecimalToSexagesimal(ByRef value As Double) As String
		Dim absValue As Double
		Dim returnValue As String

		absValue = Abs(value)

		returnValue = ""
		If value < 0 Then
			returnValue = "-"
		End If
		returnValue = returnValue & Int(absValue) & " "
		absValue = (absValue - Int(absValue)) * 60
		returnValue = returnValue & Int(absValue) & " "
		absValue = (absValue - Int(absValue)) * 60
		returnValue = returnValue & Int(absValue)

		Return returnValue
	End Function

	Function cosdeg(ByVal angle As Double) As Double
		Return Math.Cos(angle * Rad)
	End Function

	Function sindeg(ByVal angle As Double) As Double
		Return Math.Sin(angle * Rad)
	End Function

	''' <summary>
	''' Returns the Atan2 direction in degrees mapped into 0 up to 360, so arctandeg(-1, 0) is 270
	''' rather than -90.
	''' </summary>
	Function arctandeg(ByVal opposite As Double, ByVal adjacent As Double) As Double
		Dim angle As Double
		angle = Math.Atan2(opposite, adjacent) / Rad
		If angle < 0 Then
			angle = angle + 360
		End If
		Return angle
	End Function

	''' <summary>
	''' Returns the area in steradians of the unit-sphere band between two declinations;
	''' GenerateIndex uses it for progress. Each declination becomes a distance from the south pole
	''' (dec + 90). Below 90 that is a polar cap of 2π(1 − cos θ), otherwise it is the whole sphere
	''' minus the cap on the far side. So CalcArea(-90, 0) is 2π and CalcArea(-90, 90) is 4π.
	''' </summary>
	Public Function CalcArea(ByVal startAngle As Double, ByVal endAngle As Double) As Double

		Dim area1 As Double
		Dim area2 As Double
		Dim angle1 As Double
		Dim angle2 As Double

		angle1 = startAngle + 90
		angle2 = endAngle + 90

		If angle1 < 90 Then
			area1 = 2 * PI * (1 - cosdeg(angle1))
		Else
			area1 = (4 * PI) - 2 * PI * (1 - cosdeg(180 - angle1))
		End If

		If angle2 < 90 Then
			area2 = 2 * PI * (1 - cosdeg(angle2))
		Else
			area2 = (4 * PI) - 2 * PI * (1 - cosdeg(180 - angle2))
		End If

		CalcArea = area2 - area1

	End Function

	''' <summary>
	''' Returns the executable's folder with exactly one trailing backslash, so callers append a
	''' file name directly.
	''' </summary>
	Public Function GetEXEPath() As String
		'Method to get path of executable

		If Strings.Right(My.Application.Info.DirectoryPath, 1) = "\" Then
			GetEXEPath = My.Application.Info.DirectoryPath
		Else
			GetEXEPath = My.Application.Info.DirectoryPath & "\"
		End If

	End Function

	''' <summary>
	''' Creation errors are swallowed, so a folder that cannot be created only shows up later when a
	''' file in it is opened.
	''' </summary>
	Public Sub EnsureFolderExists(ByRef path As String)
		'Method to ensure that the specified directory exists
		If Not FolderExists(path) Then
			Try
				Directory.CreateDirectory(path)
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Each call rebuilds the per-user Documents\SkySolve\ path and creates the folder if needed;
	''' the config, log, index and temp files are all placed here.
	''' </summary>
	Public Function GetStorePath() As String
		'Method to tailor the Store path to the specific windows user
		Dim store_path As String
		store_path = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\SkySolve\"

		EnsureFolderExists(store_path)

		GetStorePath = store_path
	End Function

	''' <summary>
	''' Uses GetAttr; any error, such as a missing path, yields False, and a path that exists as a
	''' file also yields False.
	''' </summary>
	Public Function FolderExists(ByRef FolderName As String) As Boolean
		Dim Attr As Short

		Try
			Attr = GetAttr(FolderName)
			FolderExists = ((Attr And FileAttribute.Directory) <> 0)
		Catch
			' Folder does not exist
			FolderExists = False
		End Try
	End Function

	''' <summary>
	''' True for any existing path that is not a directory; any error from GetAttr yields False.
	''' </summary>
	Public Function FileExists(ByRef FileName As String) As Boolean
		Dim Attr As Short

		Try
			Attr = GetAttr(FileName)
			FileExists = ((Attr And FileAttribute.Directory) = 0)
		Catch
			' File does not exist
			FileExists = False
		End Try
	End Function

	''' <summary>
	''' Writes each line to both the log form and logfile and flushes the file, so the log is
	''' complete if the run stops; logfile must already be open, which GenerateIndex and
	''' SolveImageFile arrange before their first call.
	''' </summary>
	Private Sub LogMessage(ByRef message As String)
		fLogForm.TextLog.AppendText(message & Chr(13) & Chr(10))
		fLogForm.TextLog.Update()
		fLogForm.TextLog.ScrollToCaret()

		logfile.WriteLine(message)
		logfile.Flush()
	End Sub

	''' <summary>
	''' Always logs, and pops up a message box only when fileToSolve is empty, that is when
	''' frmMain_Load did not start an unattended solve.
	''' </summary>
	Private Sub ShowMessage(ByRef message As String)
		LogMessage(message)
		If fileToSolve = "" Then
			MsgBox(message)
		End If
	End Sub

	Private Sub DumpStar(ByRef star As myStarType)
		Call LogMessage("Star Magnitude = " & star.Magnitude)
		Call LogMessage("Star RA        = " & star.RA)
		Call LogMessage("Star Dec       = " & star.Dec)
		Call LogMessage("Star X         = " & star.X)
		Call LogMessage("Star Y         = " & star.Y)
	End Sub

	Private Sub DumpStarQuad(ByRef starA As myStarType, ByRef starB As myStarType, ByRef starC As myStarType, ByRef starD As myStarType)
		Call LogMessage("Star Magnitude = " & starA.Magnitude & ", " & starB.Magnitude & ", " & starC.Magnitude & ", " & starD.Magnitude)
		Call LogMessage("Star RA        = " & starA.RA & ", " & starB.RA & ", " & starC.RA & ", " & starD.RA)
		Call LogMessage("Star Dec       = " & starA.Dec & ", " & starB.Dec & ", " & starC.Dec & ", " & starD.Dec)
		Call LogMessage("Star X         = " & starA.X & ", " & starB.X & ", " & starC.X & ", " & starD.X)
		Call LogMessage("Star Y         = " & starA.Y & ", " & starB.Y & ", " & starC.Y & ", " & starD.Y)
	End Sub

	Private Sub DumpShape(ByRef shape As myShapeType)
		Call LogMessage("Shape baseRA =" & shape.baseRA)
		Call LogMessage("Shape baseDec=" & shape.baseDec)
		Call LogMessage("Shape baseToA=" & shape.baseToA)
		Call LogMessage("Shape baseToB=" & shape.baseToB)
		Call LogMessage("Shape baseToC=" & shape.baseToC)
		Call LogMessage("Shape alpha  =" & shape.alpha)
		Call LogMessage("Shape sigma  =" & shape.sigma)
		Call LogMessage("Shape alpha2 =" & shape.alpha2)
		Call LogMessage("Shape sigma2 =" & shape.sigma2)
		Call LogMessage("Shape angleA =" & shape.angleA)
	End Sub

	''' <summary>
	''' Logs image and reference shapes side by side with the relative difference of each distance
	''' and ratio. For alpha and alpha2 it prints the difference of absolute values, and for angleA
	''' the reference minus image direction, wrapped once toward 0 to 360.
	''' </summary>
	Private Sub DumpShapePair(ByRef shapeA As myShapeType, ByRef shapeB As myShapeType)
		Dim diff As Single

		Call LogMessage("Shape baseRA =" & shapeA.baseRA & ", " & shapeB.baseRA & " (" & DecimalToSexagesimal(shapeB.baseRA) & ")")
		Call LogMessage("Shape baseDec=" & shapeA.baseDec & ", " & shapeB.baseDec & " (" & DecimalToSexagesimal(shapeB.baseDec) & ")")
		Call LogMessage("Shape baseToA=" & shapeA.baseToA & ", " & shapeB.baseToA & " = " & Abs(shapeA.baseToA - shapeB.baseToA) / shapeA.baseToA)
		Call LogMessage("Shape baseToB=" & shapeA.baseToB & ", " & shapeB.baseToB & " = " & Abs(shapeA.baseToB - shapeB.baseToB) / shapeA.baseToB)
		Call LogMessage("Shape baseToC=" & shapeA.baseToC & ", " & shapeB.baseToC & " = " & Abs(shapeA.baseToC - shapeB.baseToC) / shapeA.baseToC)
		Call LogMessage("Shape alpha  =" & shapeA.alpha & ", " & shapeB.alpha & " = " & Abs(shapeA.alpha) - Abs(shapeB.alpha))
		Call LogMessage("Shape sigma  =" & shapeA.sigma & ", " & shapeB.sigma & " = " & Abs(shapeA.sigma - shapeB.sigma) / shapeA.sigma)
		Call LogMessage("Shape alpha2 =" & shapeA.alpha2 & ", " & shapeB.alpha2 & " = " & Abs(shapeA.alpha2) - Abs(shapeB.alpha2))
		Call LogMessage("Shape sigma2 =" & shapeA.sigma2 & ", " & shapeB.sigma2 & " = " & Abs(shapeA.sigma2 - shapeB.sigma2) / shapeA.sigma2)
		diff = shapeB.angleA - shapeA.angleA
		If diff > 360 Then
			diff = diff - 360
		ElseIf diff < 0 Then
			diff = diff + 360
		End If
		Call LogMessage("Shape angleA =" & shapeA.angleA & ", " & shapeB.angleA & " = " & diff)
	End Sub

	''' <summary>
	''' The dialog result is not branched on: whatever SelectedPath holds when the dialog closes is
	''' returned, starting from initialPath.
	''' </summary>
	Private Function BrowseForDirectory(ByRef promptString As String, ByRef initialPath As String) As String
		'Method to browse for a folder
		Dim newPath As String

		Dim browseFolder As New FolderBrowserDialog()
		With browseFolder
			.RootFolder = Environment.SpecialFolder.Desktop
			.SelectedPath = initialPath
			.Description = promptString
			If .ShowDialog() = DialogResult.OK Then
			End If
			newPath = .SelectedPath
		End With

		BrowseForDirectory = newPath

	End Function

	''' <summary>
	''' Shows an open-file dialog through the late-bound UserAccounts.CommonDialog object and
	''' returns the chosen file name.
	''' </summary>
	Public Function BrowseForFile(ByRef startPath As String) As String

		Dim commonDialog
		Dim filter As String

		'Set the filter
		filter = "All Files|*.*"

		'Set form properties and display form
		commonDialog = CreateObject("UserAccounts.CommonDialog")
		commonDialog.Filter = filter
		commonDialog.InitialDir = startPath
		commonDialog.Flags = &H80000 Or &H8 Or &H4

		commonDialog.ShowOpen()

		'Obtain the name of the selected file
		BrowseForFile = commonDialog.FileName

		'Cleanup
		commonDialog = Nothing

	End Function

	''' <summary>
	''' Sets defaults first, then overrides them from config.ini in the store folder. Each line is
	''' keyword,value as written by SaveConfig. Unknown keywords are skipped, only the text before a
	''' second comma is kept, and a line with no comma fails at words(1). CInt and CSng throw on
	''' text that is not numeric.
	''' </summary>
	Public Sub LoadConfig()
		Dim iniLine As String
		Dim keyword As String
		Dim value As String

		Dim iniFilename As String = GetStorePath() & "config.ini"

		'First set up the defaults
		timeLimit = 600
		distanceThreshold = 0.01
		geometryTolerance = 1.0

		lastPath = "C:\"
		catalogPath = "C:\"

		' Catalog code 3 is the one this form labels GSC; code 5 is the one it labels USNO A2.0.
		catalogType = 3
		lowDec = -90
		highDec = 90

		If FileExists(iniFilename) Then
			'Open the ini file
			Dim oTextReader As IO.StreamReader = _
				IO.File.OpenText(iniFilename)
			iniLine = oTextReader.ReadLine()
			While Not iniLine Is Nothing
				Dim words() As String = Split(iniLine, ",")

				keyword = words(0)
				value = words(1)
				Select Case keyword
					Case "timeLimit"
						timeLimit = CInt(value)
					Case "distanceThreshold"
						distanceThreshold = CSng(value)
					Case "geometryTolerance"
						geometryTolerance = CSng(value)
					Case "lastPath"
						lastPath = value
					Case "catalogPath"
						catalogPath = value
					Case "lowDec"
						lowDec = CSng(value)
					Case "highDec"
						highDec = CSng(value)
					Case "catalogType"
						catalogType = CInt(value)
				End Select

				iniLine = oTextReader.ReadLine()
			End While

			oTextReader.Close()
		End If
	End Sub

	''' <summary>
	''' Maps the combo selection to a catalog code and minimum target field (index 0 to 3, index 1
	''' to 5; any other index keeps the current code). It then overwrites config.ini with the same
	''' keywords that LoadConfig reads.
	''' </summary>
	Public Sub SaveConfig()
		Dim iniFilename As String
		If ComboBoxCatalog.SelectedIndex = 0 Then
			catalogType = 3
			minTargetFov = MinTargetFovGSC
		ElseIf ComboBoxCatalog.SelectedIndex = 1 Then
			catalogType = 5
			minTargetFov = MinTargetFovUSNOA2_0
		End If

		iniFilename = GetStorePath() & "config.ini"
		Dim oTextWriter As IO.StreamWriter = _
			IO.File.CreateText(iniFilename)

		oTextWriter.WriteLine("timeLimit," & timeLimit)
		oTextWriter.WriteLine("distanceThreshold," & distanceThreshold)
		oTextWriter.WriteLine("geometryTolerance," & geometryTolerance)
		oTextWriter.WriteLine("lastPath," & lastPath)
		oTextWriter.WriteLine("catalogPath," & catalogPath)
		oTextWriter.WriteLine("lowDec," & lowDec)
		oTextWriter.WriteLine("highDec," & highDec)
		oTextWriter.WriteLine("catalogType," & catalogType)

		oTextWriter.Flush()
		oTextWriter.Close()
	End Sub

	''' <summary>
	''' Asks the shared catalog plate for stars around the given centre down to maxMag. The field
	''' size comes from the scale already set on plate, not from targetFov. On failure starCount is
	''' 0; on success the caller reads the stars from plate.catalogstars.
	''' </summary>
	Private Sub GetCatalogStars(ByRef starCount As Integer, ByRef targetRA As Double, ByRef targetDec As Double, ByRef targetFov As Single, ByRef maxMag As Short)
		On Error Resume Next

		plate.rightascension = targetRA
		plate.declination = targetDec
		plate.CatalogMaximumMagnitude = maxMag

		If Not (plate.FindCatalogStars) Then
			starCount = 0
			Exit Sub
		End If

		On Error GoTo 0

		starCount = plate.catalogstars.count

	End Sub

	''' <summary>
	''' Detects stars in the image at imagePath and returns them in imageStarArray(1..starCount),
	''' brightest first with near-duplicates removed. It also returns the image scale in arcseconds
	''' per pixel and the shorter field side in arcminutes. Each call replaces imagePlate with a new
	''' plate and leaves the image attached for SolveImage, and every early exit leaves starCount at
	''' 0.
	''' </summary>
	Private Sub GetImageStars(ByRef starCount As Integer, ByRef imageStarArray() As myStarType, ByRef imageScale As Single, ByRef imageFov As Single, ByRef imagePath As String, sigma As Single)
		Dim focalLength As Single

		Dim fullWidthHalfMax As Double
		Dim starDiameter As Double

		Dim pixelSizeX As Single
		Dim pixelSizeY As Single

		Dim imageScaleX As Single
		Dim imageScaleY As Single

		Dim starSearchSuccess As Boolean
		Dim i As Short
		Dim imageStars

		starCount = 0

		Try
			imagePlate = CreateObject("PinPoint.Plate")
		Catch
			ShowMessage("SkySolve requires the Full (paid) version of PinPoint")
			Exit Sub
		End Try

		' The minimum target field is reset from the catalog here as well, because SolveImage
		' reads minTargetFov right after this call.
		imagePlate.Catalog = catalogType

		If catalogType = 3 Then
			minTargetFov = MinTargetFovGSC
		ElseIf catalogType = 5 Then
			minTargetFov = MinTargetFovUSNOA2_0
		Else
			ShowMessage("Unknown catalog type - aborting")
			Exit Sub
		End If
		imagePlate.CatalogPath = catalogPath
		imagePlate.SigmaAboveMean = sigma
		imagePlate.Attachfits(imagePath)

		Try
			pixelSizeX = imagePlate.ReadFITSValue("XPIXSZ")
			pixelSizeY = imagePlate.ReadFITSValue("YPIXSZ")
		Catch
			ShowMessage("Unable to determine image scale. Requires pixel size header keywords (XPIXSZ, YPIXSZ)")
			Exit Sub
		End Try
		If pixelSizeX = 0 Then
			ShowMessage("Unable to determine image scale. CCD Pixel size header keyword (XPIXSZ) reported as zero")
			Exit Sub
		End If
		If pixelSizeY = 0 Then
			ShowMessage("Unable to determine image scale. CCD Pixel size header keyword (YPIXSZ) reported as zero")
			Exit Sub
		End If
		Try
			focalLength = imagePlate.ReadFITSValue("FOCALLEN")
		Catch
			ShowMessage("Unable to determine image scale. Requires focal length header keyword (FOCALLEN)")
			Exit Sub
		End Try
		If focalLength = 0 Then
			ShowMessage("Unable to determine image scale. Focal length header keyword (FOCALLEN) reported as zero")
			Exit Sub
		End If

		' 206.265 converts pixel size in microns over focal length in millimetres into arcseconds;
		' 9 µm pixels at 1000 mm give 1.856 arcsec per pixel.
		imageScaleX = 206.265 * pixelSizeX / focalLength 'arcsecs per pixel horiz
		imageScaleY = 206.265 * pixelSizeY / focalLength

		' The field is the shorter image side in arcminutes: 1536 rows at 1.856 arcsec per pixel
		' is about 47.5.
		imageFov = (imageScaleY * imagePlate.Rows) / 60 'arcmins vert
		If (imageScaleX * imagePlate.Columns) / 60 < imageFov Then 'Take the smaller of the 2 fovs
			imageFov = (imageScaleX * imagePlate.Columns) / 60 'arcmins horiz
		End If

		' One averaged scale is forced on both axes, so shapes measured in pixels convert to
		' arcseconds with a single factor.
		imageScale = (imageScaleX + imageScaleY) / 2 'arcsecs per pixel
		Call LogMessage("Image scale = " & imageScale)

		imagePlate.ArcsecPerPixelHoriz = imageScale
		imagePlate.ArcsecPerPixelVert = imageScale

		' Exceptions from the search are swallowed; starSearchSuccess stays False and the failure
		' branch below handles it.
		Try
			starSearchSuccess = imagePlate.FindImageStars
		Catch
		End Try

		If Not (starSearchSuccess) Then
			Call LogMessage("Error getting image stars")
			starCount = 0
			Exit Sub
		End If

		fullWidthHalfMax = imagePlate.FullWidthHalfMax
		' The minimum star size is 0.8 of the measured FWHM clamped to 2..8 pixels, so FWHM 5
		' gives 4 and FWHM 12 gives 8. Only a size above 2 triggers a second search, and FWHM is
		' re-read afterwards because it sets the duplicate separation.
		starDiameter = fullWidthHalfMax * 0.8
		If starDiameter < 2 Then
			starDiameter = 2
		ElseIf starDiameter > 8 Then
			starDiameter = 8
		End If

		'If the min star size needs raising then reset it and retry the image star search
		If starDiameter > 2 Then
			Call LogMessage("Star count on image before setting min star size = " & imagePlate.imagestars.count)
			Call LogMessage("Setting image min star diameter to " & starDiameter)
			imagePlate.MinimumStarSize = starDiameter

			Try
				starSearchSuccess = imagePlate.FindImageStars
			Catch
			End Try

			If Not (starSearchSuccess) Then
				Call LogMessage("Error getting image stars")
				starCount = 0
				Exit Sub
			End If

			fullWidthHalfMax = imagePlate.FullWidthHalfMax
		End If

		starCount = imagePlate.imagestars.count
		Call LogMessage("Star count on image = " & starCount)

		' Elements run 0..starCount and only 1..starCount are filled.
		ReDim imageStarArray(starCount)

		imageStars = imagePlate.imagestars

		'Get the image stars (*flux/magnitude, ra, dec, X, Y*)
		For i = 1 To starCount
			' Raw flux goes into the Magnitude field, so for image stars a larger value means
			' brighter.
			imageStarArray(i).Magnitude = imageStars(i).RawFlux 'Image star flux
			imageStarArray(i).X = imageStars(i).X 'Image star X-coordinate
			imageStarArray(i).Y = imageStars(i).Y 'Image star Y-coordinate
		Next i

		Call LogMessage("Image star count total = " & starCount)

		' Sorting by X puts neighbours next to each other for RemoveDuplicateStars, which gives
		' disqualified stars a flux of 0. The descending flux sort then moves them behind every
		' star with positive flux, and cutting the count by duplicateStarCount drops them, so the
		' three steps must stay in this order.
		SortStarArrayXCoord(imageStarArray, starCount)

		' Stars closer than two FWHM in both X and Y are treated as one.
		RemoveDuplicateStars(imageStarArray, starCount, fullWidthHalfMax * 2)

		SortStarArrayReverse(imageStarArray, starCount)

		starCount = starCount - duplicateStarCount

		Call LogMessage("Image star count after duplicate removal = " & starCount)
	End Sub

	''' <summary>
	''' Partitions List(min..max) on X around a randomly chosen pivot, moving a hole between lo and
	''' hi instead of swapping pairs.
	''' </summary>
	Private Sub QuicksortStarArrayXCoord(ByRef List() As myStarType, ByRef min As Integer, ByRef max As Integer)
		' Recursive procedure to sort  part of the array 
		' with limits Min and Max.
		Dim lo As Integer, hi As Integer
		Dim pivotIndex As Integer
		Dim pivot As myStarType

		If min >= max Then Exit Sub

		' Pick the dividing value.
		pivotIndex = Int((max - min + 1) * Rnd() + min)
		' Rnd() is below 1, so the index lands in min..max; the clamp guards the top end.
		If pivotIndex > max Then pivotIndex = max

		pivot = List(pivotIndex)
		List(pivotIndex) = List(min)

		lo = min
		hi = max
		Do
			' Look down from hi for a value < pivot.
			Do While List(hi).X >= pivot.X
				hi = hi - 1
				If hi <= lo Then Exit Do
			Loop
			If hi <= lo Then
				List(lo) = pivot
				Exit Do
			End If

			' Swap the lo and hi values.
			List(lo) = List(hi)

			' Look up from lo for a value > pivot.
			lo = lo + 1
			Do While List(lo).X < pivot.X
				lo = lo + 1
				If lo >= hi Then Exit Do
			Loop
			If lo >= hi Then
				lo = hi
				List(hi) = pivot
				Exit Do
			End If

			' Swap the lo and hi values.
			List(hi) = List(lo)
		Loop

		' Recursively sort the lower and upper subLists.
		QuicksortStarArray(List, min, lo - 1)
		QuicksortStarArray(List, lo + 1, max)
	End Sub

	''' <summary>
	''' Exchange sort of source(1..maxElement) into ascending X, with O(n²) comparisons; element 0
	''' is not touched.
	''' </summary>
	Private Sub SortStarArrayXCoord(ByRef source() As myStarType, ByRef maxElement As Integer)
		Dim i As Integer
		Dim j As Integer
		Dim temp As myStarType

		For i = 1 To maxElement - 1
			For j = i + 1 To maxElement
				If source(i).X > source(j).X Then
					temp = source(i)
					source(i) = source(j)
					source(j) = temp
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Walks the X-sorted stars and compares each with the last kept star; a star within minDist of
	''' it in both X and Y is a duplicate. The fainter of the pair gets a flux of 0, the brighter
	''' becomes the new reference, and each duplicate adds one to duplicateStarCount. Stars are not
	''' removed here; GetImageStars drops them after re-sorting.
	''' </summary>
	Private Sub RemoveDuplicateStars(ByRef List() As myStarType, ByVal imageStarCount As Integer, ByVal minDist As Single)
		Dim i As Integer
		Dim lastX As Single
		Dim lastY As Single
		Dim lastNum As Single

		lastX = List(0).X
		lastY = List(0).Y
		lastNum = 0

		Call LogMessage("Removing duplicate stars with a separation of < " & minDist & " pixels")

		duplicateStarCount = 0
		For i = 1 To imageStarCount
			If Abs(List(i).X - lastX) < minDist And Abs(List(i).Y - lastY) < minDist Then
				' Magnitude holds flux here, so the larger value is the brighter star.
				If List(lastNum).Magnitude > List(i).Magnitude Then 'Brighter than current star
					List(i).Magnitude = 0 'Disqualify the fainter (current) star
				Else
					List(lastNum).Magnitude = 0 'Disqualify the fainter (last bright) star
					lastX = List(i).X 'Keep the X-coord of the brighter star
					lastY = List(i).Y 'Keep the Y-coord of the brighter star
					lastNum = i
				End If
				duplicateStarCount = duplicateStarCount + 1
			Else
				lastX = List(i).X
				lastY = List(i).Y
				lastNum = i
			End If
		Next
	End Sub

	''' <summary>
	''' Writes one X,Y,Magnitude line for each of stars 1..imageStarCount to a file in the store
	''' folder, overwriting it.
	''' </summary>
	Private Sub SaveStarList(ByRef List() As myStarType, ByRef imageStarCount As Integer, ByRef filename As String)
		Dim i As Integer

		Dim file As New StreamWriter(GetStorePath() & filename)

		For i = 1 To imageStarCount
			file.WriteLine(List(i).X & "," & List(i).Y & "," & List(i).Magnitude)
		Next

		file.Close()
	End Sub

	''' <summary>
	''' Exchange sort into descending Magnitude; for image stars, which carry flux, that puts the
	''' brightest first and the zeroed duplicates last.
	''' </summary>
	Private Sub SortStarArrayReverse(ByRef source() As myStarType, ByRef maxElement As Integer)
		Dim i As Integer
		Dim j As Integer
		Dim temp As myStarType

		For i = 1 To maxElement - 1
			For j = i + 1 To maxElement
				If source(i).Magnitude < source(j).Magnitude Then
					temp = source(i)
					source(i) = source(j)
					source(j) = temp
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Sorts List(min..max) into ascending Magnitude, so catalog stars come out brightest first.
	''' The pivot is copied out, leaving a hole at min. hi scans down for a smaller value to fill
	''' the hole, then lo scans up for a value at least the pivot to fill the new hole at hi. When
	''' they meet the pivot drops into the last hole, and each side is sorted recursively.
	''' </summary>
	Private Sub QuicksortStarArray(ByRef List() As myStarType, ByRef min As Integer, ByRef max As Integer)
		' Recursive procedure to sort  part of the array 
		' with limits Min and Max.
		Dim lo As Integer, hi As Integer
		Dim pivotIndex As Integer
		Dim pivot As myStarType

		If min >= max Then Exit Sub

		' Pick the dividing value.
		pivotIndex = Int((max - min + 1) * Rnd() + min)
		' With min 1, max 52 and Rnd 0.5 the pivot index is Int(52 × 0.5 + 1) = 27; the clamp
		' keeps the index inside the range at the top end.
		If pivotIndex > max Then pivotIndex = max

		pivot = List(pivotIndex)
		List(pivotIndex) = List(min)

		lo = min
		hi = max
		Do
			' Look down from hi for a value < pivot.
			Do While List(hi).Magnitude >= pivot.Magnitude
				hi = hi - 1
				If hi <= lo Then Exit Do
			Loop
			If hi <= lo Then
				List(lo) = pivot
				Exit Do
			End If

			' Swap the lo and hi values.
			List(lo) = List(hi)

			' Look up from lo for a value > pivot.
			lo = lo + 1
			Do While List(lo).Magnitude < pivot.Magnitude
				lo = lo + 1
				If lo >= hi Then Exit Do
			Loop
			If lo >= hi Then
				lo = hi
				List(hi) = pivot
				Exit Do
			End If

			' Swap the lo and hi values.
			List(hi) = List(lo)
		Loop

		' Recursively sort the lower and upper subLists.
		QuicksortStarArray(List, min, lo - 1)
		QuicksortStarArray(List, lo + 1, max)
	End Sub

	''' <summary>
	''' Uses the same ascending-Magnitude comparison and hole partition as QuicksortStarArray and
	''' recurses into it.
	''' </summary>
	Private Sub QuicksortStarArrayReverse(ByRef List() As myStarType, ByRef min As Integer, ByRef max As Integer)
		' Recursive procedure to sort  part of the array 
		' with limits Min and Max.
		Dim lo As Integer, hi As Integer
		Dim pivotIndex As Integer
		Dim pivot As myStarType

		If min >= max Then Exit Sub

		' Pick the dividing value.
		pivotIndex = Int((max - min + 1) * Rnd() + min)

		pivot = List(pivotIndex)
		List(pivotIndex) = List(min)

		lo = min
		hi = max
		Do
			' Look down from hi for a value < pivot.
			Do While List(hi).Magnitude >= pivot.Magnitude
				hi = hi - 1
				If hi <= lo Then Exit Do
			Loop
			If hi <= lo Then
				List(lo) = pivot
				Exit Do
			End If

			' Swap the lo and hi values.
			List(lo) = List(hi)

			' Look up from lo for a value > pivot.
			lo = lo + 1
			Do While List(lo).Magnitude < pivot.Magnitude
				lo = lo + 1
				If lo >= hi Then Exit Do
			Loop
			If lo >= hi Then
				lo = hi
				List(hi) = pivot
				Exit Do
			End If

			' Swap the lo and hi values.
			List(hi) = List(lo)
		Loop

		' Recursively sort the lower and upper subLists.
		QuicksortStarArray(List, min, lo - 1)
		QuicksortStarArray(List, lo + 1, max)
	End Sub

	''' <summary>
	''' Unlike Math.Sign, zero maps to 1, so multiplying by Sign never zeroes a value and an alpha
	''' of 0 is treated as positive when shapes are folded.
	''' </summary>
	Private Function Sign(ByRef X As Single) As Short
		If X = 0 Then
			Sign = 1
		Else
			Sign = CShort(System.Math.Sign(X))
		End If
	End Function

	''' <summary>
	''' Returns the direction of (X, Y) in degrees measured from +Y toward -X: (0, 1) gives 0, (-1,
	''' 0) gives 90, (0, -1) gives 180, (1, 0) gives 270 and (1, 1) gives 315. When |Y| is below
	''' 0.0001 the angle is taken as 90 before the X &gt; 0 flip.
	''' </summary>
	Public Function CalcAngle(ByRef X As Single, ByRef Y As Single) As Single
		'calculates the angle from pos vert axis , while up is 0 degrees right is 90 etc.  get range of 0 to 359.99999
		Dim angleA As Single

		If Abs(Y) < 0.0001 Then
			angleA = PI / 2
		Else
			angleA = System.Math.Abs(System.Math.Atan(X / Y))
			If Y < 0 Then
				angleA = PI - angleA
			End If
		End If
		If X > 0 Then
			angleA = PI * 2 - angleA
		End If

		Return angleA / Rad

	End Function

	''' <summary>
	''' Measures three stars from a common star, giving distances in the input units and directions
	''' via CalcAngle. alpha and alpha2 are the turns from the first star's direction to the second
	''' and third, wrapped into -180..180. angleA is the first star's direction, which later gives
	''' the image rotation.
	''' </summary>
	Public Sub GetGeometry(ByRef commonX As Double, ByRef commonY As Double, ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef X3 As Double, ByRef Y3 As Double, ByRef dist_common_1 As Single, ByRef dist_common_2 As Single, ByRef dist_common_3 As Single, ByRef alpha As Single, ByRef alpha2 As Single, ByRef angleA As Single)
		Dim deltaX1 As Single
		Dim deltaY1 As Single
		Dim deltaX2 As Single
		Dim deltaY2 As Single
		Dim deltaX3 As Single
		Dim deltaY3 As Single
		Dim angle2 As Single
		Dim angle3 As Single

		deltaX1 = X1 - commonX
		deltaY1 = Y1 - commonY
		deltaX2 = X2 - commonX
		deltaY2 = Y2 - commonY
		deltaX3 = X3 - commonX
		deltaY3 = Y3 - commonY

		dist_common_1 = Math.Sqrt((deltaX1 ^ 2) + (deltaY1 ^ 2))
		dist_common_2 = Math.Sqrt((deltaX2 ^ 2) + (deltaY2 ^ 2))
		dist_common_3 = Math.Sqrt((deltaX3 ^ 2) + (deltaY3 ^ 2))

		angleA = CalcAngle(deltaX1, deltaY1)
		angle2 = CalcAngle(deltaX2, deltaY2)
		angle3 = CalcAngle(deltaX3, deltaY3)

		alpha = angleA - angle2
		alpha2 = angleA - angle3

		' Both directions lie in 0..360, so the difference lies in -360..360 and one wrap
		' suffices. VB Mod keeps the sign of the dividend, so 200 becomes -160 and -200 becomes
		' 160.
		If alpha > 180 Then
			alpha = (alpha Mod 360) - 360
		ElseIf alpha < (-180) Then
			alpha = (alpha Mod 360) + 360
		End If
		If alpha2 > 180 Then
			alpha2 = (alpha2 Mod 360) - 360
		ElseIf alpha2 < (-180) Then
			alpha2 = (alpha2 Mod 360) + 360
		End If

		If angleA > 360 Then
			angleA = angleA - 360
		ElseIf angleA < 0 Then
			angleA = angleA + 360
		End If
	End Sub

	''' <summary>
	''' Two-star version of GetGeometry: it gives the distances from the common star and the signed
	''' turn alpha from the first direction to the second, wrapped the same way.
	''' </summary>
	Public Sub GetGeometry3(ByRef commonX As Double, ByRef commonY As Double, ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef dist_common_1 As Single, ByRef dist_common_2 As Single, ByRef alpha As Single)
		Dim deltaX1 As Single
		Dim deltaY1 As Single
		Dim deltaX2 As Single
		Dim deltaY2 As Single
		Dim angle1 As Single
		Dim angle2 As Single

		deltaX1 = X1 - commonX
		deltaY1 = Y1 - commonY
		deltaX2 = X2 - commonX
		deltaY2 = Y2 - commonY

		dist_common_1 = Math.Sqrt((deltaX1 ^ 2) + (deltaY1 ^ 2))
		dist_common_2 = Math.Sqrt((deltaX2 ^ 2) + (deltaY2 ^ 2))

		angle1 = CalcAngle(deltaX1, deltaY1)
		angle2 = CalcAngle(deltaX2, deltaY2)

		alpha = angle1 - angle2

		If alpha > 180 Then
			alpha = (alpha Mod 360) - 360
		ElseIf alpha < (-180) Then
			alpha = (alpha Mod 360) + 360
		End If
	End Sub

	Public Function GetDistance(ByVal Ax As Double, ByVal Ay As Double, ByVal Bx As Double, ByVal By As Double) As Double
		Return Math.Sqrt((Ax - Bx) ^ 2 + (Ay - By) ^ 2)
	End Function

	''' <summary>
	''' Builds a four-star shape with star1 as base. All three distances must exceed 10 in the
	''' stars' X/Y units, otherwise it returns False with shape4 half filled. Ratios come from the
	''' pixel distances, and the distances are then scaled by aspp to arcseconds so that index and
	''' image shapes compare in sky units. For example, 100, 150 and 200 pixels at 1.5 arcsec per
	''' pixel give sigma 1.5, sigma2 2 and baseToA 150.
	''' </summary>
	Private Function MakeShape(ByRef shape4 As myShapeType, ByRef star1 As myStarType, ByRef star2 As myStarType, ByRef star3 As myStarType, ByRef star4 As myStarType, ByVal aspp As Single) As Boolean
		shape4.baseRA = star1.RA
		shape4.baseDec = star1.Dec

		GetGeometry(star1.X, star1.Y, star2.X, star2.Y, star3.X, star3.Y, star4.X, star4.Y, shape4.baseToA, shape4.baseToB, shape4.baseToC, shape4.alpha, shape4.alpha2, shape4.angleA)

		'range check distBA, distBC, distBZ
		If shape4.baseToA > 10 And shape4.baseToB > 10 And shape4.baseToC > 10 Then
			'shape is valid so get ratios
			shape4.sigma = shape4.baseToB / shape4.baseToA
			shape4.sigma2 = shape4.baseToC / shape4.baseToA
			MakeShape = True
		Else
			MakeShape = False
			Exit Function
		End If


		shape4.baseToA = Abs(shape4.baseToA) * aspp
		shape4.baseToB = Abs(shape4.baseToB) * aspp
		shape4.baseToC = Abs(shape4.baseToC) * aspp

	End Function

	''' <summary>
	''' Three-star version of MakeShape, with the same 10-unit minimum on both distances, sigma =
	''' baseToB / baseToA and scaling by aspp. sigma2, alpha2, baseToC, angleA and the base position
	''' keep whatever shape4 held before.
	''' </summary>
	Private Function MakeShape3(ByRef shape4 As myShapeType, ByRef star1 As myStarType, ByRef star2 As myStarType, ByRef star3 As myStarType, ByVal aspp As Single) As Boolean
		GetGeometry3(star1.X, star1.Y, star2.X, star2.Y, star3.X, star3.Y, shape4.baseToA, shape4.baseToB, shape4.alpha)

		'range check distBA, distBC
		If shape4.baseToA > 10 And shape4.baseToB > 10 Then
			'shape is valid so get ratios
			shape4.sigma = shape4.baseToB / shape4.baseToA
			MakeShape3 = True
		Else
			MakeShape3 = False
			Exit Function
		End If


		shape4.baseToA = Abs(shape4.baseToA) * aspp
		shape4.baseToB = Abs(shape4.baseToB) * aspp

	End Function

	''' <summary>
	''' Accepts two four-star shapes only if three tests pass. alpha2 must agree within
	''' alphaDeltaThreshold, with shape4a's alpha2 negated when the alpha signs differ. baseToA must
	''' differ by less than distanceThreshold relative, and the three relative distance errors must
	''' be within a factor of 2 of each other. Each Exit Function returns the default False.
	''' </summary>
	Private Function CompareShapes(ByRef shape4a As myShapeType, ByRef shape4b As myShapeType) As Boolean
		Dim signAlpha As Short
		Dim foundMatch As Boolean = False
		Dim distAratio As Single
		Dim distBratio As Single
		Dim distCratio As Single

		If Sign(shape4a.alpha) = Sign(shape4b.alpha) Then
			signAlpha = 1
		Else
			signAlpha = -1
		End If

		If Abs(signAlpha * shape4a.alpha2 - shape4b.alpha2) < alphaDeltaThreshold Then

			If Abs(shape4a.baseToA - shape4b.baseToA) / shape4a.baseToA < distanceThreshold Then
				'Check B and C for sanity
				distAratio = Abs(shape4a.baseToA - shape4b.baseToA) / shape4a.baseToA
				distBratio = Abs(shape4a.baseToB - shape4b.baseToB) / shape4a.baseToB
				distCratio = Abs(shape4a.baseToC - shape4b.baseToC) / shape4a.baseToC
				If distAratio > distBratio Then
					' With errors of 0.004 for A and 0.009 for B the ratio is 2.25, so the match
					' is dropped.
					If distAratio / distBratio > 2 Then
						Call LogMessage("Match aborted, distA/distB = " & distAratio / distBratio)
						Exit Function
					End If
				Else
					If distBratio / distAratio > 2 Then
						Call LogMessage("Match aborted, distB/distA = " & distBratio / distAratio)
						Exit Function
					End If
				End If
				If distAratio > distCratio Then
					If distAratio / distCratio > 2 Then
						Call LogMessage("Match aborted, distA/distC = " & distAratio / distCratio)
						Exit Function
					End If
				Else
					If distCratio / distAratio > 2 Then
						Call LogMessage("Match aborted, distC/distA = " & distCratio / distAratio)
						Exit Function
					End If
				End If
				If distBratio > distCratio Then
					If distBratio / distCratio > 2 Then
						Call LogMessage("Match aborted, distB/distC = " & distBratio / distCratio)
						Exit Function
					End If
				Else
					If distCratio / distBratio > 2 Then
						Call LogMessage("Match aborted, distC/distB = " & distCratio / distBratio)
						Exit Function
					End If
				End If

				foundMatch = True

			End If

		End If

		CompareShapes = foundMatch
	End Function

	''' <summary>
	''' Accepts two three-star shapes when baseToA differs by less than distanceThreshold relative
	''' and the A and B relative errors are within a factor of 2 of each other; alpha is not
	''' compared.
	''' </summary>
	Private Function CompareShapes3(ByRef shape4a As myShapeType, ByRef shape4b As myShapeType) As Boolean
		Dim foundMatch As Boolean = False
		Dim distAratio As Single
		Dim distBratio As Single

		If Abs(shape4a.baseToA - shape4b.baseToA) / shape4a.baseToA < distanceThreshold Then
			'Check B for sanity
			distAratio = Abs(shape4a.baseToA - shape4b.baseToA) / shape4a.baseToA
			distBratio = Abs(shape4a.baseToB - shape4b.baseToB) / shape4a.baseToB
			If distAratio > distBratio Then
				If distAratio / distBratio > 2 Then
					If verboseDebug Then
						Call LogMessage("Match3 aborted, distA/distB = " & distAratio / distBratio)
					End If
					Exit Function
				End If
			Else
				If distBratio / distAratio > 2 Then
					If verboseDebug Then
						Call LogMessage("Match3 aborted, distB/distA = " & distBratio / distAratio)
					End If
					Exit Function
				End If
			End If

			foundMatch = True

		Else
			If verboseDebug Then
				Call LogMessage("Match3 aborted, baseToA ratio = " & Abs(shape4a.baseToA - shape4b.baseToA) / shape4a.baseToA)
			End If
		End If

		CompareShapes3 = foundMatch
	End Function

	''' <summary>
	''' Looks up a four-star image shape in the index through selectCMD, whose ten parameters must
	''' stay in the order the query declares them. Each window is built around the image values:
	''' sigma and sigma2 relative by sigmaThreshold, baseToA relative by distanceThreshold, and
	''' alpha and alpha2 absolute by alphaDeltaThreshold. Only the first row returned is copied into
	''' matchedShape.
	''' </summary>
	Private Function LookupShape(ByRef shape3 As myShapeType, ByRef matchedShape As myShapeType, ByRef selectCMD As SqlCeCommand) As Boolean
		Dim signAlpha As Integer
		Dim foundMatch As Boolean = False

		Dim lowerAlpha As Single
		Dim upperAlpha As Single

		Dim lowerDistance As Single
		Dim upperDistance As Single

		Dim lowerAlpha2 As Single
		Dim upperAlpha2 As Single

		Dim lowerSigma As Single
		Dim upperSigma As Single

		Dim lowerSigma2 As Single
		Dim upperSigma2 As Single

		Dim readShape As SqlCeDataReader
		Dim readShapeBuffer As myShapeType

		' The index stores alpha and alpha2 multiplied by the sign of alpha, so the query applies
		' the same fold; with alpha -40 and alphaDeltaThreshold 0.1 the alpha window is
		' 39.9..40.1.
		signAlpha = Sign(shape3.alpha)

		' With sigma 1.5 and sigmaThreshold 0.005 the window is 1.4925..1.5075; baseToA of 150
		' arcseconds with distanceThreshold 0.01 gives 148.5..151.5.
		lowerSigma = shape3.sigma * (1 - sigmaThreshold)
		upperSigma = shape3.sigma * (1 + sigmaThreshold)

		lowerAlpha = (shape3.alpha * signAlpha) - alphaDeltaThreshold
		upperAlpha = (shape3.alpha * signAlpha) + alphaDeltaThreshold

		lowerDistance = shape3.baseToA * (1 - distanceThreshold)
		upperDistance = shape3.baseToA * (1 + distanceThreshold)

		lowerSigma2 = shape3.sigma2 * (1 - sigmaThreshold)
		upperSigma2 = shape3.sigma2 * (1 + sigmaThreshold)

		lowerAlpha2 = (shape3.alpha2 * signAlpha) - alphaDeltaThreshold
		upperAlpha2 = (shape3.alpha2 * signAlpha) + alphaDeltaThreshold

		selectCMD.Parameters(0).Value = lowerSigma
		selectCMD.Parameters(1).Value = upperSigma
		selectCMD.Parameters(2).Value = lowerAlpha
		selectCMD.Parameters(3).Value = upperAlpha
		selectCMD.Parameters(4).Value = lowerDistance
		selectCMD.Parameters(5).Value = upperDistance
		selectCMD.Parameters(6).Value = lowerSigma2
		selectCMD.Parameters(7).Value = upperSigma2
		selectCMD.Parameters(8).Value = lowerAlpha2
		selectCMD.Parameters(9).Value = upperAlpha2

		' Columns are read by position in CREATE TABLE order, and the reader is closed before
		' returning so the prepared command can run again for the next shape.
		readShape = selectCMD.ExecuteReader
		While readShape.Read()
			readShapeBuffer.baseRA = CDbl(readShape.Item(0))
			readShapeBuffer.baseDec = CDbl(readShape.Item(1))
			readShapeBuffer.baseToA = CSng(readShape.Item(2))
			readShapeBuffer.baseToB = CSng(readShape.Item(3))
			readShapeBuffer.baseToC = CSng(readShape.Item(4))
			readShapeBuffer.sigma = CSng(readShape.Item(5))
			readShapeBuffer.alpha = CSng(readShape.Item(6))
			readShapeBuffer.sigma2 = CSng(readShape.Item(7))
			readShapeBuffer.alpha2 = CSng(readShape.Item(8))
			readShapeBuffer.angleA = CSng(readShape.Item(9))

			foundMatch = True
			matchedShape = readShapeBuffer

			Exit While

		End While

		readShape.Close()

		Return foundMatch

	End Function

	''' <summary>
	''' Three-star lookup through selectCMD4, using six parameters: windows on sigma, on sign-folded
	''' alpha and on baseToA, built as in LookupShape. A hit means some stored four-star shape
	''' shares the geometry of its first three stars, and SolveImage uses it as a gate before any
	''' four-star lookup.
	''' </summary>
	Private Function LookupShape3(ByRef shape3 As myShapeType, ByRef matchedShape As myShapeType, ByRef selectCMD As SqlCeCommand) As Boolean
		Dim signAlpha As Integer
		Dim foundMatch As Boolean = False

		Dim lowerAlpha As Single
		Dim upperAlpha As Single

		Dim lowerDistance As Single
		Dim upperDistance As Single

		Dim lowerSigma As Single
		Dim upperSigma As Single

		Dim readShape As SqlCeDataReader
		Dim readShapeBuffer As myShapeType

		lowerSigma = shape3.sigma * (1 - sigmaThreshold)
		upperSigma = shape3.sigma * (1 + sigmaThreshold)

		signAlpha = Sign(shape3.alpha)
		lowerAlpha = (shape3.alpha * signAlpha) - alphaDeltaThreshold
		upperAlpha = (shape3.alpha * signAlpha) + alphaDeltaThreshold

		lowerDistance = shape3.baseToA * (1 - distanceThreshold)
		upperDistance = shape3.baseToA * (1 + distanceThreshold)

		selectCMD.Parameters(0).Value = lowerSigma
		selectCMD.Parameters(1).Value = upperSigma
		selectCMD.Parameters(2).Value = lowerAlpha
		selectCMD.Parameters(3).Value = upperAlpha
		selectCMD.Parameters(4).Value = lowerDistance
		selectCMD.Parameters(5).Value = upperDistance

		readShape = selectCMD.ExecuteReader
		While readShape.Read()
			readShapeBuffer.baseRA = CDbl(readShape.Item(0))
			readShapeBuffer.baseDec = CDbl(readShape.Item(1))
			readShapeBuffer.baseToA = CSng(readShape.Item(2))
			readShapeBuffer.baseToB = CSng(readShape.Item(3))
			readShapeBuffer.baseToC = CSng(readShape.Item(4))
			readShapeBuffer.sigma = CSng(readShape.Item(5))
			readShapeBuffer.alpha = CSng(readShape.Item(6))
			readShapeBuffer.sigma2 = CSng(readShape.Item(7))
			readShapeBuffer.alpha2 = CSng(readShape.Item(8))
			readShapeBuffer.angleA = CSng(readShape.Item(9))

			foundMatch = True
			matchedShape = readShapeBuffer

			Exit While

		End While

		readShape.Close()

		Return foundMatch

	End Function

	''' <summary>
	''' Builds ShapeIndex{imageFov}_{targetFov}.sdf for images of imageFov arcminutes. It walks
	''' declination from startDec to endDec and right ascension over 0..24 hours in overlapping
	''' target areas, pulls catalog stars for each area, and stores up to shapesPerArea four-star
	''' shapes taken from consecutive stars in brightness order. It opens its own logfile and ends
	''' by calling SortIndex, which rewrites the file.
	''' </summary>
	Private Sub GenerateIndex(ByRef imageFov As Single, startDec As Double, endDec As Double)

		Dim insertCMD As SqlCeCommand

		Dim maxMagRaised As Boolean

		Dim mySqlCeConnection As SqlCeConnection
		Dim indexFileName As String
		Dim areaidx As Integer
		Dim startTime As Date
		Dim completionTime As Date

		Dim i As Double
		Dim j As Double
		Dim l As Short
		Dim maxMag As Short
		Dim shapesPerArea As Short
		Dim targetStarCount As Short
		Dim startRA As Double
		Dim endRA As Double
		Dim recheck As Boolean
		Dim rejectedShapeCount As Short
		Dim areaShapeCount As Single

		Dim fileCommand As String
		Dim Engine As SqlCeEngine

		Dim targetFov As Single
		Dim imageFraction As Single

		Dim starArray() As myStarType
		Dim catalogstars

		Dim starCount As Integer

		Dim shape4 As myShapeType

		Dim shapeCount As Integer

		Dim isShape As Boolean

		Dim signAlpha As Integer

		Dim lastLoggedDec As Single
		Dim catalogDecStep As Double
		Dim catalogRAStep As Double

		Dim areaCovered As Single

		Dim fso, F

		Dim startTimeTicks As Single
		Dim endTimeTicks As Single

		abortSolve = False

		' Truncated to whole arcminutes because the value becomes part of the file name, which
		' SolveImage parses back as an integer.
		imageFov = Int(imageFov)

		' When the image is less than twice the catalog minimum, targetFov is pinned to that
		' minimum; otherwise it is half the image. So imageFov 30 gives targetFov 15, and imageFov
		' 14 with a minimum of 8 gives 8.
		If imageFov < minTargetFov * 2 Then
			imageFraction = minTargetFov / imageFov
		Else
			imageFraction = 0.5
		End If

		targetFov = imageFov * imageFraction
		targetFov = Int(targetFov)

		Dim AsppVert As Single
		Dim AsppHoriz As Single

		' Scale at which a plate 1000 pixels across spans targetFov arcminutes; targetFov 15 gives
		' 0.9 arcsec per pixel.
		AsppVert = targetFov * 60 / 1000
		AsppHoriz = AsppVert

		'Open logfile
		Dim file As New StreamWriter(GetStorePath() & "logfile_" & imageFov & "_" & targetFov & ".txt")

		logfile = file

		Call LogMessage("SkySolve by Sam Example (sam@mail.example) - Version " & AppVersion)

		' SolveImage parses the pattern ShapeIndex{imageFov}_{targetFov}.sdf to choose an index,
		' and SortIndex rebuilds the same name, so all three places must agree.
		indexFileName = GetStorePath() & "ShapeIndex" & Fix(imageFov) & "_" & Fix(targetFov) & ".sdf"

		If FileExists(indexFileName) Then
			' Answering No keeps the existing file and closes the log; Yes deletes it first,
			' because CreateDatabase needs the file to be absent.
			If MsgBox("A database for that image fov already exists - recreate?", vbYesNo + vbCritical + vbDefaultButton2, "Overwrite existing database?") = MsgBoxResult.No Then
				logfile.Close()
				Exit Sub
			End If
			Call LogMessage("Deleting old database: " & indexFileName)
			fso = CreateObject("Scripting.FileSystemObject")
			F = fso.GetFile(indexFileName)
			F.Delete()
			F = Nothing
			fso = Nothing
		End If

		'Create destination sdf database file
		Engine = New SqlCeEngine("Data Source=" & indexFileName & ";Max Database Size=" & maxDatabaseSize)

		' The database is created and then opened with the same connection string, so the size
		' limit applies to both.
		Engine.CreateDatabase()
		mySqlCeConnection = New SqlCeConnection("Data Source=" & indexFileName & ";Max Database Size=" & maxDatabaseSize)
		mySqlCeConnection.Open()

		'create Shape table
		fileCommand = "CREATE TABLE Shapes ("
		fileCommand = fileCommand & " baseRA float "
		fileCommand = fileCommand & ",baseDec float "
		fileCommand = fileCommand & ",baseToA real "
		fileCommand = fileCommand & ",baseToB real "
		fileCommand = fileCommand & ",baseToC real "
		fileCommand = fileCommand & ",sigma real "
		fileCommand = fileCommand & ",alpha real "
		fileCommand = fileCommand & ",sigma2 real "
		fileCommand = fileCommand & ",alpha2 real "
		fileCommand = fileCommand & ",angleA real "
		fileCommand = fileCommand & ")"
		Dim CreateCMD As SqlCeCommand
		CreateCMD = New SqlCeCommand(fileCommand, mySqlCeConnection)

		Try
			CreateCMD.ExecuteNonQuery()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
		End Try

		'Set up insert command for each shape
		insertCMD = New SqlCeCommand("INSERT INTO Shapes (baseRA, baseDec, baseToA, baseToB, baseToC, sigma, alpha, sigma2, alpha2, angleA) VALUES (@baseRA, @baseDec, @baseToA, @baseToB, @baseToC, @sigma, @alpha, @sigma2, @alpha2, @angleA)", mySqlCeConnection)
		' Parameters are added in column order because the insert loop sets them by position.
		Try
			'create parameters for the above sql command
			insertCMD.Parameters.Add("@baseRA", DbType.Double)
			insertCMD.Parameters.Add("@baseDec", DbType.Double)
			insertCMD.Parameters.Add("@baseToA", DbType.Single)
			insertCMD.Parameters.Add("@baseToB", DbType.Single)
			insertCMD.Parameters.Add("@baseToC", DbType.Single)
			insertCMD.Parameters.Add("@sigma", DbType.Single)
			insertCMD.Parameters.Add("@alpha", DbType.Single)
			insertCMD.Parameters.Add("@sigma2", DbType.Single)
			insertCMD.Parameters.Add("@alpha2", DbType.Single)
			insertCMD.Parameters.Add("@angleA", DbType.Single)
			insertCMD.Prepare()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
		End Try

		'Make sure we have access to a version of PinPoint
		Try
			' plate must exist before any catalog search; without it the new database connection
			' and the log are closed and generation stops.
			plate = CreateObject("PinPoint.Plate")
		Catch
			ShowMessage("SkySolve requires the Full (paid) version of PinPoint")
			mySqlCeConnection.Close()
			logfile.Close()
			Exit Sub
		End Try

		plate.Catalog = catalogType

		If catalogType = 3 Then
			minTargetFov = MinTargetFovGSC
		ElseIf catalogType = 5 Then
			minTargetFov = MinTargetFovUSNOA2_0
		Else
			ShowMessage("Unknown catalog type - aborting")
			mySqlCeConnection.Close()
			logfile.Close()
			Exit Sub
		End If
		plate.CatalogPath = catalogPath

		plate.Attachnoimage(GetEXEPath() & "extract.fit")
		plate.CatalogExpansion = 0
		plate.ExposureStartTime = Now

		'set scale to imaging scale
		plate.ArcsecPerPixelHoriz = AsppHoriz
		plate.ArcsecPerPixelVert = AsppVert

		'set reasonable initial star magnitudes
		maxMag = 1
		shapesPerArea = 9
		targetStarCount = ((shapesPerArea + 4) * 4)

		' Right ascension runs in hours here, 15 degrees each.
		startRA = 0
		endRA = 24

		areaidx = 0

		If imageFraction <= 0.5 Then
			catalogRAStep = targetFov / 60 / 15
			catalogDecStep = targetFov / 60
		Else
			catalogRAStep = ((targetFov * 2) - imageFov) / 60 / 15
			catalogDecStep = ((targetFov * 2) - imageFov) / 60
		End If

		' The Dec step in degrees is (imageFov − targetFov) / 60. Areas targetFov wide spaced that
		' far apart mean any imageFov-wide window fully contains one of them. imageFov 30 and
		' targetFov 15 give 0.25 degrees, and an RA step of 0.25 / 15 hours.
		catalogDecStep = ((imageFov / targetFov) - 1) * targetFov / 60
		catalogRAStep = catalogDecStep / 15

		Call LogMessage("Starting index generation for image fov = " & imageFov & " @ " & Now)
		Call LogMessage("startDec=" & startDec & " endDec=" & endDec)
		Call LogMessage("imageFov=" & imageFov & " imageFraction=" & imageFraction & " targetFov=" & targetFov)
		Call LogMessage("RA step = " & catalogRAStep & "  Dec step = " & catalogDecStep)

		lastLoggedDec = -1000
		startTime = Now
		startTimeTicks = GetTickCount()

		For j = startDec To endDec Step catalogDecStep
			' lastLoggedDec starts at −1000 so the first row is logged. After that a line is
			' logged every 5 degrees of Dec.
			If j - lastLoggedDec >= 5 Then
				' fraction of the total area covered so far
				areaCovered = CalcArea(startDec, j) / CalcArea(startDec, endDec)
				If areaCovered > 0 Then
					' Projects the finish by dividing elapsed milliseconds by the area fraction:
					' 25% covered after 600 s predicts completion 2400 s after the start.
					completionTime = startTime.AddMilliseconds((GetTickCount() - startTimeTicks) / areaCovered)
					Call LogMessage("Current Dec = " & Int(j) & " @ " & Now & ",  Progress=" & Int(100 * areaCovered) & "%, Completion @ " & completionTime)
				Else
					Call LogMessage("Current Dec = " & Int(j) & " @ " & Now & ",  Progress=" & Int(100 * areaCovered) & "%")
				End If
				lastLoggedDec = j
			End If
			i = startRA
			Do
				areaidx = areaidx + 1
				maxMagRaised = False

				'Adjust the magnitude limit until the star count is reasonable
				Do
					recheck = False
					' Raises the magnitude limit by one while fewer than 52 stars come back, up to
					' 22. It lowers it by one while more than 520 come back, but only if it has
					' not been raised for this area, which stops the loop bouncing between two
					' limits.
					GetCatalogStars(starCount, i, j, targetFov, maxMag)

					If (starCount < targetStarCount) And (maxMag < 22) Then
						maxMag = maxMag + 1
						recheck = True
						maxMagRaised = True
					ElseIf (starCount > (targetStarCount * tailShapeScanLimit)) And (maxMag > 1) And Not (maxMagRaised) Then
						maxMag = maxMag - 1
						recheck = True
					End If
				Loop While recheck

				' Four stars are the minimum for one shape.
				If starCount >= 4 Then
					ReDim starArray(starCount)

					catalogstars = plate.catalogstars

					For l = 1 To starCount
						starArray(l).Magnitude = catalogstars(l).Magnitude
						starArray(l).RA = catalogstars(l).rightascension
						starArray(l).Dec = catalogstars(l).declination
						starArray(l).X = catalogstars(l).X
						' Catalog Y is stored as the plate's row count minus Y, flipping the
						' vertical axis.
						starArray(l).Y = plate.Rows - catalogstars(l).Y
					Next l

					' Star Sort Algorithim
					QuicksortStarArray(starArray, 1, starCount)
					' Catalog stars are now brightest first, so shapes come from windows of four
					' consecutive stars starting at the brightest. The loop stops after nine
					' accepted shapes or at the last window.
					rejectedShapeCount = 0
					areaShapeCount = 0
					l = 1
					Do
						' With 52 stars the last window is stars 49 to 52.
						If l > starCount - 3 Then Exit Do

						isShape = MakeShape(shape4, starArray(l), starArray(l + 1), starArray(l + 2), starArray(l + 3), AsppHoriz)

						If isShape Then

							' Stored alpha becomes its absolute value and alpha2 flips with it, so
							' a shape and its mirror image fall in the same range; LookupShape
							' applies the same fold.
							signAlpha = Sign(shape4.alpha)

							Try
								insertCMD.Parameters(0).Value = shape4.baseRA
								insertCMD.Parameters(1).Value = shape4.baseDec
								insertCMD.Parameters(2).Value = shape4.baseToA
								insertCMD.Parameters(3).Value = shape4.baseToB
								insertCMD.Parameters(4).Value = shape4.baseToC
								insertCMD.Parameters(5).Value = shape4.sigma
								insertCMD.Parameters(6).Value = (shape4.alpha * signAlpha)
								insertCMD.Parameters(7).Value = shape4.sigma2
								insertCMD.Parameters(8).Value = (shape4.alpha2 * signAlpha)
								insertCMD.Parameters(9).Value = shape4.angleA

								insertCMD.ExecuteNonQuery()
							Catch ex As SqlCeException
								MsgBox(ex.Message)
							End Try
							'incr counter
							areaShapeCount = areaShapeCount + 1
							shapeCount = shapeCount + 1
						Else
							rejectedShapeCount = rejectedShapeCount + 1
						End If
						l = l + 1
					Loop While areaShapeCount < shapesPerArea
				End If

				' An abort closes the connection before deleting, then removes the partial file so
				' that SolveImage never picks up an incomplete index.
				If abortSolve Then
					Call LogMessage("Database Generation aborted by user @ " & Now)
					mySqlCeConnection.Close()
					If FileExists(indexFileName) Then
						Call LogMessage("Deleting partial database: " & indexFileName)
						fso = CreateObject("Scripting.FileSystemObject")
						F = fso.GetFile(indexFileName)
						F.Delete()
						F = Nothing
						fso = Nothing
					End If
					logfile.Close()
					Exit Sub
				End If

				' Lets queued window messages run between areas so the log form repaints.
				System.Windows.Forms.Application.DoEvents()

				' At the pole one area covers the whole RA circle. Elsewhere the RA step widens by
				' 1/cos(Dec) so areas keep a similar spacing on the sky; at Dec 60 the step
				' doubles.
				If Math.Abs(j) > 89.999 Then
					i = endRA
				Else
					i = i + (catalogRAStep / (Math.Abs(Math.Cos((j) * Rad))))
				End If
			Loop While i < endRA
		Next

		'Record time
		mySqlCeConnection.Close()
		' Elapsed time is reported from the tick counts taken around the whole sweep.
		endTimeTicks = GetTickCount()
		Call LogMessage(areaidx & " areas with " & shapeCount & " shapes in " & Fix((endTimeTicks - startTimeTicks) / 1000) & "s maxMag=" & maxMag & " @ " & Now)

		'Now sort the INDEX file into sigma order
		SortIndex(imageFov, imageFraction)

		logfile.Close()
	End Sub

	''' <summary>
	''' Copies the Shapes table into a new Temp{imageFov}_{targetFov}.sdf in ascending sigma and
	''' adds the two indexes that LookupShape3 and LookupShape filter on. It then deletes the
	''' original and moves the temp file into its name. If reading the source fails it returns early
	''' and the source is kept.
	''' </summary>
	Private Sub SortIndex(ByRef imageFov As Single, ByRef imageFraction As Single)
		Dim targetFov As Single

		Dim tempFilePath As String
		Dim sourceFilePath As String
		Dim insertCMD As SqlCeCommand

		Dim fso
		Dim F, d

		Dim mySqlSourceConnection As SqlCeConnection
		Dim mySqlTempConnection As SqlCeConnection
		Dim sourceConnectionString As String

		Dim fileCommand As String

		Dim Engine As SqlCeEngine

		Dim readShape As SqlCeResultSet
		Dim selectCMD As SqlCeCommand

		Dim createShapeIndexCMD1 As SqlCeCommand
		Dim createShapeIndexCMD2 As SqlCeCommand
		Dim createShapeIndexCMD3 As SqlCeCommand

		' targetFov is recomputed from the fraction and truncated by Fix() in the file names, so
		' it must give the same whole number GenerateIndex put in the name.
		targetFov = imageFov * imageFraction

		'Create temporary sdf database file for merge target
		tempFilePath = GetStorePath() & "Temp" & Fix(imageFov) & "_" & Fix(targetFov) & ".sdf"

		fso = CreateObject("Scripting.FileSystemObject")
		If FileExists(tempFilePath) Then
			Call LogMessage("Deleting old temp database: " & tempFilePath)
			F = fso.GetFile(tempFilePath)
			F.Delete()
			F = Nothing
		End If

		Call LogMessage("Creating temp database: " & tempFilePath & " @ " & Now)

		Engine = New SqlCeEngine("Data Source=" & tempFilePath & ";Max Database Size=" & maxDatabaseSize)
		Engine.CreateDatabase()
		mySqlTempConnection = New SqlCeConnection("Data Source=" & tempFilePath & ";Max Database Size=" & maxDatabaseSize)
		mySqlTempConnection.Open()

		'create Shape table
		fileCommand = "CREATE TABLE Shapes ("
		fileCommand = fileCommand & " baseRA float "
		fileCommand = fileCommand & ",baseDec float "
		fileCommand = fileCommand & ",baseToA real "
		fileCommand = fileCommand & ",baseToB real "
		fileCommand = fileCommand & ",baseToC real "
		fileCommand = fileCommand & ",sigma real "
		fileCommand = fileCommand & ",alpha real "
		fileCommand = fileCommand & ",sigma2 real "
		fileCommand = fileCommand & ",alpha2 real "
		fileCommand = fileCommand & ",angleA real "
		fileCommand = fileCommand & ")"

		createShapeIndexCMD1 = New SqlCeCommand(fileCommand, mySqlTempConnection)

		Try
			createShapeIndexCMD1.ExecuteNonQuery()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
		End Try

		'Set up insert command for each shape
		insertCMD = New SqlCeCommand("INSERT INTO Shapes (baseRA, baseDec, baseToA, baseToB, baseToC, sigma, alpha, sigma2, alpha2, angleA) VALUES (@baseRA, @baseDec, @baseToA, @baseToB, @baseToC, @sigma, @alpha, @sigma2, @alpha2, @angleA)", mySqlTempConnection)

		Try
			'create parameters for the above sql command
			insertCMD.Parameters.Add("@baseRA", DbType.Double)
			insertCMD.Parameters.Add("@baseDec", DbType.Double)
			insertCMD.Parameters.Add("@baseToA", DbType.Single)
			insertCMD.Parameters.Add("@baseToB", DbType.Single)
			insertCMD.Parameters.Add("@baseToC", DbType.Single)
			insertCMD.Parameters.Add("@sigma", DbType.Single)
			insertCMD.Parameters.Add("@alpha", DbType.Single)
			insertCMD.Parameters.Add("@sigma2", DbType.Single)
			insertCMD.Parameters.Add("@alpha2", DbType.Single)
			insertCMD.Parameters.Add("@angleA", DbType.Single)
			insertCMD.Prepare()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
		End Try

		'Open the source sdf database file
		sourceFilePath = GetStorePath() & "ShapeIndex" & Fix(imageFov) & "_" & Fix(targetFov) & ".sdf"

		sourceConnectionString = "Data Source=" & sourceFilePath & ";Max Database Size=" & maxDatabaseSize

		mySqlSourceConnection = New SqlCeConnection(sourceConnectionString)

		Try
			mySqlSourceConnection.Open()

			'Read each record in sigma order and insert into the temp database
			selectCMD = New SqlCeCommand("SELECT * FROM Shapes ORDER BY sigma", mySqlSourceConnection)
			' SELECT * returns columns in CREATE TABLE order, so positions 0 and 1 are the float
			' columns read with GetDouble and positions 2 to 9 are the real columns read with
			' GetFloat.
			readShape = selectCMD.ExecuteResultSet(ResultSetOptions.Updatable)

			Call LogMessage("Copying records from source to temp, in Sigma order @ " & Now)

			' Rows are inserted in the order they are read, so the new file holds them in
			' ascending sigma; DoEvents after each row keeps the log form responsive.
			While readShape.Read()
				Try
					insertCMD.Parameters(0).Value = readShape.GetDouble(0)
					insertCMD.Parameters(1).Value = readShape.GetDouble(1)
					insertCMD.Parameters(2).Value = readShape.GetFloat(2)
					insertCMD.Parameters(3).Value = readShape.GetFloat(3)
					insertCMD.Parameters(4).Value = readShape.GetFloat(4)
					insertCMD.Parameters(5).Value = readShape.GetFloat(5)
					insertCMD.Parameters(6).Value = readShape.GetFloat(6)
					insertCMD.Parameters(7).Value = readShape.GetFloat(7)
					insertCMD.Parameters(8).Value = readShape.GetFloat(8)
					insertCMD.Parameters(9).Value = readShape.GetFloat(9)

					insertCMD.ExecuteNonQuery()
				Catch ex As SqlCeException
					MsgBox(ex.Message)
				End Try
				System.Windows.Forms.Application.DoEvents()
			End While
			readShape.Dispose()
			'We've finished copying across
			mySqlSourceConnection.Close()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
			' The source stays as it is rather than be replaced by the empty or partial temp file.
			mySqlSourceConnection.Close()
			mySqlTempConnection.Close()
			Exit Sub
		End Try

		'Now add index on the temp database
		Call LogMessage("Starting star3 SQL index creation for temp database @ " & Now)

		' Column order follows the LookupShape3 filter; the next index adds sigma2 and alpha2 for
		' LookupShape.
		fileCommand = "CREATE INDEX Star3Idx ON Shapes (sigma, alpha, baseToA)"
		createShapeIndexCMD2 = New SqlCeCommand(fileCommand, mySqlTempConnection)

		Try
			createShapeIndexCMD2.ExecuteNonQuery()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
		End Try

		Call LogMessage("Starting star4 SQL index creation for temp database @ " & Now)

		fileCommand = "CREATE INDEX Star4Idx ON Shapes (sigma, alpha, baseToA, sigma2, alpha2)"
		createShapeIndexCMD3 = New SqlCeCommand(fileCommand, mySqlTempConnection)

		Try
			createShapeIndexCMD3.ExecuteNonQuery()
		Catch ex As SqlCeException
			MsgBox(ex.Message)
		End Try

		'Close connections
		mySqlSourceConnection.Close()
		' Both connections must be closed before the files are deleted and moved.
		mySqlTempConnection.Close()

		'Delete the old source database
		If FileExists(sourceFilePath) Then
			Call LogMessage("Deleting old source database: " & sourceFilePath)
			F = fso.GetFile(sourceFilePath)
			F.Delete()
			F = Nothing
		End If

		'Rename the temp to the source
		d = fso.GetFile(tempFilePath)
		' Moving the temp file onto the deleted source's path leaves the sorted copy under the
		' name SolveImage looks for.
		d.Move(sourceFilePath)

		fso = Nothing

		Call LogMessage("Database sort and replace complete @ " & Now)
	End Sub

	''' <summary>
	''' Finds where the image points by pattern matching and confirms the result with a full plate
	''' solve. Triangles of image stars u &lt; t &lt; v in brightness order, all within
	''' linear_dist_image of each other, are looked up with LookupShape3. Each hit is extended with
	''' fainter fourth stars v2 and looked up with LookupShape, and each four-star hit seeds
	''' imagePlate at the matched base star and runs its solve. The first solve that succeeds writes
	''' to the FITS file and returns True.
	''' </summary>
	Private Function SolveImage(ByRef imagePath As String, ByVal timeLimitSecs As Short) As Boolean
		Dim sourcePath As String
		Dim solveSuccess As Boolean

		Dim imageScale As Single
		Dim imageFov As Single
		Dim imageFraction As Single
		Dim targetFov As Single
		Dim indexFOV As Single
		Dim indexFiles(,) As Object
		Dim indexFileCount As Integer
		Dim shape3 As myShapeType
		Dim imageStarArray() As myStarType
		Dim imageStarCount As Integer

		Dim u As Short
		Dim t As Short
		Dim v As Short
		Dim v2 As Short
		Dim i As Integer

		Dim matchedShape As myShapeType
		Dim shapeMatchCount As Integer
		Dim shapesTested As Integer
		Dim shapes4Tested As Integer
		Dim thirdStarMatches As Integer
		Dim tailShapeScanCount As Single
		Dim tailStarLimit As Integer
		Dim linear_dist_image As Single
		Dim baseStarAngle As Single
		Dim positionAngle As Single
		Dim ImageRotationAngle As Single
		Dim Star_Y_Dist As Single
		Dim Star_X_Dist As Single
		Dim Star_dist As Double
		Dim YOffsetFromCentre As Single
		Dim XOffsetFromCentre As Single
		Dim RA As Single
		Dim Dec As Single
		Dim SSRA As Single
		Dim SSDec As Single

		Dim selectCMD As SqlCeCommand
		Dim selectCMD4 As SqlCeCommand

		Dim startTickCount As Single
		Dim endTickCount As Single


		abortSolve = False

		LogMessage("Solving image '" & imagePath & "'")

		' Check file exists first
		If Not (FileExists(imagePath)) Then
			ShowMessage("File '" & imagePath & "' not found - aborting solve")
			Return False
		End If

		' A geometryTolerance of 1 gives an alpha window of 0.1 degrees and a sigma window of
		' 0.5%.
		alphaDeltaThreshold = alphaDeltaThresholdBase * geometryTolerance
		sigmaThreshold = sigmaThresholdBase * geometryTolerance

		'Get the image stars
		GetImageStars(imageStarCount, imageStarArray, imageScale, imageFov, imagePath, 5) 'default PinPoint sigma

		' The second pass uses the lower pinpointSigma threshold, and its result replaces the
		' first whatever it finds.
		If imageStarCount < 200 Then 'We didn't get many stars so try again with a lower threshold
			LogMessage("Only found " & imageStarCount & " image stars, retrying with lower Pinpoint sigma")
			GetImageStars(imageStarCount, imageStarArray, imageScale, imageFov, imagePath, pinpointSigma)
		End If

		If imageStarCount = 0 Then
			LogMessage("Failed to find any image stars")
			Return False
		End If

		LogMessage("Thresholds: sigma=" & sigmaThreshold & " alpha=" & alphaDeltaThreshold & " dist=" & distanceThreshold & " geom=" & geometryTolerance & " imageSigma=" & pinpointSigma)

		LogMessage("Limiting last star scan range to " & lastStarScanLimit)
		LogMessage("Limiting tail shape scan to " & tailShapeScanLimit)

		' Alter FOV calculations
		If imageFov < minTargetFov * 2 Then
			imageFraction = minTargetFov / imageFov
		Else
			imageFraction = 0.5
		End If

		targetFov = imageFov * imageFraction

		LogMessage("Supplied Image fov = " & imageFov)

		'Get array of index files with their image and reference fovs
		Dim fso, theFolder, myFile

		fso = CreateObject("Scripting.FileSystemObject")
		theFolder = fso.GetFolder(GetStorePath)

		Dim Middle As String
		Dim underscorePosition As Integer

		ReDim indexFiles(100, 3)
		indexFileCount = 0
		' Parses ShapeIndex{imageFov}_{targetFov}.sdf names. For ShapeIndex30_15.sdf, Middle is
		' 30_15.sdf and the underscore is at 3, so column 0 gets 30 and column 2 gets Mid(Middle,
		' 4, 2) = 15. A matching name without an underscore or with non-numeric parts throws, and
		' the table holds 101 entries.
		For Each myFile In theFolder.Files
			If Strings.Left(myFile.Name, 10) = "ShapeIndex" Then
				Middle = Mid(myFile.name, 11)
				underscorePosition = InStr(1, Middle, "_")
				indexFiles(indexFileCount, 0) = CInt(Strings.Left(Middle, underscorePosition - 1))
				indexFiles(indexFileCount, 1) = myFile.Name
				indexFiles(indexFileCount, 2) = CInt(Mid(Middle, underscorePosition + 1, Len(Middle) - 4 - underscorePosition))
				indexFileCount = indexFileCount + 1
			End If
		Next

		Dim bestCandIndex As Integer
		Dim bestCandFov As Integer
		Dim bestIndex As Integer
		Dim bestFov As Integer

		bestCandIndex = 0
		bestCandFov = 99999
		bestIndex = 0
		bestFov = 99999

		' Prefers the index whose field is closest to the image among those no more than 10%
		' larger. For an image of 47.5 with indexes 30, 45 and 60, the limit is 52.25 and 45 wins.
		' It also tracks the smallest index as the fallback when none qualify, and 99999 marks
		' that nothing has been found.
		For i = 0 To indexFileCount - 1
			If indexFiles(i, 0) <= imageFov * 1.1 Then
				If Math.Abs(indexFiles(i, 0) - imageFov) < bestFov Then
					bestFov = CInt(Math.Abs(indexFiles(i, 0) - imageFov))
					bestIndex = i
				End If
			End If
			If indexFiles(i, 0) < bestCandFov Then
				bestCandFov = indexFiles(i, 0)
				bestCandIndex = i
			End If
		Next

		If bestFov = 99999 And bestCandFov < 99999 Then
			ShowMessage("We didn't manage to select an appropriate reference database for an image fov of " & imageFov & " arcmins, selecting smallest of " & bestCandFov)
			bestFov = 0
			bestIndex = bestCandIndex
		End If

		If bestFov = 99999 Then
			ShowMessage("We didn't manage to select an appropriate reference database for an image fov of " & imageFov & " arcmins, aborting solve")
			Return False
		End If

		indexFOV = indexFiles(bestIndex, 0)
		LogMessage("Selected index file for Image fov of " & indexFOV)

		' The integers parsed from the file name now define the target field used for the pixel
		' distance limit.
		targetFov = indexFiles(bestIndex, 2)
		imageFraction = indexFOV / targetFov

		LogMessage("Reference Index fov = " & targetFov)

		' Caps each verification solve, in the plate object's own units.
		imagePlate.MaxSolveTime = 12

		sourcePath = GetStorePath() & indexFiles(bestIndex, 1)

		LogMessage("Using database: " & sourcePath)

		' create the connection to the SDF file
		Dim sqlCon As New SqlCeConnection("Data Source=" & sourcePath & ";Max Database Size=" & maxDatabaseSize)

		' open the connection to the SDF file
		sqlCon.Open()

		LogMessage("Starting shape comparison @ " & Now)

		' Parameters are added below in the same order in which LookupShape sets them by index;
		' selectCMD4 likewise matches LookupShape3.
		selectCMD = New SqlCeCommand("SELECT * FROM Shapes where sigma BETWEEN @lowerSigma AND @upperSigma AND alpha BETWEEN @lowerAlpha AND @upperAlpha AND baseToA BETWEEN @lowerDistance AND @upperDistance AND sigma2 BETWEEN @lowerSigma2 AND @upperSigma2 AND alpha2 BETWEEN @lowerAlpha2 AND @upperAlpha2", sqlCon)

		selectCMD.Parameters.Add("@lowerSigma", DbType.Single)
		selectCMD.Parameters.Add("@upperSigma", DbType.Single)
		selectCMD.Parameters.Add("@lowerAlpha", DbType.Single)
		selectCMD.Parameters.Add("@upperAlpha", DbType.Single)
		selectCMD.Parameters.Add("@lowerDistance", DbType.Single)
		selectCMD.Parameters.Add("@upperDistance", DbType.Single)
		selectCMD.Parameters.Add("@lowerSigma2", DbType.Single)
		selectCMD.Parameters.Add("@upperSigma2", DbType.Single)
		selectCMD.Parameters.Add("@lowerAlpha2", DbType.Single)
		selectCMD.Parameters.Add("@upperAlpha2", DbType.Single)

		selectCMD.Prepare()

		selectCMD4 = New SqlCeCommand("SELECT * FROM Shapes where sigma BETWEEN @lowerSigma AND @upperSigma AND alpha BETWEEN @lowerAlpha AND @upperAlpha AND baseToA BETWEEN @lowerDistance AND @upperDistance", sqlCon)

		selectCMD4.Parameters.Add("@lowerSigma", DbType.Single)
		selectCMD4.Parameters.Add("@upperSigma", DbType.Single)
		selectCMD4.Parameters.Add("@lowerAlpha", DbType.Single)
		selectCMD4.Parameters.Add("@upperAlpha", DbType.Single)
		selectCMD4.Parameters.Add("@lowerDistance", DbType.Single)
		selectCMD4.Parameters.Add("@upperDistance", DbType.Single)

		selectCMD4.Prepare()

		'limit the separation in pixels between stars of a shape
		linear_dist_image = targetFov * 60 / imageScale * 1.414

		' linear_dist_image is the diagonal of a targetFov square in pixels, the furthest apart
		' two stars of one index area can be. For example, targetFov 15 at 1.856 arcsec per pixel
		' gives 15 × 60 / 1.856 × 1.414, about 686 pixels.
		startTickCount = GetTickCount()

		If imageStarCount >= 4 Then
			thirdStarMatches = 0
			shapeMatchCount = 0
			shapesTested = 0
			shapes4Tested = 0
			' v is the faintest star of the triangle and moves outward, so the brightest
			' combinations are tried first; v stops at imageStarCount − 1 so at least one fourth
			' star remains.
			For v = 3 To imageStarCount - 1
				For u = 1 To v - 2
					If GetDistance(imageStarArray(u).X, imageStarArray(u).Y, imageStarArray(v).X, imageStarArray(v).Y) <= linear_dist_image Then
						For t = u + 1 To v - 1

							' Checked inside the innermost triangle loop so an abort closes the
							' FITS file and the connection promptly.
							If abortSolve Then
								LogMessage("Plate solve aborted by user @ " & Now)
								imagePlate.detachFits()
								sqlCon.Close()
								Return False
							End If

							If GetDistance(imageStarArray(u).X, imageStarArray(u).Y, imageStarArray(t).X, imageStarArray(t).Y) <= linear_dist_image And GetDistance(imageStarArray(v).X, imageStarArray(v).Y, imageStarArray(t).X, imageStarArray(t).Y) <= linear_dist_image Then

								If MakeShape3(shape3, imageStarArray(u), imageStarArray(t), imageStarArray(v), imageScale) Then
									shapesTested += 1

									If LookupShape3(shape3, matchedShape, selectCMD4) Then

										thirdStarMatches += 1

										' The fourth star is one of up to lastStarScanLimit
										' fainter stars after v, capped at the end of the list.
										tailStarLimit = v + 1 + lastStarScanLimit
										If tailStarLimit > imageStarCount Then
											tailStarLimit = imageStarCount
										End If
										tailShapeScanCount = 0
										For v2 = v + 1 To tailStarLimit
											If GetDistance(imageStarArray(u).X, imageStarArray(u).Y, imageStarArray(v2).X, imageStarArray(v2).Y) <= linear_dist_image And GetDistance(imageStarArray(t).X, imageStarArray(t).Y, imageStarArray(v2).X, imageStarArray(v2).Y) <= linear_dist_image And GetDistance(imageStarArray(v).X, imageStarArray(v).Y, imageStarArray(v2).X, imageStarArray(v2).Y) <= linear_dist_image Then
												If MakeShape(shape3, imageStarArray(u), imageStarArray(t), imageStarArray(v), imageStarArray(v2), imageScale) Then
													shapes4Tested += 1
													tailShapeScanCount += 1
													If LookupShape(shape3, matchedShape, selectCMD) Then

														LogMessage("Match found for 4 stars " & u & ", " & t & ", " & v & ", " & v2 & " tailShapeScanCount=" & tailShapeScanCount & " tailStarsScanned=" & (v2 - v))

														LogMessage("Image, Ref Shape:")
														Call DumpShapePair(shape3, matchedShape)

														shapeMatchCount = shapeMatchCount + 1

														'Get Image Angle
														ImageRotationAngle = matchedShape.angleA - shape3.angleA
														If ImageRotationAngle < 0 Then
															ImageRotationAngle = ImageRotationAngle + 360
														End If
														If ImageRotationAngle > 360 Then
															ImageRotationAngle = ImageRotationAngle - 360
														End If

														' Checks for parity flip in image vs reference
														If System.Math.Sign(shape3.alpha) <> System.Math.Sign(matchedShape.alpha) Then 'Reversed orientation
															' When alpha signs differ the match is treated as
															' mirrored and the rotation is reversed.
															ImageRotationAngle = 360 - ImageRotationAngle
														End If

														positionAngle = 360 - ImageRotationAngle
														LogMessage("Image Position Angle = " & positionAngle)

														' Offsets of the base star from the image centre,
														' with the column offset held in Star_Y_Dist and the
														' row offset from the centre in Star_X_Dist. Both
														' are negated for a mirrored match before the
														' bearing is taken.
														Star_Y_Dist = (imageStarArray(u).X - (imagePlate.Columns / 2))
														Star_X_Dist = ((imagePlate.Rows / 2) - (imageStarArray(u).Y))
														If System.Math.Sign(shape3.alpha) <> System.Math.Sign(matchedShape.alpha) Then 'Reversed orientation
															Star_Y_Dist = -Star_Y_Dist
															Star_X_Dist = -Star_X_Dist
														End If
														baseStarAngle = arctandeg(Star_Y_Dist, Star_X_Dist)

														ImageRotationAngle = ImageRotationAngle + baseStarAngle

														' work out distance from centre of frame to found star
														Star_dist = Math.Sqrt((Star_Y_Dist * Star_Y_Dist) + (Star_X_Dist * Star_X_Dist))

														'get X and Y offset
														YOffsetFromCentre = Star_dist * sindeg(ImageRotationAngle)
														XOffsetFromCentre = Star_dist * cosdeg(ImageRotationAngle)

														' Offsets converted to hours of RA (54000 arcseconds
														' per hour, that is 3600 × 15) and degrees of Dec.
														RA = (YOffsetFromCentre * imageScale) / 54000
														Dec = (XOffsetFromCentre * imageScale) / 3600

														' The solve is seeded at the matched base star's
														' catalog position.
														SSRA = matchedShape.baseRA
														SSDec = matchedShape.baseDec

														imagePlate.RightAscension = SSRA
														imagePlate.Declination = SSDec

														' Limit catalog depth to try and speed things up
														imagePlate.CatalogMaximumMagnitude = 20
														If imageFov > 100 Then
															imagePlate.CatalogMaximumMagnitude = 14
														ElseIf imageFov > 50 Then
															imagePlate.CatalogMaximumMagnitude = 17
														End If

														LogMessage("SkySolve coords: RA=" & DecimalToSexagesimal(SSRA) & " Dec=" & DecimalToSexagesimal(SSDec))
														Dim startTime As Single
														Dim actionEndTime As Single
														On Error Resume Next
														' Errors from the solve are skipped, so success
														' needs both the returned value and
														' imagePlate.solved.
														startTime = GetTickCount()
														solveSuccess = imagePlate.solve
														actionEndTime = GetTickCount()
														On Error GoTo 0
														If Not solveSuccess Or Not imagePlate.solved Then
															LogMessage("Test PinPoint solve failed in " & Fix((actionEndTime - startTime) / 1000) & "s @ " & Now)
														Else
															endTickCount = GetTickCount()
															Beep()
															LogMessage("Success: " & shapesTested & "+" & shapes4Tested & " shapes tested with " & thirdStarMatches & "+" & shapeMatchCount & " potential matches")
															ShowMessage("Test PinPoint solve succeeded - match found in " & Fix((endTickCount - startTickCount) / 1000) & "s @ RA=" & DecimalToSexagesimal(imagePlate.RightAscension) & " Dec=" & DecimalToSexagesimal(imagePlate.Declination))
															imagePlate.TargetRightAscension = imagePlate.RightAscension
															imagePlate.TargetDeclination = imagePlate.Declination
															' Before returning, the FITS file gets a history
															' line and a SKYSOLVE keyword, is written back and
															' is detached.
															imagePlate.WriteHistory("Image solved using SkySolve by Sam Example (sam@mail.example)")
															imagePlate.WriteFITSString("SKYSOLVE", "True")
															imagePlate.updatefits()
															imagePlate.detachFits()
															sqlCon.Close()
															Return True
														End If

														LogMessage("")

													End If
													' Gives up on this three-star shape after
													' tailShapeScanLimit valid four-star shapes.
													If tailShapeScanCount = tailShapeScanLimit Then Exit For
												End If
											End If
											' The time limit is checked only here, once per
											' fourth-star candidate, so it takes effect only while
											' some triangle's fourth stars are being scanned.
											endTickCount = GetTickCount()
											If Fix((endTickCount - startTickCount) / 1000) > timeLimitSecs Then

												Beep()

												LogMessage("Match NOT found within time limit of " & timeLimitSecs & "s")

												LogMessage("Finished shape comparison @ " & Now)

												ShowMessage("Failure - timeout limit reached: " & shapesTested & "+" & shapes4Tested & " shapes tested with " & thirdStarMatches & "+" & shapeMatchCount & " potential matches")

												imagePlate.detachFits()
												sqlCon.Close()

												Return False

											End If
										Next
									End If
								End If
							End If
						Next
					End If
					System.Windows.Forms.Application.DoEvents()
				Next
				' Logs progress every tailShapeScanLimit third stars.
				If v Mod tailShapeScanLimit = 0 Then
					LogMessage("On 3rd star " & v & " of " & imageStarCount - 1 & " @ " & Now)
				End If
			Next
		End If


		LogMessage("Finished shape comparison @ " & Now)

		Beep()
		ShowMessage("Failure - tried all star combinations: " & shapesTested & "+" & shapes4Tested & " shapes tested with " & thirdStarMatches & "+" & shapeMatchCount & " potential matches")

		imagePlate.detachFits()

		' close the connection
		sqlCon.Close()

		Return False

	End Function

	''' <summary>
	''' Loads settings, copies the plugin DLL into the store folder once (a marker file records that
	''' this was done), and records the executable folder in exepath.ini. A non-empty fileToSolve
	''' makes the form solve that file and close without filling its controls.
	''' </summary>
	Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Call LoadConfig()

		If Not FileExists(GetStorePath() & "plugin_v_1_2_present") Then
			Dim fso
			Dim F

			fso = CreateObject("Scripting.FileSystemObject")
			F = fso.GetFile(GetEXEPath() & "skysolve_plugin.dll")
			F.Copy(GetStorePath() & "skysolve_plugin.dll")
			F = fso.CreateTextFile(GetStorePath() & "plugin_v_1_2_present")

			F = Nothing
			fso = Nothing
		End If

		'Create/overwrite exepath.ini file
		Dim file As New StreamWriter(GetStorePath() & "exepath.ini")
		file.WriteLine(GetEXEPath())
		file.Flush()
		file.Close()
		file = Nothing

		If fileToSolve.Length > 0 Then
			Call SolveImageFile(fileToSolve)
			Me.Close()
			Exit Sub
		End If

		TextTimeLimit.Text = CStr(timeLimit)
		TextDistanceThreshold.Text = CStr(distanceThreshold)
		TextGeometryTolerance.Text = CStr(geometryTolerance)
		TextLowDec.Text = CStr(lowDec)
		TextHighDec.Text = CStr(highDec)
		TextCatalogPath.Text = catalogPath
		' Any other catalog code leaves the combo box unselected.
		If catalogType = 3 Then
			ComboBoxCatalog.SelectedIndex = 0
		ElseIf catalogType = 5 Then
			ComboBoxCatalog.SelectedIndex = 1
		End If
	End Sub

	''' <summary>
	''' Reads the settings fields, saves them, and hides the form while the solve runs; CInt and
	''' CSng throw on text that is not numeric.
	''' </summary>
	Private Sub ButtonSolve_Click(ByVal sender As System.Object, _
						 ByVal e As System.EventArgs) Handles ButtonSolve.Click
		Dim imagePath As String

		imagePath = TextImagePath.Text

		timeLimit = CInt(TextTimeLimit.Text)
		distanceThreshold = CSng(TextDistanceThreshold.Text)
		geometryTolerance = CSng(TextGeometryTolerance.Text)
		catalogPath = TextCatalogPath.Text

		Call SaveConfig()

		Me.Hide()

		Call SolveImageFile(imagePath)

		Me.Show()
	End Sub

	''' <summary>
	''' Opens logfile.txt in the store folder, replacing the previous one, before anything logs. The
	''' log form is shown, and DoEvents lets it paint before the long solve blocks the UI thread.
	''' </summary>
	Private Sub SolveImageFile(ByRef imagePath As String)
		Dim file As New StreamWriter(GetStorePath() & "logfile.txt")

		logfile = file

		If Not FileExists(imagePath) Then
			ShowMessage("Specified image file '" & imagePath & "' does not exist")
			logfile.Close()
			Exit Sub
		End If

		fLogForm.TextLog.Clear()
		fLogForm.ButtonAbort.Text = "Abort Current Plate Solve"
		fLogForm.Show()
		System.Windows.Forms.Application.DoEvents()

		LogMessage("SkySolve by Sam Example (sam@mail.example) - Version " & AppVersion)

		SolveImage(imagePath, timeLimit)

		logfile.Close()

		fLogForm.Hide()
	End Sub

	''' <summary>
	''' Estimates the field needed to reach a catalog star count. At random sky positions it grows
	''' the field one arcminute at a time, starting at 2, until the catalog plate returns at least
	''' 13 stars, then logs the running average. The outer loop has no exit, and logfile must
	''' already be open.
	''' </summary>
	Private Sub FindMinimumFov()
		Dim targetFov As Single

		Dim random As System.Random

		Dim starCount As Integer

		Dim AsppHoriz As Single
		Dim AsppVert As Single

		Dim fovCount As Double
		Dim cumFov As Double

		Dim starSearchSuccess As Boolean

		Dim targetMaxMag As Integer

		random = New System.Random

		' targetMaxMag is compared with the star count below, not used as a magnitude limit: 9
		' plus 4 gives 13 stars.
		targetMaxMag = 9
		targetMaxMag = targetMaxMag + 4 'Compensation factor based on experiment for use on plates

		'Make sure we have access to a version of PinPoint
		plate = CreateObject("PinPoint.Plate")

		plate.Catalog = 5 'USNO A2.0
		plate.CatalogPath = catalogPath
		plate.Attachnoimage(GetEXEPath() & "extract.fit")
		plate.CatalogExpansion = 0

		plate.ExposureStartTime = Now

		fovCount = 0
		cumFov = 0

		Do

			' RA is drawn uniformly over 0..24 hours and Dec uniformly over -90..90 degrees.
			plate.rightascension = random.NextDouble() * 24
			plate.declination = random.NextDouble() * 180 - 90

			plate.CatalogMaximumMagnitude = 20

			'Start with 1 arcmin
			targetFov = 1
			starCount = 0

			While starCount < targetMaxMag

				targetFov = targetFov + 1
				' Same scale rule as GenerateIndex: a plate 1000 pixels across spans targetFov
				' arcminutes.
				AsppVert = targetFov * 60 / 1000 'arcsecs per pixel vert
				AsppHoriz = AsppVert

				plate.ArcsecPerPixelHoriz = AsppHoriz
				plate.ArcsecPerPixelVert = AsppVert

				On Error Resume Next

				starSearchSuccess = plate.FindCatalogStars

				If Not (starSearchSuccess) Then
					LogMessage("Error getting catalog stars")
					starCount = 0
				Else
					starCount = plate.catalogstars.count
				End If

				On Error GoTo 0

				System.Windows.Forms.Application.DoEvents()

			End While

			fovCount = fovCount + 1

			cumFov += targetFov

			LogMessage("Reached target catalog stars with a fov of " & targetFov & " (Average = " & cumFov / fovCount & ")")

		Loop

	End Sub

	''' <summary>
	''' Settings are saved before the form closes.
	''' </summary>
	Private Sub ButtonClose_Click(ByVal sender As System.Object, _
						  ByVal e As System.EventArgs) Handles ButtonClose.Click

		Call SaveConfig()

		Me.Close()

	End Sub

	''' <summary>
	''' Remembers the chosen file's folder as the next starting folder; SaveConfig writes it to
	''' config.ini.
	''' </summary>
	Private Sub ButtonBrowse_Click(ByVal sender As System.Object, _
								ByVal e As System.EventArgs) Handles ButtonBrowse.Click
		OpenFileDialog1.InitialDirectory = lastPath
		If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
			TextImagePath.Text = OpenFileDialog1.FileName
			lastPath = IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
		End If
	End Sub

	Private Sub ButtonBrowseCatalog_Click(ByVal sender As System.Object, _
								ByVal e As System.EventArgs) Handles ButtonBrowseCatalog.Click

		catalogPath = BrowseForDirectory("Select the directory containing the star catalog", catalogPath)
		TextCatalogPath.Text = catalogPath

	End Sub

	''' <summary>
	''' Validates the reference field and the declination limits, and checks that the catalog folder
	''' holds a file the chosen catalog is expected to contain. It enforces a reference field of at
	''' least minTargetFov + 6 (14 for GSC, 12 for USNO A2.0), then saves settings and runs
	''' GenerateIndex with the log form shown.
	''' </summary>
	Private Sub ButtonCreateDatabase_Click(ByVal sender As System.Object, _
						 ByVal e As System.EventArgs) Handles ButtonCreateDatabase.Click

		Dim refFov As Single

		Try
			refFov = CSng(TextRefFov.Text)
		Catch
			MsgBox("Invalid Reference FOV - please enter a number")
			Exit Sub
		End Try

		Try
			highDec = CSng(TextHighDec.Text)
		Catch
			MsgBox("Invalid High Dec - please enter a number")
			Exit Sub
		End Try

		Try
			lowDec = CSng(TextLowDec.Text)
		Catch
			MsgBox("Invalid Low Dec - please enter a number")
			Exit Sub
		End Try

		catalogPath = TextCatalogPath.Text

		If ComboBoxCatalog.SelectedIndex = 0 Then
			catalogType = 3
			minTargetFov = MinTargetFovGSC
			If Not (FileExists(catalogPath & "\tables\REGIONS.TBL")) Then
				MsgBox("Catalog path incorrect - does not seem to point to a valid GSC catalog")
				Exit Sub
			End If
		ElseIf ComboBoxCatalog.SelectedIndex = 1 Then
			catalogType = 5
			minTargetFov = MinTargetFovUSNOA2_0
			If Not (FileExists(catalogPath & "\zone0900.acc")) Then
				MsgBox("Catalog path incorrect - does not seem to point to a valid USNO A2.0 catalog")
				Exit Sub
			End If
		End If

		'Fov checks
		If refFov < (minTargetFov + 6) Then
			MsgBox("Reference fov of " & refFov & "arcmins is too small - must be at least " & minTargetFov + 6 & "arcmins using this catalog")
			Exit Sub
		End If

		Call SaveConfig()

		Me.Hide()

		fLogForm.TextLog.Clear()
		fLogForm.ButtonAbort.Text = "Abort Database Generation"
		fLogForm.Show()
		System.Windows.Forms.Application.DoEvents()

		Call GenerateIndex(refFov, lowDec, highDec)

		fLogForm.Hide()

		Me.Show()
	End Sub

	Private Sub ButtonAbout_Click(ByVal sender As System.Object, _
						  ByVal e As System.EventArgs) Handles ButtonAbout.Click
		MsgBox("SkySolve by Sam Example (sam@mail.example) - Version " & AppVersion)
	End Sub
End Class

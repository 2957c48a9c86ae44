''' <summary>
''' Goes through the library's public classes as a COM caller would, with finger images drawn here
''' and put in the scanner stand-in's folder. The tests share that folder, so they stay in this one
''' class, whose tests xunit runs one at a time.
''' </summary>
Public Class BiometricTests
	Implements IDisposable

	''' <summary>
	''' xunit makes a new instance for each test, so each test gets its own empty scanner folder.
	''' </summary>
	Private ReadOnly Scanner As String = Directory.CreateTempSubdirectory("scanner").FullName
	Private ReadOnly Client As New BiometricClient()
	Private ReadOnly Captured As New AutoResetEvent(False)

	Public Sub New()
		' The variable is process-wide, so tests that ran at the same time would see each other's
		' folder.
		Environment.SetEnvironmentVariable("FINGER_SCANNER_DIR", Scanner)
		AddHandler Client.CapturedCompleted, Sub() Captured.Set()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Client.Dispose()
		' Deleting the folder recursively also removes any image that a test left untaken.
		Directory.Delete(Scanner, True)
	End Sub

	''' <summary>A 128 by 128 grey finger with ridges 8 pixels apart, straight at an angle or in rings, and noise from the seed.</summary>
	Private Shared Function Finger(rings As Boolean, Optional angle As Double = 0, Optional seed As Integer = 0) As Byte()
		Dim random As New Random(seed)
		' Each pixel is 128 plus 100 times the sine, with noise of -25 to 25, so values stay
		' within 3..253 and Clamp changes none of them.
		Return Enumerable.Range(0, 128 * 128).Select(Function(i)
			Dim x = i Mod 128 - 64, y = i \ 128 - 64
			' Straight fingers vary along the direction given by angle, so angle 0 gives vertical
			' stripes. Sine of across times pi over 4 repeats every 8 pixels, which is 16 ridges
			' across 128.
			Dim across = If(rings, Math.Sqrt(x * x + y * y), x * Math.Cos(angle) + y * Math.Sin(angle))
			Return CByte(Math.Clamp(128 + 100 * Math.Sin(across * Math.PI / 4) + random.Next(-25, 26), 0, 255))
		End Function).ToArray()
	End Function

	Private Function Capture(pixels As Byte()) As CapturedSubject
		' The file name is fixed, so the folder never holds more than this one image for a capture
		' to take.
		Using stream = File.Create(Path.Combine(Scanner, "finger.png"))
			Call New StbImageWriteSharp.ImageWriter().WritePng(pixels, 128, 128, StbImageWriteSharp.ColorComponents.Grey, stream)
		End Using
		Client.StartCapture()
		' The 10-second limit turns a CapturedCompleted that never arrives into a failed test
		' instead of a hang.
		Assert.True(Captured.WaitOne(10000))
		Return Client.CapturedSubject
	End Function

	<Fact>
	Public Sub CaptureGivesImageTemplateQualityAndG()
		Dim subject = Capture(Finger(False))
		Assert.False(Client.HasError)
		Assert.Equal(128, StbImageSharp.ImageResult.FromMemory(subject.Image).Width)
		Assert.NotEmpty(subject.Template)
		Assert.InRange(subject.Quality, Client.FingersQualityThreshold, 100)
		Assert.InRange(subject.G, 1, 255)

		' An all-128 image has no contrast, so its quality is 0, which is below the threshold; the
		' capture gives Nothing and sets HasError.
		Assert.Null(Capture(Enumerable.Repeat(CByte(128), 128 * 128).ToArray()))
		Assert.True(Client.HasError)
	End Sub

	<Fact>
	Public Sub CancelCaptureEndsTheWaitForAFinger()
		Client.StartCapture()
		' The folder is empty, so the capture is still waiting when it is canceled, and
		' CapturedCompleted must still fire with the error.
		Client.CancelCapture()
		Assert.True(Captured.WaitOne(10000))
		Assert.True(Client.HasError)
		Assert.Contains("Canceled", Client.Error.Message)
	End Sub

	<Fact>
	Public Sub GeneralizeJoinsTemplatesOfOneFingerOnly()
		Dim first = Capture(Finger(False, seed:=1)).Template, second = Capture(Finger(False, seed:=2)).Template
		Dim generalized = Client.Generalize(first, second, Capture(Finger(False, seed:=3)).Template)
		Assert.NotNull(generalized)
		Assert.False(Client.HasError)
		Assert.InRange(Client.GetG(generalized), 1, 255)

		' Ring ridges point every way, so that template is not the same finger as the straight
		' ones and generalization gives Nothing.
		Assert.Null(Client.Generalize(first, second, Capture(Finger(True)).Template))
		Assert.Null(Client.Generalize(first, second, New Byte() {1, 2, 3}))
		Assert.True(Client.HasError)
	End Sub

	<Fact>
	Public Sub GetGReadsTemplatesAndBareFingerRecords()
		Dim subject = Capture(Finger(False))
		Assert.Equal(subject.G, Client.GetG(subject.Template))
		' This unwraps the template to its first record and saves that bare, so GetGByTemplate
		' must read a record that is not wrapped in a template.
		Dim record = New Neurotec.Biometrics.NTemplate(subject.Template).Fingers.Records(0).Save().ToArray()
		Assert.Equal(subject.G, BiometricClient.GetGByTemplate(record))
	End Sub

	<Fact>
	Public Sub PerformeMatchIdentifiesTheProbeInTheList()
		Dim straight = Capture(Finger(False, seed:=1)).Template, rings = Capture(Finger(True, seed:=2)).Template
		Dim probe = Capture(Finger(False, seed:=3)).Template, unknown = Capture(Finger(False, Math.PI / 2, 4)).Template
		Using matcher As New BiometricMatcher()
			' The list holds the probe itself under an empty id, yet the result expected below is
			' id 1.
			matcher.AddTemplateToMatchingList("", probe)
			matcher.AddTemplateToMatchingList("1", straight)
			matcher.AddTemplateToMatchingList("2", rings)
			matcher.SetTemplateToMatch(probe)
			Assert.True(matcher.PerformeMatch())
			Assert.Equal("1", matcher.MatchingResult.Id)
			' 48 matches NFExtractor.SameFingerScore, the score from which two records count as
			' one finger.
			Assert.InRange(matcher.MatchingResult.Score, 48, 100)

			' Turned 90 degrees, the stripes run the other way, so the doubled-angle direction
			' vectors point opposite to straight's and the probe does not match at the default
			' threshold.
			matcher.SetTemplateToMatch(unknown)
			Assert.False(matcher.PerformeMatch())
			matcher.MatchingThresholdPercentage = 100
			Assert.True(matcher.PerformeMatch())

			matcher.ClearMatchingList()
			' After clearing, rings is the only entry, so any match must name id 3.
			matcher.AddTemplateToMatchingList("3", rings)
			matcher.SetTemplateToMatch(straight)
			Assert.True(matcher.PerformeMatch())
			Assert.Equal("3", matcher.MatchingResult.Id)
		End Using
	End Sub

	<Fact>
	Public Sub DisposeTwiceDoesNothingMore()
		Dim matcher As New BiometricMatcher()
		matcher.Dispose()
		matcher.Dispose()
		Client.Dispose()
		' The class's own Dispose disposes Client a third time after this test ends.
		Client.Dispose()
	End Sub
End Class

''' <summary>
''' Plays the COM caller's part: captures fingers from the scanner folder (FINGER_SCANNER_DIR),
''' generalizes the first three, and identifies the last capture against them.
''' </summary>
Module Program
	Sub Main(args As String())
		Trace.Listeners.Add(New ConsoleTraceListener())
		' Without an argument the program makes four captures; a non-numeric first argument makes
		' Integer.Parse throw before any capture starts.
		Dim count = If(args.Length > 0, Integer.Parse(args(0)), 4)
		Dim templates As New List(Of Byte())
		Dim stopped = False
		' The AutoResetEvent lets the main thread wait through exactly one CapturedCompleted for
		' each StartCapture.
		Using client As New BiometricClient(), captured As New AutoResetEvent(False)
			AddHandler client.CapturedCompleted, Sub() captured.Set()
			AddHandler Console.CancelKeyPress, Sub(sender, e)
				' Setting Cancel keeps the process alive, so the loop can end and both Using
				' blocks can dispose.
				e.Cancel = True
				stopped = True
				client.CancelCapture()
			End Sub
			For i = 1 To count
				If stopped Then Exit For
				Console.WriteLine("Capture {0}: waiting for a finger", i)
				client.StartCapture()
				' This waits with no timeout, so the loop relies on CapturedCompleted being raised
				' on every outcome, errors and cancellations included.
				captured.WaitOne()
				If client.HasError Then
					Console.WriteLine("Capture {0}: {1}", i, client.Error.Message)
				Else
					Dim subject = client.CapturedSubject
					File.WriteAllBytes($"capture{i}.jpg", subject.Image)
					templates.Add(subject.Template)
					Console.WriteLine("Capture {0}: quality {1}, G {2}, template {3} bytes, image capture{0}.jpg", i, subject.Quality, subject.G, subject.Template.Length)
				End If
			Next
			' A failed capture adds no template, so four tries with one failure leave exactly
			' three.
			If templates.Count < 3 Then
				Console.WriteLine("Fewer than three fingers were captured, so nothing is generalized or matched.")
				Return
			End If

			Dim generalized = client.Generalize(templates(0), templates(1), templates(2))
			Console.WriteLine(If(generalized Is Nothing, "Generalize: no template" & If(client.HasError, ": " & client.Error.Message, ""), "Generalize: G " & client.GetG(generalized)))

			Using matcher As New BiometricMatcher()
				For i = 0 To 2
					matcher.AddTemplateToMatchingList((i + 1).ToString(), templates(i))
				Next
				' The probe is the last template kept; with exactly three, it is also the list
				' entry with id 3.
				matcher.SetTemplateToMatch(templates.Last())
				Dim matched = matcher.PerformeMatch()
				Console.WriteLine("PerformeMatch: {0}", matched)
				If matched Then Console.WriteLine("Match: id {0}, score {1}", matcher.MatchingResult.Id, matcher.MatchingResult.Score)
				If matcher.HasError Then Console.WriteLine("Match: {0}", matcher.Error.Message)
			End Using
		End Using
	End Sub
End Module

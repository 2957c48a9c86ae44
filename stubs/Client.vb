' Stand-in for the SDK's biometric engine and client. The engine makes finger templates from grey
' images and identifies them against the subjects it has enrolled. The client adds the finger
' scanner, a device that here is the folder named by FINGER_SCANNER_DIR: each capture takes the
' first image file there by name and deletes it.
Namespace Neurotec.Biometrics
	Public Class NBiometricEngine
		Private ReadOnly Enrolled As New Dictionary(Of String, NTemplate)
		Public Property BiometricTypes As NBiometricType
		Public Property FingersQualityThreshold As Byte = 40
		Public Property MatchingThreshold As Integer
		Public Property MatchingFirstResultOnly As Boolean
		Public ReadOnly Property IsDisposed As Boolean

		''' <summary>The stand-in has nothing to load.</summary>
		Public Sub Initialize()
		End Sub

		Public Function CreateTask(operations As NBiometricOperations, subject As NSubject) As NBiometricTask
			Dim task As New NBiometricTask(operations)
			If subject IsNot Nothing Then task.Subjects.Add(subject)
			Return task
		End Function

		''' <summary>Runs the task's operations on each subject; a task that fails gets an Error naming its status.</summary>
		Public Function PerformTask(task As NBiometricTask) As NBiometricTask
			Dim cause As Exception = Nothing
			Try
				task.Status = Perform(task)
			Catch ex As Exception
				task.Status = NBiometricStatus.InternalError : cause = ex
			End Try
			task.Error = If(task.Status = NBiometricStatus.Ok, Nothing, New Exception("The biometric task ended with status " & task.Status.ToString() & ".", cause))
			Return task
		End Function

		Private Function Perform(task As NBiometricTask) As NBiometricStatus
			For Each subject In task.Subjects
				For Each finger In subject.Fingers
					Dim status = If(task.Operations.HasFlag(NBiometricOperations.Capture), Capture(finger), NBiometricStatus.Ok)
					If status = NBiometricStatus.Ok AndAlso task.Operations.HasFlag(NBiometricOperations.CreateTemplate) Then status = CreateTemplate(subject, finger)
					If status <> NBiometricStatus.Ok Then Return status
				Next
				If task.Operations.HasFlag(NBiometricOperations.Enroll) AndAlso Not Enrolled.TryAdd(subject.Id, subject.GetTemplate()) Then Return NBiometricStatus.DuplicateId
			Next
			Return NBiometricStatus.Ok
		End Function

		''' <summary>An engine alone has no scanner.</summary>
		Protected Overridable Function Capture(finger As NFinger) As NBiometricStatus
			Return NBiometricStatus.SourceNotFound
		End Function

		''' <summary>Quality from the image's contrast; G from the ridges crossed along the middle row; per block of the grid the ridge direction from the grey level's gradients.</summary>
		Private Function CreateTemplate(subject As NSubject, finger As NFinger) As NBiometricStatus
			Dim width = finger.Image.Width, height = finger.Image.Height, p = finger.Image.Pixels.Select(Function(v) CInt(v)).ToArray()
			Dim mean = p.Average()
			Dim quality = CByte(Math.Min(100, Math.Sqrt(p.Average(Function(v) (v - mean) ^ 2)) * 100 / 64))
			finger.Objects.Add(New NFAttributes(quality))
			If quality < FingersQualityThreshold Then Return NBiometricStatus.QualityCheckFailed
			Dim middle = (height \ 2) * width
			Dim ridges = Enumerable.Range(middle + 1, width - 1).Count(Function(i) (p(i) > mean) <> (p(i - 1) > mean))
			Dim features(NFRecord.FeatureCount - 1) As Byte
			For block = 0 To NFRecord.Grid * NFRecord.Grid - 1
				Dim left = (block Mod NFRecord.Grid) * width \ NFRecord.Grid, top = (block \ NFRecord.Grid) * height \ NFRecord.Grid
				Dim xx = 0.0, yy = 0.0, xy = 0.0
				For y = Math.Max(1, top) To Math.Min(height - 2, top + height \ NFRecord.Grid - 1)
					For x = Math.Max(1, left) To Math.Min(width - 2, left + width \ NFRecord.Grid - 1)
						Dim gx = p(y * width + x + 1) - p(y * width + x - 1), gy = p((y + 1) * width + x) - p((y - 1) * width + x)
						xx += gx * gx : yy += gy * gy : xy += gx * gy
					Next
				Next
				Dim energy = Math.Max(1, xx + yy)
				features(2 * block) = CByte(128 + Math.Round(127 * (xx - yy) / energy))
				features(2 * block + 1) = CByte(128 + Math.Round(127 * 2 * xy / energy))
			Next
			subject.SetTemplate(New NTemplate(New NFRecord(CByte(Math.Min(255, ridges)), features).Save()))
			Return NBiometricStatus.Ok
		End Function

		''' <summary>Scores the subject's template against each enrolled one and keeps, best first, those that reach MatchingThreshold.</summary>
		Public Function Identify(subject As NSubject) As NBiometricStatus
			Dim probe = subject.GetTemplate().Fingers.Records
			Dim results = Enrolled.Select(Function(e) New NMatchingResult(e.Key, probe.Max(Function(a) e.Value.Fingers.Records.Max(Function(b) NFRecord.Score(a, b))))).
				Where(Function(r) r.Score >= MatchingThreshold).OrderByDescending(Function(r) r.Score).ToList()
			subject.MatchingResults.Clear()
			subject.MatchingResults.AddRange(If(MatchingFirstResultOnly, results.Take(1), results))
			Return If(results.Count > 0, NBiometricStatus.Ok, NBiometricStatus.MatchNotFound)
		End Function

		''' <summary>Removes every enrolled subject.</summary>
		Public Sub Clear()
			Enrolled.Clear()
		End Sub

		Public Sub Dispose()
			_IsDisposed = True
			Clear()
		End Sub
	End Class
End Namespace

Namespace Neurotec.Biometrics.Client
	Public Class NBiometricClient
		Inherits NBiometricEngine
		Private Shared ReadOnly CaptureTimeout As TimeSpan = TimeSpan.FromSeconds(30)
		Private Shared ReadOnly ImageFiles As String() = {".png", ".jpg", ".jpeg", ".bmp"}
		Private Canceled As Boolean
		Public Property UseDeviceManager As Boolean

		''' <summary>Performs the task on another thread; the callback's IAsyncResult carries the state.</summary>
		Public Function BeginPerformTask(task As NBiometricTask, callback As AsyncCallback, state As Object) As IAsyncResult
			Canceled = False
			Dim work = Threading.Tasks.Task.Factory.StartNew(Function(s) PerformTask(task), state)
			work.ContinueWith(Sub(t) callback(t))
			Return work
		End Function

		Public Function EndPerformTask(result As IAsyncResult) As NBiometricTask
			Return CType(result, Threading.Tasks.Task(Of NBiometricTask)).Result
		End Function

		''' <summary>Ends a capture that waits for a finger.</summary>
		Public Sub Cancel()
			Canceled = True
		End Sub

		''' <summary>Waits, polling, for an image in the scanner's folder, then takes the first by name and deletes it.</summary>
		Protected Overrides Function Capture(finger As NFinger) As NBiometricStatus
			Dim folder = Environment.GetEnvironmentVariable("FINGER_SCANNER_DIR")
			If Not UseDeviceManager OrElse String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return NBiometricStatus.SourceNotFound
			Dim deadline = DateTime.UtcNow + CaptureTimeout
			Do Until Canceled OrElse IsDisposed
				Dim file = Directory.GetFiles(folder).Where(Function(f) ImageFiles.Contains(Path.GetExtension(f).ToLowerInvariant())).OrderBy(Function(f) f, StringComparer.Ordinal).FirstOrDefault()
				If file IsNot Nothing Then
					Dim data = IO.File.ReadAllBytes(file)
					IO.File.Delete(file)
					finger.Image = New NImage(data)
					Return NBiometricStatus.Ok
				End If
				If DateTime.UtcNow > deadline Then Return NBiometricStatus.Timeout
				Threading.Thread.Sleep(100)
			Loop
			Return NBiometricStatus.Canceled
		End Function
	End Class
End Namespace

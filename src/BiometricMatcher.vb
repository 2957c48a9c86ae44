' Matches one fingerprint template against a list of stored templates with a Neurotec biometric
' client, and exposes this to COM. Callers fill the list with AddTemplateToMatchingList, set
' TemplateToMatch and the threshold, then call PerformeMatch. PerformeMatch enrolls the list into
' a cleared client and identifies the probe against it. The client and its enroll task live as
' long as the object and are released by Dispose. The result or task error of the latest match is
' kept for reading afterwards.
Imports System.Runtime.InteropServices
Imports Neurotec.Licensing
Imports System.Diagnostics.Tracing

<ComClass(BiometricMatcher.ClassId, BiometricMatcher.InterfaceId, BiometricMatcher.EventsId)> _
Public Class BiometricMatcher
	Implements IDisposable
	''' <summary>
	''' Fixed COM identities for the class, its interface and its events; changing them breaks
	''' existing COM registrations.
	''' </summary>
	Public Const ClassId As String = "7ac6cdc4-e70a-45e9-a687-3cc17a8f516d"
	Public Const InterfaceId As String = "5484e8b7-e821-4496-9b3b-14dd2a7ca63d"
	Public Const EventsId As String = "894bbede-5ad8-4870-b36d-547e6f2fecbf"

	''' <summary>
	''' Obtains the finger extraction and matching licenses, one component at a time, from the
	''' server given by Utilities.Address and Utilities.Port.
	''' </summary>
	Private Shared Sub RegisterLicensing()
		Dim components = New String() {"Biometrics.FingerExtraction", "Biometrics.FingerMatching"}
		For Each component In components
			NLicense.ObtainComponents(Address, Port, component)
		Next
	End Sub

	''' <summary>
	''' Runs once before the type is first used, so licenses are requested before any client is
	''' built.
	''' </summary>
	Shared Sub New()
		RegisterLicensing()
	End Sub

	Private Client As Neurotec.Biometrics.Client.NBiometricClient
	Private Task As Neurotec.Biometrics.NBiometricTask
	''' <summary>
	''' Template to compare
	''' </summary>
	Public Property TemplateToMatch As Byte()

	''' <summary>
	''' Setter for COM callers; the array reference is stored as given, not copied.
	''' </summary>
	Public Sub SetTemplateToMatch(ByRef value As Byte())
		TemplateToMatch = value
	End Sub

	Private _MatchingResult As MatchingResult
	Public ReadOnly Property MatchingResult As MatchingResult
		Get
			Return _MatchingResult
		End Get
	End Property
	Private _Error As Exception
	Public ReadOnly Property [Error] As Exception
		Get
			Return _Error
		End Get
	End Property

	Public ReadOnly Property HasError As Boolean
		Get
			Return [Error] IsNot Nothing
		End Get
	End Property
	''' <summary>
	''' Threshold as a percentage; PerformeMatch converts it to the client's score threshold on
	''' every call.
	''' </summary>
	Private _MatchingThresholdPercentage As Single
	Public Property MatchingThresholdPercentage As Single

		Get
			Return _MatchingThresholdPercentage
		End Get

		Set(value As Single)
			_MatchingThresholdPercentage = value
		End Set
	End Property
	Public Sub New()
		Me.Client = New Neurotec.Biometrics.Client.NBiometricClient() With {.UseDeviceManager = True, .BiometricTypes = Neurotec.Biometrics.NBiometricType.Finger}
		Me.Client.MatchingFirstResultOnly = True
		' Enroll task created with no subjects; AddTemplateToMatchingList fills its subject list
		' and PerformeMatch runs it.
		Me.Task = Me.Client.CreateTask(Neurotec.Biometrics.NBiometricOperations.Enroll, Nothing)
		' The default of 0.01 percent becomes a score threshold of 48 in PerformeMatch.
		Me.MatchingThresholdPercentage = 0.01F
	End Sub

	Public Sub ClearMatchingList()
		Me.Task.Subjects.Clear()
	End Sub

	''' <summary>
	''' Blank ids and null or empty templates are ignored silently; a template that fails to parse
	''' is traced and not added.
	''' </summary>
	Public Sub AddTemplateToMatchingList(ByVal TemplateId As String, ByRef Template As Byte())
		If Not String.IsNullOrWhiteSpace(TemplateId) AndAlso Template IsNot Nothing AndAlso Template.Count > 0 Then
			Try
				Dim subject As Neurotec.Biometrics.NSubject = BiometricClient.GetSubjectByTemplate(Template)
				subject.Id = TemplateId
				Me.Task.Subjects.Add(subject)
			Catch ex As Exception
				TraceManager.Current.TraceError(String.Format("Error parsering template id:{0} Error:{1}", TemplateId, ex.Message), 0)
			End Try

		End If
	End Sub


	Public Function PerformeMatch() As Boolean
		' Clears the previous outcome so that a failed or skipped run never reports stale values.
		Me._MatchingResult = Nothing
		Me._Error = Nothing
		' Percentage p becomes round(-12 * log10(p / 100)), with p / 100 clamped between
		' Double.Epsilon and 1. For example, 0.01 gives -12 * -4 = 48, and 100 or more gives 0.
		' Zero or a negative value gives a very large threshold instead of infinity.
		Me.Client.MatchingThreshold = Math.Max(0, CInt(Math.Round(-12 * Math.Log10(Math.Max(Double.Epsilon, Math.Min(1, MatchingThresholdPercentage / 100))))))
		' Nothing runs without both stored subjects and a probe; the result then stays Nothing and
		' the function returns False.
		If Me.Task.Subjects.Count > 0 AndAlso TemplateToMatch IsNot Nothing AndAlso TemplateToMatch.Length > 0 Then
			' Enrolls the stored list into the emptied client, so Identify below searches those subjects only.
			Me.Client.Clear()
			Me.Client.PerformTask(Me.Task)
			If Me.Task.Status = Neurotec.Biometrics.NBiometricStatus.Ok Then
				Dim subject As Neurotec.Biometrics.NSubject = BiometricClient.GetSubjectByTemplate(TemplateToMatch)
				Dim status As Neurotec.Biometrics.NBiometricStatus = Me.Client.Identify(subject)
				' A non-Ok identify status leaves both MatchingResult and Error unset.
				If status = Neurotec.Biometrics.NBiometricStatus.Ok Then
					Dim result As Neurotec.Biometrics.NMatchingResult = subject.MatchingResults.FirstOrDefault()
					Me._MatchingResult = New MatchingResult(result.Id, result.Score)
				End If
			Else
				' Only a failed enrollment is reported through Error.
				Me._Error = Me.Task.Error
			End If
		End If
		' True only when an identification produced a result.
		Return Me.MatchingResult IsNot Nothing
	End Function


#Region "IDisposable Support"
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Managed objects are disposed only on the explicit path, the client before its task;
		' failures are traced rather than thrown.
		If Not Me.disposedValue Then
			If disposing Then
				If Me.Client IsNot Nothing AndAlso Not Me.Client.IsDisposed Then
					Try
						Me.Client.Dispose()
					Catch ex As Exception
						TraceManager.Current.TraceError(ex, 0)
					End Try
				End If
				If Me.Task IsNot Nothing AndAlso Not Me.Task.IsDisposed Then
					Try
						Me.Task.Dispose()
					Catch ex As Exception
						TraceManager.Current.TraceError(ex, 0)
					End Try
				End If
			End If
			Me.Client = Nothing
			Me.Task = Nothing

		End If
		Me.disposedValue = True
	End Sub

	' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class

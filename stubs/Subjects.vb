' Stand-in for the SDK's subjects, fingers, matching results, tasks and their statuses.
Namespace Neurotec.Biometrics
	Public Enum NBiometricType
		Finger
	End Enum

	<Flags>
	Public Enum NBiometricOperations
		Capture = 1
		CreateTemplate = 2
		Enroll = 4
	End Enum

	Public Enum NBiometricStatus
		Ok
		Canceled
		Timeout
		SourceNotFound
		QualityCheckFailed
		MatchNotFound
		DuplicateId
		InternalError
	End Enum

	Public Class NSubject
		Private Template As NTemplate
		Public Property Id As String
		Public ReadOnly Property Fingers As New List(Of NFinger)
		Public ReadOnly Property MatchingResults As New List(Of NMatchingResult)

		Public Sub SetTemplate(value As NTemplate)
			Template = value
		End Sub

		Public Function GetTemplate() As NTemplate
			Return Template
		End Function
	End Class

	Public Class NFinger
		Public Property Image As NImage
		Public ReadOnly Property Objects As New List(Of NFAttributes)
	End Class

	Public Class NFAttributes
		Public ReadOnly Property Quality As Byte

		Friend Sub New(value As Byte)
			Quality = value
		End Sub
	End Class

	Public Class NMatchingResult
		Public ReadOnly Property Id As String
		Public ReadOnly Property Score As Integer

		Friend Sub New(subjectId As String, value As Integer)
			Id = subjectId : Score = value
		End Sub
	End Class

	Public Class NBiometricTask
		Friend ReadOnly Operations As NBiometricOperations
		Public ReadOnly Property Subjects As New List(Of NSubject)
		Public Property Status As NBiometricStatus
		Public Property [Error] As Exception
		Public ReadOnly Property IsDisposed As Boolean

		Friend Sub New(operations As NBiometricOperations)
			Me.Operations = operations
		End Sub

		Public Sub Dispose()
			_IsDisposed = True
		End Sub
	End Class
End Namespace

''' <summary>
''' Holds a template id and its integer score as a COM-visible pair that is set once at construction
''' and only read afterwards.
''' </summary>
<ComClass(MatchingResult.ClassId, MatchingResult.InterfaceId, MatchingResult.EventsId)>
Public Class MatchingResult
	''' <summary>
	''' These GUIDs give the COM class, interface and events fixed identities, so changing them
	''' breaks already registered COM clients.
	''' </summary>
	Public Const ClassId As String = "80e434f0-eaf7-4fed-9571-88e06dbb4e0a"
	Public Const InterfaceId As String = "c18a446c-5446-435d-8f13-0886c39bfeb0"
	Public Const EventsId As String = "5e291e5a-cfdd-426f-b7b2-673106baa4f1"

	Private _Id As String
	Public ReadOnly Property Id As String
		Get
			Return _Id
		End Get
	End Property
	Private _Score As Integer
	Public ReadOnly Property Score As Integer
		Get
			Return _Score
		End Get
	End Property


	''' <summary>
	''' Friend, so only this assembly creates results; COM callers only read them.
	''' </summary>
	Friend Sub New(ByVal TemplateId As String, ByVal Score As Integer)
		' Both values are stored unchecked, so a null id or any score, negative included, passes
		' straight through.
		Me._Id = TemplateId
		Me._Score = Score
	End Sub
End Class

' Stand-in for the SDK's licence client. There is no licence server here, so it contacts nothing
' and refuses every request.
Namespace Neurotec.Licensing
	Public NotInheritable Class NLicense
		Public Shared Function ObtainComponents(address As String, port As Integer, components As String) As Boolean
			Return False
		End Function
	End Class
End Namespace

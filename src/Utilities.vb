' Licensing server location used by BiometricMatcher when obtaining components.
Imports Neurotec.Licensing

Module Utilities
	Public Port As Integer = 5000
	Public Address As String = "/local"
End Module

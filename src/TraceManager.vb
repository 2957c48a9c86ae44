Namespace Global.System.Diagnostics.Tracing
	''' <summary>
	''' Writes the library's errors through System.Diagnostics.Trace, so that a caller's trace listeners see them.
	''' </summary>
	Friend NotInheritable Class TraceManager
		Public Shared ReadOnly Property Current As New TraceManager()

		Public Sub TraceError(ex As Exception, eventId As Integer)
			TraceError(ex.ToString(), eventId)
		End Sub

		Public Sub TraceError(message As String, eventId As Integer)
			Trace.TraceError("[{0}] {1}", eventId, message)
		End Sub
	End Class
End Namespace

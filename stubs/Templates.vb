' Stand-in for the SDK's finger records, templates and extractor. A record holds plain features,
' not a fingerprint algorithm's: G, and per block of a coarse grid the ridge direction.
Namespace Neurotec.Biometrics
	Public Class NFRecord
		Friend Const Grid As Integer = 8
		Friend Const FeatureCount As Integer = 2 * Grid * Grid
		Friend Const Size As Integer = 4 + 1 + FeatureCount

		Public ReadOnly Property G As Byte
		''' <summary>Per block, the doubled ridge angle as a vector (cos, sin) scaled by how clear the ridges are, each part as 128 + 127 * value.</summary>
		Friend ReadOnly Features As Byte()

		Friend Sub New(ridgeCount As Byte, blockDirections As Byte())
			G = ridgeCount : Features = blockDirections
		End Sub

		''' <summary>Reads a bare record as Save writes it; anything else is a FormatException.</summary>
		Public Sub New(buffer As Byte())
			Dim body = NBuffer.Unwrap(buffer, "NFRC")
			If body.Length <> 1 + FeatureCount Then Throw New FormatException("The finger record has the wrong size.")
			G = body(0) : Features = body.Skip(1).ToArray()
		End Sub

		Public Function Save() As NBuffer
			Return NBuffer.Wrap("NFRC", Features.Prepend(G))
		End Function

		''' <summary>The cosine similarity of two records' direction fields, from 0 to 100, rounded down so that only the same features score 100.</summary>
		Friend Shared Function Score(a As NFRecord, b As NFRecord) As Integer
			Dim dot = 0.0, normA = 0.0, normB = 0.0
			For i = 0 To FeatureCount - 1
				Dim x = CInt(a.Features(i)) - 128, y = CInt(b.Features(i)) - 128
				dot += x * y : normA += x * x : normB += y * y
			Next
			If normA = 0 OrElse normB = 0 Then Return 0
			Return Math.Max(0, CInt(Math.Floor(100 * dot / Math.Sqrt(normA * normB))))
		End Function
	End Class

	Public Class NTemplate
		Public ReadOnly Property Fingers As New NFingerRecords()

		''' <summary>Reads a template as Save writes it; anything else is a FormatException.</summary>
		Public Sub New(buffer As Byte())
			Dim body = NBuffer.Unwrap(buffer, "NTPL")
			For offset = 0 To body.Length - 1 Step NFRecord.Size
				Fingers.Records.Add(New NFRecord(body.Skip(offset).Take(NFRecord.Size).ToArray()))
			Next
		End Sub

		''' <summary>A template that holds the one record that NFRecord.Save wrote.</summary>
		Public Sub New(record As NBuffer)
			Fingers.Records.Add(New NFRecord(record.ToArray()))
		End Sub

		Public Function Save() As NBuffer
			Return NBuffer.Wrap("NTPL", Fingers.Records.SelectMany(Function(r) r.Save().ToArray()))
		End Function
	End Class

	Public Class NFingerRecords
		Public ReadOnly Property Records As New List(Of NFRecord)
	End Class

	Public Enum NfeExtractionStatus
		None
		TemplateCreated
		GeneralizationFailed
	End Enum

	Public Class NFExtractor
		''' <summary>The score from which two records count as one finger.</summary>
		Friend Const SameFingerScore As Integer = 48

		''' <summary>Averages the records into one when each matches every other; else, or with fewer than two, Nothing.</summary>
		Public Function Generalize(records As NFRecord(), ByRef status As NfeExtractionStatus, ByRef retrainEventsCount As Integer) As NFRecord
			If records.Length < 2 OrElse Not records.All(Function(a) records.All(Function(b) NFRecord.Score(a, b) >= SameFingerScore)) Then
				status = NfeExtractionStatus.GeneralizationFailed
				Return Nothing
			End If
			status = NfeExtractionStatus.TemplateCreated
			Return New NFRecord(CByte(records.Average(Function(r) r.G)), Enumerable.Range(0, NFRecord.FeatureCount).Select(Function(i) CByte(records.Average(Function(r) r.Features(i)))).ToArray())
		End Function

		''' <summary>The stand-in holds nothing to release.</summary>
		Public Sub Dispose()
		End Sub
	End Class
End Namespace

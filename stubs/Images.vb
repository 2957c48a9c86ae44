' Stand-in for the SDK's buffers and images: a grey image, decoded from PNG, JPEG or BMP, that
' saves as JPEG.
Namespace Neurotec
	Public Class NBuffer
		Private ReadOnly Data As Byte()

		Friend Sub New(data As Byte())
			Me.Data = data
		End Sub

		Public Function ToArray() As Byte()
			Return CType(Data.Clone(), Byte())
		End Function

		''' <summary>The bytes after the magic, or a FormatException when the buffer does not start with it.</summary>
		Friend Shared Function Unwrap(buffer As Byte(), magic As String) As Byte()
			Dim head = Text.Encoding.ASCII.GetBytes(magic)
			If buffer Is Nothing OrElse Not buffer.Take(head.Length).SequenceEqual(head) Then Throw New FormatException("The buffer holds no " & magic & " data.")
			Return buffer.Skip(head.Length).ToArray()
		End Function

		Friend Shared Function Wrap(magic As String, body As IEnumerable(Of Byte)) As NBuffer
			Return New NBuffer(Text.Encoding.ASCII.GetBytes(magic).Concat(body).ToArray())
		End Function
	End Class
End Namespace

Namespace Neurotec.Images
	Public Enum NImageFormat
		Jpeg
	End Enum

	Public Class NImage
		Friend ReadOnly Width As Integer, Height As Integer, Pixels As Byte()

		Friend Sub New(file As Byte())
			Dim decoded = StbImageSharp.ImageResult.FromMemory(file, StbImageSharp.ColorComponents.Grey)
			Width = decoded.Width : Height = decoded.Height : Pixels = decoded.Data
		End Sub

		Public Function Save(format As NImageFormat) As NBuffer
			Using stream As New MemoryStream()
				Call New StbImageWriteSharp.ImageWriter().WriteJpg(Pixels, Width, Height, StbImageWriteSharp.ColorComponents.Grey, stream, 90)
				Return New NBuffer(stream.ToArray())
			End Using
		End Function
	End Class
End Namespace

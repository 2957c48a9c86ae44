' Wraps a captured finger and its subject, taking the subject's template at construction and
' exposing JPEG image bytes, serialized template bytes and quality values. The image and template
' arrays are built on first read and then cached. Later changes to the finger or subject are
' therefore not reflected in them.
Imports Neurotec.Biometrics

<ComClass(CapturedSubject.ClassId, CapturedSubject.InterfaceId, CapturedSubject.EventsId)>
Public Class CapturedSubject
	Public Const ClassId As String = "de27466f-d235-4cb4-b29e-fb8ab7fd13a4"
	Public Const InterfaceId As String = "5bc24197-fa78-40e1-97cd-b8951e00b3f9"
	Public Const EventsId As String = "55e9328f-5974-4de4-9124-0efc387a4f5b"
	Private Subject As Neurotec.Biometrics.NSubject
	Private Finger As Neurotec.Biometrics.NFinger
	Private SubjectTemplate As Neurotec.Biometrics.NTemplate
	Private _Image As Byte()
	Private _Template As Byte()
	Public ReadOnly Property Image As Byte()
		Get
			If Me.Subject IsNot Nothing AndAlso _Image Is Nothing Then
				_Image = GetImage()
			End If
			Return _Image
		End Get
	End Property
	Public ReadOnly Property Template As Byte()
		Get
			If Me.Subject IsNot Nothing AndAlso _Template Is Nothing Then
				_Template = GetTemplate()
			End If
			Return _Template
		End Get
	End Property
	Public ReadOnly Property Quality As Byte
		Get
			' Quality of the finger's first detected object.
			Return Me.Finger.Objects.FirstOrDefault().Quality
		End Get
	End Property

	Public ReadOnly Property G As Byte
		Get
			' Reads G from the first finger record of the template taken at construction.
			Return Me.SubjectTemplate.Fingers.Records.FirstOrDefault().G
		End Get
	End Property


	''' <summary>
	''' Friend, so only this assembly can create instances.
	''' </summary>
	Friend Sub New(ByVal Subject As NSubject, ByVal Finger As NFinger)
		Me.Subject = Subject
		Me.Finger = Finger
		SubjectTemplate = Me.Subject.GetTemplate()
	End Sub

	Private Function GetImage() As Byte()
		Return Me.Finger.Image.Save(Neurotec.Images.NImageFormat.Jpeg).ToArray()
	End Function

	Private Function GetTemplate() As Byte()
		Return Me.SubjectTemplate.Save().ToArray()
	End Function


End Class

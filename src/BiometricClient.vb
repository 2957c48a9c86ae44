' Wraps a Neurotec fingerprint client for COM callers. The shared constructor obtains the
' finger-extraction and finger-scanner licenses once, before the class is first used. Each
' instance then builds and initializes its own NBiometricClient. StartCapture begins an
' asynchronous capture-and-template task, and OnEnrollCompleted stores the result or the error and
' raises CapturedCompleted in both cases. Generalize merges template buffers into one template.
' Error is written by both paths, so HasError reflects whichever of them finished last.
Imports Neurotec.Licensing
Imports Neurotec
Imports Neurotec.Biometrics.Client
Imports Neurotec.Biometrics
Imports System.Collections.Generic
Imports System.Linq
Imports System.Diagnostics.Tracing

<ComClass(BiometricClient.ClassId, BiometricClient.InterfaceId, BiometricClient.EventsId)>
Public Class BiometricClient
    Implements IDisposable

    Shared Sub New()
        RegisterLicensing()
    End Sub

    Private Shared Sub RegisterLicensing()
        For Each Component As String In {"Biometrics.FingerExtraction", "Devices.FingerScanners"}
            ' Components are requested one name at a time from the server at Utilities.Address and
            ' Utilities.Port.
            NLicense.ObtainComponents(Utilities.Address, Utilities.Port, Component)
        Next
    End Sub

    ''' <summary>
    ''' Client, Subject and SubjectFinger hold the last successful capture and are replaced or
    ''' cleared only by OnEnrollCompleted.
    ''' </summary>
    Private Client As NBiometricClient
    Private Subject As NSubject
    Private SubjectFinger As NFinger

    Event CapturedCompleted As EventHandler

    ' Class ID for The Biometric Client.
    Public Const ClassId As String = "127974cf-4297-4701-a635-dbf5f92701ad"
    Public Const InterfaceId As String = "722e8d52-b091-4d52-9df8-1a0e4f2818f1"
    Public Const EventsId As String = "a4117ddc-7e64-485e-a25b-237120f1da63"

    Sub New()

        '' Configure Client
        Client = New NBiometricClient With
        {
            .UseDeviceManager = True,
            .BiometricTypes = NBiometricType.Finger
        }
        ' Called after UseDeviceManager and BiometricTypes are set, so the tasks created by
        ' StartCapture use the finger device setup.
        Client.Initialize()
    End Sub

    '' Properties

    Public ReadOnly Property CapturedSubject As CapturedSubject

    Public ReadOnly Property [Error] As Exception

    Public ReadOnly Property HasError As Boolean
        Get
            ' Reads the backing field that Generalize and OnEnrollCompleted set or clear.
            Return Not _Error Is Nothing
        End Get
    End Property

    Public Property FingersQualityThreshold As Byte
        Get
            Return Client.FingersQualityThreshold
        End Get
        Set(value As Byte)
            ' Passes the value straight to the client, which owns the threshold used during
            ' capture.
            Client.FingersQualityThreshold = value
        End Set
    End Property

    '' Methods

    Public Sub StartCapture()

        '' Create Subject
        Dim Finger As New NFinger()
        Dim _Subject As New NSubject()
        _Subject.Fingers.Add(Finger)

        '' Enroll From Scanner
        Dim Task = Client.CreateTask(NBiometricOperations.Capture Or NBiometricOperations.CreateTemplate, _Subject)
        ' The NFinger travels as the async state so the callback can store the same object. The
        ' call returns at once, and OnEnrollCompleted runs when the task ends.
        Client.BeginPerformTask(Task, AddressOf OnEnrollCompleted, Finger)
    End Sub

    Public Sub CancelCapture()
        Client.Cancel()
    End Sub

    Public Function Generalize(ByRef Template1 As Byte(), ByRef Template2 As Byte(), ByRef Template3 As Byte()) As Byte()
        ' The three ByRef buffers are packed in order. Each may be a serialized template or a raw
        ' finger record, as GetTemplate allows.
        Return Generalize(New Byte()() {Template1, Template2, Template3})
    End Function

    Private Function Generalize(Templates As IEnumerable(Of Byte())) As Byte()

        '' Set initial resulta
        Dim result As Byte() = Nothing
        ' Cleared first so that Error describes only this call.
        _Error = Nothing

        '' Create list of templates
        Dim templateList As New List(Of NTemplate)

        '' Generalize Template
        Try

            For Each _template As Byte() In Templates
                templateList.Add(GetTemplate(_template))
            Next

            ' Flattens the finger records of every template. For example, three single-finger
            ' templates give three records for generalization.
            Dim records = templateList.SelectMany(Function(t) t.Fingers.Records).ToArray()

            '' Generalize a new template.
            Dim extractor = New NFExtractor()
            Dim generalizationStatus As NfeExtractionStatus = Nothing
            Dim retrainEventsCount As Integer = 0
            ' If the extractor returns Nothing, the function returns Nothing while HasError stays
            ' False.
            Dim generalized As NFRecord = extractor.Generalize(records, generalizationStatus, retrainEventsCount)
            extractor.Dispose()

            '' Make result
            If Not generalized Is Nothing Then
                ' The record is wrapped in a new NTemplate before saving, so callers get a full
                ' template format rather than a bare record.
                result = New NTemplate(generalized.Save()).Save().ToArray()
            End If

        Catch ex As Exception
            TraceManager.Current.TraceError(ex, 0)
            ' Any failure, including an unreadable buffer, is traced and stored instead of thrown,
            ' and result stays Nothing.
            _Error = ex
        End Try

        '' Make result
        Return result
    End Function

    '' Events

    Private Sub OnEnrollCompleted(r As IAsyncResult)

        '' Properties
        Dim Finger As NFinger = CType(r.AsyncState, NFinger)
        ' The finished task and its Status come only from EndPerformTask.
        Dim Task As NBiometricTask = Client.EndPerformTask(r)

        '' Check results
        If Task.Status = NBiometricStatus.Ok Then
            '' Set Model

            Subject = Task.Subjects.FirstOrDefault()
            SubjectFinger = Finger

            '' Set Error
            _Error = Nothing

            ' Built only on success. The failure branch sets it to Nothing.
            _CapturedSubject = New CapturedSubject(Subject, SubjectFinger)

            '' Fire Event
            RaiseEvent CapturedCompleted(Me, EventArgs.Empty)
        Else

            '' Reset Model 
            Subject = Nothing
            SubjectFinger = Nothing

            '' Set Error
            _Error = Task.Error

            _CapturedSubject = Nothing

            '' Fire Event
            RaiseEvent CapturedCompleted(Me, EventArgs.Empty)
        End If
        ' RaiseEvent runs handlers synchronously, so they finish before the task is disposed.
        Task.Dispose()
    End Sub

    '' Static Interface

    Friend Shared Function GetTemplate(buffer As Byte()) As NTemplate

        Try
            ' The buffer is tried first as a serialized NTemplate. A FormatException makes it be
            ' read as a bare NFRecord and wrapped.
            Return New NTemplate(buffer)
        Catch ex As FormatException
            Return New NTemplate(New NFRecord(buffer).Save())
        End Try
    End Function

    Friend Shared Function GetSubjectByTemplate(buffer As Byte()) As NSubject

        Dim _subject As New NSubject()
        _subject.SetTemplate(GetTemplate(buffer))
        Return _subject
    End Function

    Public Function GetG(ByRef Template As Byte()) As Byte
        Return GetGByTemplate(Template)
    End Function

    Public Shared Function GetGByTemplate(ByRef Template As Byte()) As Byte
        ' Only the first finger record's G is read, and any other records are ignored.
        Return GetTemplate(Template).Fingers.Records.FirstOrDefault().G
    End Function

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If Client IsNot Nothing AndAlso Not Client.IsDisposed Then
                    Try
                        Client.Dispose()
                    Catch ex As Exception
                        TraceManager.Current.TraceError(ex, 0)
                    End Try
                End If
            End If
            Client = Nothing
        End If
        ' Once set, later Dispose calls skip the client cleanup.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

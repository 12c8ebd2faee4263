' Stand-in for the IVI interop assemblies and the analyzer's IVI driver, with a simulated
' N9020A analyzer behind it. It opens no IO: only a simulated session can be initialized.

Namespace Ivi.Driver.Interop
    Public Interface IIviDriver
        ReadOnly Property Utility As IIviDriverUtility
    End Interface

    Public Interface IIviDriverUtility
        Sub Reset()
        Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String)
    End Interface
End Namespace

Namespace Ivi.SpecAn.Interop
    Public Interface IIviSpecAn
    End Interface
End Namespace

Namespace Agilent.AgilentSAn.Interop
    Public Class AgilentSAn
        Implements IIviDriver, Ivi.SpecAn.Interop.IIviSpecAn, IIviDriverUtility

        Private ReadOnly SA As New AgilentSAnSA.Interop.AgilentSAnSA
        Public ReadOnly Property Identity As New AgilentSAnIdentity
        Public ReadOnly Property System As New AgilentSAnSystem
        Public ReadOnly Property Personality As New AgilentSAnPersonality With {.SA = SA}
        Public ReadOnly Property Utility As IIviDriverUtility = Me Implements IIviDriver.Utility
        Public Property Initialized As Boolean

        Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
            If Not Regex.IsMatch(OptionString, "(^|,)\s*Simulate\s*=\s*true\s*(,|$)", RegexOptions.IgnoreCase) Then
                Throw New InvalidOperationException("No instrument at " & ResourceName & ": the stand-in only simulates (Simulate=true).")
            End If
            ' The model is given in DriverSetup, as "DriverSetup=Model=N9020A".
            Dim Model = Regex.Match(OptionString, "\bModel\s*=\s*([^,;]*)").Groups(1).Value.Trim()
            If IdQuery AndAlso Model <> "N9020A" Then
                Throw New InvalidOperationException("Instrument ID not recognized: " & Model & "; the stand-in simulates the N9020A.")
            End If
            Identity.InstrumentModel = Model
            If Reset Then Utility.Reset()
            Initialized = True
        End Sub

        Public Sub Close()
            Initialized = False
        End Sub

        Private Sub UtilityReset() Implements IIviDriverUtility.Reset
            SA.Reset()
        End Sub

        ' Returns the oldest error and removes it; 0, "No error" when the queue is empty.
        Private Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String) Implements IIviDriverUtility.ErrorQuery
            Dim Entry = If(SA.Errors.Count > 0, SA.Errors.Dequeue(), (0, "No error"))
            ErrorCode = Entry.Item1
            ErrorMessage = Entry.Item2
        End Sub
    End Class

    Public Class AgilentSAnIdentity
        Public ReadOnly Identifier As String = "Driver stand-in"
        Public ReadOnly Revision As String = "1.0 (stand-in)"
        Public ReadOnly Description As String = "Stand-in IVI driver, simulated analyzer"
        Public InstrumentModel As String
        Public ReadOnly InstrumentFirmwareRevision As String = "A.00.00 (simulated)"
    End Class

    Public Class AgilentSAnSystem
        Public ReadOnly SerialNumber As String = "SIM0000001"

        ' Nothing is swept, so every operation is already complete.
        Public Sub WaitForOperationComplete(MaxTimeMilliseconds As Integer)
        End Sub
    End Class

    Public Class AgilentSAnPersonality
        Friend SA As Object

        Public Function [Select](Name As String) As Object
            If Name <> "SA" Then Throw New ArgumentException("Unknown personality: " & Name)
            Return SA
        End Function
    End Class
End Namespace

Namespace Agilent.AgilentSAnSA.Interop
    Public Enum AgilentSAnSAInputPortEnum
        RF
    End Enum

    Public Enum AgilentSAnSAMarkerSearchEnum
        Peak
    End Enum

    Public Enum AgilentSAnSAMarkerValueEnum
        Center
    End Enum

    Public Enum AgilentSAnSAMarkerTypeEnum
        Normal
    End Enum

    ' The SA personality. Its settings are held as given; nothing is swept and no trace is
    ' simulated. It keeps the simulated instrument's error queue.
    Public Class AgilentSAnSA
        Friend ReadOnly Errors As New Queue(Of (Integer, String))
        Public Input As SAInput
        Public Level As SALevel
        Public Frequency As SAFrequency
        Public Traces As New SATraces
        Public Marker As SAMarker
        Public SweepCoupling As SASweepCoupling

        Public Sub New()
            Reset()
        End Sub

        ' Puts every setting back to its default.
        Friend Sub Reset()
            Input = New SAInput
            Level = New SALevel
            Frequency = New SAFrequency With {.Errors = Errors}
            Marker = New SAMarker
            SweepCoupling = New SASweepCoupling
        End Sub
    End Class

    Public Class SAInput
        Public Port As AgilentSAnSAInputPortEnum
    End Class

    Public Class SALevel
        Public Reference As Double
    End Class

    Public Class SAFrequency
        Friend Errors As Queue(Of (Integer, String))
        Private SpanValue As Double
        Public Center As Double

        ' A negative span is not taken: it goes on the error queue instead.
        Public Property Span As Double
            Get
                Return SpanValue
            End Get
            Set(value As Double)
                If value < 0 Then Errors.Enqueue((-222, "Data out of range")) Else SpanValue = value
            End Set
        End Property
    End Class

    Public Class SATraces
        ''' <summary>
        ''' The body is empty here, so nothing is acquired; in an IVI spectrum analyzer driver,
        ''' Initiate starts an acquisition.
        ''' </summary>
        Public Sub Initiate()
        End Sub
    End Class

    Public Class SAMarker
        Public ActiveMarker As Integer
        Public FrequencyCounter As New SAMarkerFrequencyCounter
        Public Type As AgilentSAnSAMarkerTypeEnum

        ''' <summary>
        ''' The body is empty here, so the marker stays where it was; in an IVI spectrum analyzer
        ''' driver, a peak search moves the active marker to the highest point of the trace.
        ''' </summary>
        Public Sub Search(SearchType As AgilentSAnSAMarkerSearchEnum)
        End Sub

        ''' <summary>
        ''' The body is empty here, so Frequency.Center keeps its value; in an IVI spectrum analyzer
        ''' driver, this sets the chosen instrument setting, such as the center frequency, from the
        ''' active marker.
        ''' </summary>
        Public Sub SetValueFromMarker(Value As AgilentSAnSAMarkerValueEnum)
        End Sub
    End Class

    Public Class SAMarkerFrequencyCounter
        Public Enabled As Boolean
    End Class

    Public Class SASweepCoupling
        Public ResolutionBandwidthAuto As Boolean
    End Class
End Namespace

' Stand-in for the U2701A's IVI-COM driver and the instrument, which these machines lack.
' U2701A_SIGNAL="<hertz> <volts peak>" is the sine wave on Channel1.
Namespace Ivi.Driver.Interop

    Public Interface IIviDriver
        ReadOnly Property Identity As IviDriverIdentity
        ReadOnly Property Utility As IviDriverUtility
        ReadOnly Property Initialized As Boolean
        Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
        Sub Close()
    End Interface

    Public Class IviDriverIdentity
        Public ReadOnly Identifier As String = "AgilentU2701A", Revision As String = "1.0",
            Description As String = "U2701A IVI-COM driver stand-in"
        Public InstrumentModel, InstrumentFirmwareRevision As String
    End Class

    Public Class IviDriverUtility
        Friend ReadOnly Errors As New Queue(Of (Integer, String))

        Public Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String)
            Dim entry As (Integer, String)
            If Not Errors.TryDequeue(entry) Then entry = (0, "No error")
            ErrorCode = entry.Item1
            ErrorMessage = entry.Item2
        End Sub
    End Class

End Namespace

Namespace Agilent.AgilentU2701A.Interop

    Public Enum AgilentU2701AMeasurementEnum
        AgilentU2701AMeasurementFrequency
    End Enum

    Public Interface AgilentU2701A
        Inherits IIviDriver
        ReadOnly Property System As AgilentU2701ASystem
        ReadOnly Property Channels As Dictionary(Of String, AgilentU2701AChannel)
        ReadOnly Property Acquisition As AgilentU2701AAcquisition
        ReadOnly Property Measurements As Dictionary(Of String, AgilentU2701AMeasurement)
    End Interface

    Public Class AgilentU2701ASystem
        Public SerialNumber As String
    End Class

    Public Class AgilentU2701AChannel
        Public Enabled As Boolean
        Public Offset, Range As Double
    End Class

    Public Class AgilentU2701AAcquisition
        Public TimePerRecord, StartTime As Double
    End Class

    Public Class AgilentU2701AClass
        Implements AgilentU2701A

        Public ReadOnly Property Identity As New IviDriverIdentity Implements IIviDriver.Identity
        Public ReadOnly Property Utility As New IviDriverUtility Implements IIviDriver.Utility
        Public Property Initialized As Boolean Implements IIviDriver.Initialized
        Public ReadOnly Property System As New AgilentU2701ASystem Implements AgilentU2701A.System
        Public ReadOnly Property Channels As New Dictionary(Of String, AgilentU2701AChannel) Implements AgilentU2701A.Channels
        Public ReadOnly Property Acquisition As New AgilentU2701AAcquisition Implements AgilentU2701A.Acquisition
        Public ReadOnly Property Measurements As New Dictionary(Of String, AgilentU2701AMeasurement) Implements AgilentU2701A.Measurements
        Friend Hertz, Volts As Double

        ''' <summary>
        ''' IdQuery, Reset and OptionString are ignored in this stub, whereas an IVI driver uses
        ''' them to check the instrument's identity, reset it and apply driver options.
        ''' </summary>
        Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String) Implements IIviDriver.Initialize
            Dim signal = Environment.GetEnvironmentVariable("U2701A_SIGNAL")
            If signal Is Nothing Then Throw New Exception("No instrument answers at " & ResourceName)
            Dim parts = signal.Split(" "c)
            Hertz = Val(parts(0))
            Volts = Val(parts(1))
            Identity.InstrumentModel = "U2701A"
            Identity.InstrumentFirmwareRevision = "1.0"
            System.SerialNumber = ResourceName.Split("::")(3)
            Channels("Channel1") = New AgilentU2701AChannel
            Measurements("Channel1") = New AgilentU2701AMeasurement With {.Driver = Me}
            Initialized = True
        End Sub

        Public Sub Close() Implements IIviDriver.Close
            Initialized = False
        End Sub
    End Class

    Public Class AgilentU2701AMeasurement
        Const Rate = 100000.0
        Friend Driver As AgilentU2701AClass

        ' Triggered on the rising zero crossing; clipped to Offset ± Range/2.
        Public Sub ReadWaveform(MaxTimeMilliseconds As Integer, ByRef Waveform As Double(), ByRef StartTime As Double, ByRef TimePerRecord As Double)
            ' MaxTimeMilliseconds is ignored in this stub, unlike an IVI driver, where it bounds
            ' how long the read waits.
            StartTime = Driver.Acquisition.StartTime
            TimePerRecord = Driver.Acquisition.TimePerRecord
            ReDim Waveform(CInt(TimePerRecord * Rate) - 1)
            Dim channel = Driver.Channels("Channel1")
            Dim low = channel.Offset - channel.Range / 2, high = channel.Offset + channel.Range / 2, clipped = False
            For k = 0 To Waveform.Length - 1
                Dim volts = Driver.Volts * Math.Sin(2 * Math.PI * Driver.Hertz * (StartTime + k / Rate))
                Waveform(k) = Math.Clamp(volts, low, high)
                clipped = clipped Or Waveform(k) <> volts
            Next
            If clipped Then Driver.Utility.Errors.Enqueue((-222, "Channel1 over range"))
        End Sub

        ''' <summary>
        ''' MeasFunction is ignored here, so frequency is returned whatever is asked for, unlike an
        ''' IVI driver, which computes the requested measurement.
        ''' </summary>
        Public Sub ReadWaveformMeasurement(MeasFunction As AgilentU2701AMeasurementEnum, MaxTimeMilliseconds As Integer, ByRef MeasurementValue As Double)
            Dim waveform As Double() = Nothing, startTime, timePerRecord As Double
            ReadWaveform(MaxTimeMilliseconds, waveform, startTime, timePerRecord)
            Dim edges As New List(Of Integer)
            For k = 1 To waveform.Length - 1
                If waveform(k - 1) < 0 AndAlso waveform(k) >= 0 Then edges.Add(k)
            Next
            If edges.Count < 2 Then Throw New Exception("Frequency could not be measured: fewer than two rising edges")
            MeasurementValue = (edges.Count - 1) * Rate / (edges.Last() - edges.First())
        End Sub
    End Class

End Namespace

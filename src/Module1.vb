Imports System
Imports Agilent.AgilentU2701A.Interop
Imports Ivi.Driver.Interop


Module Module1

    Sub Main()
        ' Create driver instance
        Dim driver As AgilentU2701A = New AgilentU2701AClass()
        Dim acqStartTime, timePerRecord, freq As Double
        Dim i As Int16
        Try

            '**************************************************************
            ' Use IIviDriver Interface
            '**************************************************************

            ' Use IIviDriver methods and properties
            ' Note: In Developer Studio IntelliSense
            ' you will see members from both IAgilentU2701A
            ' and IIviDriver interfaces.

            ' get the identity values
            Console.WriteLine(("Identifier       : " + driver.Identity.Identifier))
            Console.WriteLine(("Revision         : " + driver.Identity.Revision))
            Console.WriteLine(("Description      : " + driver.Identity.Description))

            ' Initialize driver
            driver.Initialize("USB0::2391::10520::MY00000B12::0::INSTR", True, True, "Simulate=false")


            ' These values come from the instrument, so they are read only after Initialize
            ' opens the session.
            Console.WriteLine(("InstrumentModel  : " + driver.Identity.InstrumentModel))
            Console.WriteLine(("FirmwareRevision : " + driver.Identity.InstrumentFirmwareRevision))

            Console.WriteLine(("Serial#          : " + driver.System.SerialNumber))

            '**************************************************************
            ' Use IAgilentU2701A Interface
            '**************************************************************

            ' Access the driver methods that dont fit into the Ivi Instr class.

            ' For this example we will use a high level measurement
            driver.Channels.Item("Channel1").Enabled = True
            driver.Channels.Item("Channel1").Offset = 0
            ' Range is the full vertical span in volts, so with offset 0 the channel covers -4
            ' V to +4 V.
            driver.Channels.Item("Channel1").Range = 8
            ' A 0.01 s record is 10 ms long. With StartTime 0, it begins at the trigger.
            driver.Acquisition.TimePerRecord = 0.01
            driver.Acquisition.StartTime = 0
            With driver.Measurements.Item("Channel1")
                Dim ch1WfmArray() As Double
                .ReadWaveform(1000, ch1WfmArray, acqStartTime, timePerRecord)
                .ReadWaveformMeasurement(AgilentU2701AMeasurementEnum.AgilentU2701AMeasurementFrequency, 1000, freq)
                Console.WriteLine("Frequency -> " & freq.ToString())
                Console.WriteLine("Waveform Points:")
                ' This assumes at least 50 points came back. A shorter array throws here, and
                ' the Catch below reports it.
                For i = 0 To 49
                    Console.WriteLine(ch1WfmArray(i))
                Next

            End With
            'read instrument's next error (if any)
            ReadInstrumentError(driver)

        Catch ex As Exception

            ' Display exception error.
            Console.WriteLine()
            Console.WriteLine(("Exception Error:"))
            Console.WriteLine(("  " + ex.Message))

        End Try

        ' This runs after both success and failure, but only closes a session that Initialize
        ' opened.
        If driver.Initialized Then

            ' close the driver
            Console.WriteLine()
            Console.WriteLine(("Closing initialized driver..."))
            driver.Close()

        End If

        Console.WriteLine()
        Console.Write(("Done - Press Enter to Exit "))
        Console.ReadLine()

    End Sub

    ''' <summary>
    ''' Query instrument error
    ''' </summary>
    ''' <param name="agDrvr"></param>
    Public Sub ReadInstrumentError(ByVal agDrvr As IIviDriver)
        ' Any nonzero start value makes the loop below run at least once. ErrorQuery then
        ' overwrites it.
        Dim errNum As Object = 999
        Dim errMsg As Object = Nothing

        Console.WriteLine()


        ' Repeats until the instrument reports error 0, which empties its error queue. If
        ' ErrorQuery throws, the loop ends and the exception goes to the Catch in Main.
        Do While errNum <> 0
            agDrvr.Utility.ErrorQuery(errNum, errMsg)

            Console.WriteLine("ErrorQuery       : {0}, {1}", errNum, errMsg)
        Loop

    End Sub

End Module

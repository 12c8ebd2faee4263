' Runs one spectrum-analyzer measurement through an IVI-COM driver and reports the results on the
' console. Main prints the driver's identity, opens a simulated session and selects the SA
' personality. It then configures and sweeps the instrument, places a peak marker and finally
' drains the instrument's error queue. Every measurement setting goes through the personality
' object returned after Initialize, so that call must succeed first. An exception skips the
' remaining steps, but the driver is still closed if it was initialized.
Option Explicit On

Imports System
Imports Ivi.Driver.Interop
Imports Ivi.Visa.Interop
Imports Ivi.SpecAn.Interop
Imports Agilent.AgilentSAn.Interop
Imports Agilent.AgilentSAnPNoise.Interop
Imports Agilent.AgilentSAnSA.Interop

Module Module1
    <STAThread()> _
    Public Sub Main()

        ' Declare variables
        Dim AgSAn As AgilentSAn = New AgilentSAn
        ' This instance is replaced by the cast result of Personality.Select before any setting is
        ' applied.
        Dim spec As AgilentSAnSA = New AgilentSAnSA
        Dim AgSAnDrvr As IIviSpecAn = AgSAn

        Try
            ' Connect and initialize driver
            ' Initialize the AgilentSAn object and open the IO session.  
            'Note: The ID query is performed during initialization and 
            '      an error is returned if the instrument ID is not 
            '      recognized by the instrument driver IVI-COM.
            Console.Write("Identifier:  " & AgSAn.Identity.Identifier)
            Console.WriteLine("  Revision: " & AgSAn.Identity.Revision)
            Console.WriteLine("Description: " & AgSAn.Identity.Description)

            ' Both flags are True, so the ID query and reset happen here, while the option string
            ' turns on simulation and fixes the model.
            AgSAn.Initialize("GPIB0::18::INSTR", True, True, "QueryInstrStatus=true, Simulate=true, DriverSetup=Model=N9020A")

            ' These values are read only after Initialize, once a session exists.
            Console.Write("InstrumentModel: " & AgSAn.Identity.InstrumentModel)
            Console.Write("  FirmwareRevision: " & AgSAn.Identity.InstrumentFirmwareRevision)
            Console.WriteLine("  Serial#: " & AgSAn.System.SerialNumber)

            'Get the object reference of "SA"
            spec = CType(AgSAn.Personality.Select("SA"), AgilentSAnSA)

            Console.WriteLine("This example shows : Making a Basic Measurement")
            Console.WriteLine("SPAN= 50 MHz")
            Console.WriteLine("Route internal 50MHz signal to the analyzer input")
            Console.WriteLine("Y Scale= 10 dBm, Center Freq= 40 MHz, SPAN= 50 MHz")
            ' Resetting first keeps earlier instrument state out of this measurement.
            AgSAn.Utility.Reset()

            spec.Input.Port = CType(5, AgilentSAnSAInputPortEnum)
            spec.Level.Reference = 10
            ' A 40 MHz center with a 50 MHz span sweeps 15 MHz to 65 MHz.
            spec.Frequency.Center = 40000000
            spec.Frequency.Span = 50000000
            spec.Traces.Initiate()

            ' Waiting here means the marker search runs on a finished sweep.
            AgSAn.System.WaitForOperationComplete(1000)

            Console.WriteLine("Peak Searching")
            ' Marker 1 is made active so the following Search and SetValueFromMarker calls act on
            ' it.
            spec.Marker.ActiveMarker = 1
            spec.Marker.Search(CType(1, AgilentSAnSAMarkerSearchEnum))
            spec.Marker.SetValueFromMarker(CType(3, AgilentSAnSAMarkerValueEnum))

            Console.WriteLine("-to increase the accuracy of the frequency reading in the marker annotation")
            spec.Marker.FrequencyCounter.Enabled = True
            spec.Marker.SetValueFromMarker(CType(0, AgilentSAnSAMarkerValueEnum))

            Console.WriteLine("Adjusting valid Marker Count Range")
            spec.SweepCoupling.ResolutionBandwidthAuto = True

            spec.Marker.Type = CType(4, AgilentSAnSAMarkerTypeEnum)

            ' Checked last, so errors from every preceding call are reported.
            ReadInstruemtError(AgSAn)

        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine("Exception Error:")
            Console.WriteLine("  " & ex.Message)

        End Try

        ' Close the driver when done.  
        If (AgSAn.Initialized) Then
            Console.WriteLine()
            Console.WriteLine("Closing initialized driver...")

            AgSAn.Close()
        End If

        Console.WriteLine()
        Console.Write("Done - Press Enter to Exit ")
        Console.ReadLine()
    End Sub

    Public Sub ReadInstruemtError(ByVal agDrvr As IIviDriver)
        ' The non-zero seed makes the loop body run at least once; Object lets ErrorQuery fill
        ' both values by reference.
        Dim vErrorNumber As Object = 999
        Dim vErrorMessage As Object = Nothing

        Console.WriteLine()
        ' The loop stops only when the queue returns error number 0, and that final 0 entry is
        ' printed too.
        Do Until vErrorNumber = 0
            ' Read the oldest item in the instrument error queue by using the generic ErrorQuery method 
            ' of the Utility extension
            agDrvr.Utility.ErrorQuery(vErrorNumber, vErrorMessage)
            Console.WriteLine("ErrorQuery: {0}, {1}", vErrorNumber, vErrorMessage)
        Loop
    End Sub
End Module

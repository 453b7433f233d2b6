Imports System.IO
Imports System.Windows.Threading
Imports SensorsLibrary

Namespace App
''' <summary>
''' The program's start: App.exe takes the data folder (absolute, ending with a separator) that
''' holds axsensors.xml (and axcameras.xml), sets the sensors and the video manager going and runs
''' the WinForms loop.
''' </summary>
Module Start

    <STAThread>
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: App.exe <data folder, absolute, ending with a separator>")
            Return
        End If
        Dim folder As String = args(0)

        ' The sensors and their simulation windows belong to this (the UI) thread.
        Dim ui As Dispatcher = Dispatcher.CurrentDispatcher
        Dim sensorsfile As New XmlFile_Sensors(ui, folder)
        sensorsfile.LoadXmlDocument()
        SM_SensorsFile = sensorsfile
        SM_RawData = folder & "RawData" & Path.DirectorySeparatorChar

        Dim sensors As List(Of ISensor) = sensorsfile.GetAllSensors()
        Dim hubs As List(Of SensorHub) = sensorsfile.GetAllSensorHubs().Select(Function(p) New SensorHub(p)).ToList()
        ConnectSensors(sensors, hubs)

        ' Every sensor is read once a second on the UI thread; a slow round skips the next tick.
        ' Every tenth tick, a worker thread beside the reading opens the hubs that are closed and
        ' finds a hub for the sensors that have none.
        Dim busy As Boolean = False, ticks As Integer = 0, retry As Task = Task.CompletedTask
        Dim poll As New Timer With {.Interval = 1000}
        AddHandler poll.Tick, Async Sub()
                                  ticks += 1
                                  If ticks Mod 10 = 0 AndAlso retry.IsCompleted Then retry = Task.Run(Sub() ConnectSensors(sensors, hubs))
                                  If busy Then Return
                                  busy = True
                                  Try
                                      For Each s In sensors
                                          Await s.ReadDataAsync()
                                      Next
                                  Finally
                                      busy = False
                                  End Try
                              End Sub
        poll.Start()

        ' The video manager beside the sensors: camera list, board scan and its own polling.
        VideoLibrary.VideoModule.StartAsync(folder)

        Application.Run()
    End Sub

End Module
End Namespace

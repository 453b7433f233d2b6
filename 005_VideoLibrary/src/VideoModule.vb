Imports System.Collections.ObjectModel
Imports System.Security.Principal
Imports System.Windows.Interop
Imports RenvoLor

''' <summary>
''' The video manager: keeps the camera list file (axcameras.xml in the data folder), finds the
''' SD (Sensoray 2253) and HD (Sensoray 2263) boards, creates and initialises a Camera for each,
''' polls them about once a second on the UI thread, opens them again after a loss, saves, forgets
''' and closes them.
''' </summary>
Public Module VideoModule

    ''' <summary>
    ''' The cameras found and opened, in the order they were found.
    ''' </summary>
    Public ReadOnly VM_Cameras As New ObservableCollection(Of Camera)
    ''' <summary>
    ''' Renderer and decoder for every camera and the Player; stored in the file's System entry.
    ''' </summary>
    Public VM_Renderer As VideoRenderer = VideoRenderer.EVR
    Public VM_Decoder As VideoDecoder = VideoDecoder.Default
    ''' <summary>
    ''' True once the System entry was read; until then the first camera entry loaded sets both.
    ''' </summary>
    Friend vm_systemnodeloaded As Boolean
    ''' <summary>
    ''' Date and time of the overlays, in invariant-culture format strings.
    ''' </summary>
    Public VM_DateFormat As String = "yyyy-MM-dd"
    Public VM_TimeFormat As String = "HH:mm:ss"
    ''' <summary>
    ''' Whether the program runs as administrator; picks where ffmpeg is looked for.
    ''' </summary>
    Public VM_IsAdmin As Boolean

    Private camerafile As XmlFile_Cameras
    Private devicewindow As Object
    Private WithEvents polltimer As Windows.Forms.Timer
    Private polling As Boolean

    ''' <summary>
    ''' Loads the camera list file from folder (absolute, ending with a separator), opens every
    ''' board found and starts the polling. Call it on the UI thread.
    ''' </summary>
    Public Async Function StartAsync(folder As String) As Task
        Try
            VM_IsAdmin = New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            VM_IsAdmin = False
        End Try

        camerafile = New XmlFile_Cameras(folder)
        camerafile.LoadXmlDocument()
        Dim system As Xml.XmlNode = camerafile.GetSystemNode()
        If system IsNot Nothing Then
            Dim renderer As VideoRenderer, decoder As VideoDecoder
            If [Enum].TryParse(LoadElement_String(system, "VM_Renderer"), renderer) Then VM_Renderer = renderer
            If [Enum].TryParse(LoadElement_String(system, "VM_Decoder"), decoder) Then VM_Decoder = decoder
            vm_systemnodeloaded = True
        End If

        polltimer = New Windows.Forms.Timer With {.Interval = 1000}
        polling = True
        polltimer.Start()
        Try
            Await RescanAsync()
        Finally
            polling = False
        End Try
    End Function

    ''' <summary>
    ''' The boards the driver lists now: prefix "SD" or "HD", position in that board type's list
    ''' (the device index) and device path (the camera's serial number in the file).
    ''' </summary>
    Friend Function ListDevices() As List(Of (Prefix As String, Index As Integer, Serial As String))
        Dim found As New List(Of (Prefix As String, Index As Integer, Serial As String))
        Dim sd As List(Of String) = SensorayDet.GetDevices(SensorayDet.BoardType.S2253)
        For i As Integer = 0 To sd.Count - 1
            found.Add(("SD", i, sd(i)))
        Next
        Dim hd As List(Of String) = SensorayDet.GetDevices(SensorayDet.BoardType.S2263)
        For i As Integer = 0 To hd.Count - 1
            found.Add(("HD", i, hd(i)))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Opens the boards not open yet; a known camera gets its (maybe new) device index and is
    ''' initialised again unless it is Active.
    ''' </summary>
    Public Async Function RescanAsync() As Task
        For Each device In ListDevices()
            Dim cam As Camera = VM_Cameras.FirstOrDefault(Function(c) c.SerialNumber = device.Serial)
            If cam Is Nothing Then
                Await OpenCameraAsync(device.Prefix, device.Index, device.Serial)
            Else
                Await cam.SetVHCindexAsync(device.Index)
                If cam.Status <> CameraStatus.Active Then Await cam.InitalizeAsync(False)
            End If
        Next
    End Function

    ''' <summary>
    ''' A camera that can't be opened is dropped from the list (and tried again at the next rescan).
    ''' </summary>
    Private Async Function OpenCameraAsync(prefix As String, index As Integer, serial As String) As Task
        Dim cam As New Camera()
        VM_Cameras.Add(cam)
        Try
            Await cam.CreateDeviceAsync(DeviceWindowHandle(), index, prefix, serial)
            Dim node As Xml.XmlNode = camerafile.GetCamNode(serial)
            Await cam.InitalizeAsync(node Is Nothing, node)
            camerafile.AddCamera(cam, False)
        Catch ex As Exception
            VM_Cameras.Remove(cam)
            Console.WriteLine($"VideoModule: {prefix}{index + 1} ({serial}) could not be opened: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' The device classes hook this window's messages, and the boards post their removal message
    ''' to it: one hidden WPF message-only window, made when the first board is opened.
    ''' </summary>
    Private Function DeviceWindowHandle() As IntPtr
        If devicewindow Is Nothing Then devicewindow = New HwndSource(0, 0, 0, 0, 0, NameOf(VideoModule), New IntPtr(-3))
        Return CType(devicewindow, HwndSource).Handle
    End Function

    ''' <summary>
    ''' Every second: loss check, status and input info, the overlay text (its date) and the audio
    ''' level of each Active camera; a rescan while any camera is not Active.
    ''' </summary>
    Private Async Sub polltimer_Tick(sender As Object, e As EventArgs) Handles polltimer.Tick
        If polling Then Exit Sub
        polling = True
        Try
            For Each cam As Camera In VM_Cameras.ToList()
                Await cam.CheckDeviceLostAsync()
                If cam.Status = CameraStatus.Active Then
                    Await cam.UpdateVideoInfoAsync()
                    Await cam.ApplyTextOverlayAsync()
                    cam.UpdateAudioVisualData()
                End If
            Next
            Await RescanAsync()
        Catch ex As Exception
            Console.WriteLine($"VideoModule: {ex.Message}")
        Finally
            polling = False
        End Try
    End Sub

    ''' <summary>
    ''' Stores the camera's entry (replacing the old one) and the renderer and decoder.
    ''' </summary>
    Public Sub SaveCamera(cam As Camera)
        camerafile.UpdateSystemNode()
        camerafile.AddCamera(cam, True)
    End Sub

    ''' <summary>
    ''' Removes the camera's entry from the file; it gets default settings when opened next.
    ''' </summary>
    Public Function ForgetCamera(cam As Camera) As Boolean
        Return camerafile.DeleteCamera(cam)
    End Function

    ''' <summary>
    ''' Stops the polling and closes every camera.
    ''' </summary>
    Public Async Function CloseAsync() As Task
        polltimer?.Stop()
        For Each cam As Camera In VM_Cameras.ToList()
            Await cam.CloseAsync()
        Next
        VM_Cameras.Clear()
    End Function

End Module

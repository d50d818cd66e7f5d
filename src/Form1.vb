' ===============================================================================
'  File:    Form1.vb
'  Purposes:
'
'  - to create a "Windows-based" GUI for the LPC2141 DMX512 demoboard 
'  - visual dimmer control 1-512,0-255 DMX512 levels
'  - writes data to the HID
' ===============================================================================

Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Create a new instance of a device management object.
    ' DeviceManagement handles details of registering
    ' for and receiving device notfications.

    Private DeviceNotificationHandle As IntPtr
    Private ExclusiveAccess As Boolean
    ''' <summary>
    ''' Handle from the attribute probe in FindTheHid. A value of 0 means it was never set or was
    ''' released by a new search, and Form1_Close skips closing it.
    ''' </summary>
    Private HIDHandle As Integer
    Private HIDUsage As String
    Private MyDeviceDetected As Boolean
    Private MyDevicePathName As String
    Private MyHID As New Hid
    Private ReadHandle As Integer
    Private WriteHandle As Integer
    Private MyDeviceManagement As New DeviceManagement

    ''' <summary>
    ''' Set in Form1_Load. FindTheHid uses its window handle to register for device notifications.
    ''' </summary>
    Friend frmMy As Form1


    '----------------------------------------------------------------
    ' Send a report to the device through interrupt pipe OUT
    '----------------------------------------------------------------
    Private Sub WriteToDevice()
        Dim ByteValues() As Byte
        Dim Success As Boolean
        Try
            ' ******************************************************************
            ' The Output report buffer always contains 1 byte for the Report ID
            ' regardless of whether Report IDs are used. The OutputReportByteLength
            ' value sizes the buffer to the number of values needed to transmit
            ' a report to the device.
            ' ******************************************************************

            If (MyHID.Capabilities.OutputReportByteLength > 0) Then

                ' Bytes 0-3 are written below, so the device must report an output length of at
                ' least 4. A shorter length raises an index error, which ends up in
                ' HandleException.
                ReDim ByteValues(0 To MyHID.Capabilities.OutputReportByteLength - 1)

                '    Set the first byte to 0 to indicate that Report IDs are not used.
                '   Alternatively, if the HID uses Report IDs, set the first byte to
                '   the report ID, which is something from 1-255.

                ByteValues(0) = 0


                '***************************************************************************
                ' Byte(1) to Byte(3) in ByteValues array holds the data to be sent to the device
                '***************************************************************************

                ByteValues(1) = CByte(LampNr.Value \ 100)
                ' Lamp numbers 1-512 are split into decimal hundreds and remainder, so byte 1
                ' ranges 0-5 and byte 2 ranges 0-99. Example: lamp 437 sends 4 and 37.
                ByteValues(2) = CByte(LampNr.Value Mod 100)
                ' With Maximum 264 and the default LargeChange of 10, the highest value a user can
                ' reach is 264 - 10 + 1 = 255, which fits CByte. Changing LargeChange or Maximum
                ' moves that top value, and anything above 255 makes CByte throw.
                ByteValues(3) = CByte(Lamp_Bar.Value)


                Dim Report As Hid.OutputReportViaControlTransfer = New Hid.OutputReportViaControlTransfer

                ' This goes through WriteHandle, which is opened only in FindTheHid after
                ' notification registration and the read handle both succeed.
                Success = Report.Write(ByteValues, WriteHandle)

                ' A report that the board didn't take is handled as an error.
                If Success = False Then
                    Throw New IO.IOException("The DMX512 demoboard did not take the report.")
                End If

            End If
        Catch ex As Exception
            ' HandleException clears MyDeviceDetected, so the timer starts searching for the board
            ' again.
            HandleException(Me.Name, ex)
        End Try
    End Sub


    '********************************************************************************
    ' The Windows Forms Timer object allows looking for the device
    ' automatically at set intervals.
    '********************************************************************************

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Every 200 ms, but it searches only while no board is known. A removal message or an
        ' exception clears the flag, and the next tick searches again.
        Try
            '************************************
            ' Application-defined subroutine
            '************************************
            If MyDeviceDetected = False Then

                MyDeviceDetected = FindTheHid()

            End If
        Catch ex As Exception
            HandleException(Me.Name, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when a HID with the board's vendor and product codes is found. The probe
    ''' handle for that device is left open in HIDHandle.
    ''' </summary>
    Private Function FindTheHid() As Boolean

        '   Uses a series of API calls to find a HID with a specified VendorID
        '   and ProductID.

        Dim Devices() As String = New String(127) {}
        Dim AttributesFound As Boolean
        Dim security_attributes As FileIOApiDeclarations.SECURITY_ATTRIBUTES
        Dim HidGuid As Guid
        Dim index As Integer
        Dim MyProductID As Short
        Dim MyVendorID As Short
        Dim Result As Boolean

        ' ************************************************
        ' Device codes:
        ' VendorID = 04CC
        ' ProductID = 0801
        ' ************************************************
        Try
            HidGuid = Guid.Empty
            Result = False
            MyDeviceDetected = False

            ' The board was found before: release the handles and the notification registration of
            ' that find before the search opens new ones.
            If MyDevicePathName <> "" Then
                FileIOApiDeclarations.CloseHandle(HIDHandle)
                FileIOApiDeclarations.CloseHandle(ReadHandle)
                FileIOApiDeclarations.CloseHandle(WriteHandle)
                MyDeviceManagement.StopReceivingDeviceNotifications(DeviceNotificationHandle)
                HIDHandle = 0
                ReadHandle = 0
                WriteHandle = 0
                DeviceNotificationHandle = IntPtr.Zero
                MyDevicePathName = Nothing
            End If

            security_attributes.lpSecurityDescriptor = 0
            security_attributes.bInheritHandle = -1 'TRUE
            security_attributes.nLength = Len(security_attributes)

            ' Val parses the "&h" prefix as hex, giving 1228 and 2049. Both fit in a Short, which
            ' matches the type of the attribute fields they are compared with.
            MyVendorID = CShort(Val("&h04CC"))
            MyProductID = CShort(Val("&h0801"))

            HidApiDeclarations.HidD_GetHidGuid(HidGuid)

            Result = MyDeviceManagement.FindDeviceFromGuid(HidGuid, Devices)

            If Result = True Then
                ' *****************************************************************************
                ' If FindDeviceFromGuid returned True (found at least one)
                ' the Devices array will index all the HID devices.
                ' This might be multiple HID devices.
                ' We have to iterate through each device,
                ' setting the device handle, HIDHandle, to each device,
                ' then calling HidD_GetAttributes, which will return the VendorID and ProductID
                ' of that device.
                '******************************************************************************
                index = 0
                ' Stops at the first match or after all 128 slots in Devices. On a match, the loop
                ' exits with HIDHandle still open.
                Do
                    ' Access 0 opens the device for querying only, so attributes can be read even
                    ' from HIDs that others hold open.
                    HIDHandle = FileIOApiDeclarations.CreateFile(Devices(index), 0, _
                        FileIOApiDeclarations.FILE_SHARE_READ Or _
                        FileIOApiDeclarations.FILE_SHARE_WRITE, _
                        security_attributes, _
                        FileIOApiDeclarations.OPEN_EXISTING, _
                        0, 0)

                    '*********************************************************************
                    '  If HIDHandle = -1, the device could not be opened.
                    '*********************************************************************
                    If HIDHandle <> -1 Then
                        ' HidD_GetAttributes requires the Size field to hold the structure size
                        ' before the call.
                        MyHID.DeviceAttributes.Size = Runtime.InteropServices.Marshal. _
                            SizeOf(MyHID.DeviceAttributes)
                        ' ************************************************************************
                        '  GetAttributes stores databuffer information in the HIDD_ATTRIBUTES structure,
                        '  and returns status information (True or False) in the function result.
                        ' ************************************************************************
                        AttributesFound = HidApiDeclarations.HidD_GetAttributes(HIDHandle, MyHID.DeviceAttributes)

                        '************************************************************************
                        'status information will be stored in the DeviceAttributes structure
                        'DeviceAttributes.VendorID is a member of the DeviceAttributes structure
                        'now we can check the HID.VendorID and HID.ProductID against the device id
                        '************************************************************************
                        If (AttributesFound = True) Then
                            '************************************************************************
                            'do the VendorID/ProductID match the vid/pid pair of the demoboard ?
                            '************************************************************************
                            If (((MyHID.DeviceAttributes.VendorID = MyVendorID) And _
                            (MyHID.DeviceAttributes.ProductID = MyProductID))) Then
                                ToolStripStatusLabel1.Text = "DMX512 demoboard found !"
                                ToolStripStatusLabel1.ForeColor = System.Drawing.Color.Green
                                ' ****************************************************************
                                ' This is the desired device.
                                ' Save the required information in module-level variables and leave the function.
                                ' *****************************************************************
                                MyDeviceDetected = True


                                ' *****************************************************************************
                                ' keep the path name if you want to check it later for processing WM_DEVICECHANGE
                                ' *****************************************************************************
                                MyDevicePathName = Devices(index)
                            Else
                                ' Only non-matching handles are closed. The matching one stays
                                ' open for GetDeviceCapabilities below and is closed when the form
                                ' closes or the board is searched for again.
                                MyDeviceDetected = False
                                'close the handle for that device, and continue looking 
                                'This isn't the desired device.
                                '*************************************
                                Result = FileIOApiDeclarations.CloseHandle(HIDHandle)
                            End If
                        Else
                            MyDeviceDetected = False
                            'close the handle for that device, and continue looking 
                            'This isn't the desired device.
                            '************************************************************************
                            Result = FileIOApiDeclarations.CloseHandle(HIDHandle)
                        End If
                    End If
                    index = index + 1
                Loop Until ((MyDeviceDetected = True) Or (index = UBound(Devices) + 1))
            End If

            '*****************************************************************************
            ' If you opened a device, you can request notification of device removals or attached
            ' by obtaining a DeviceNotificationHandle that will
            ' cause Windows to send a WM_DEVICECHANGE message to OnDeviceChange.
            ' For this to happen, you must first use RegisterDeviceNotification to obtain the device's
            ' DeviceNotificationHandle. Handles must be closed before forms are closed,
            ' best to close the handle in Form1_Closing or Form1_Closed
            '******************************************************************************
            If MyDeviceDetected = True Then

                ' Notifications arrive at this form's WndProc, which passes WM_DEVICECHANGE to
                ' OnDeviceChange.
                Dim success As Boolean = MyDeviceManagement.RegisterForDeviceNotifications( _
                    MyDevicePathName, _
                    frmMy.Handle, _
                    HidGuid, _
                    DeviceNotificationHandle)

                ' ***************************************************************
                '  Get the device's capablities.
                ' ***************************************************************
                MyHID.Capabilities = MyHID.GetDeviceCapabilities(HIDHandle)

                ' Capabilities are read even if registration failed, but the read and write
                ' handles are opened only when it succeeded.
                If success Then
                    ' *****************************************************************************
                    '   Find out if the device is a system mouse or keyboard.
                    ' Keyboard or mouse that are attached to oem-raw keypads cannot be opened for shared access,
                    ' even though they aren't a system mouse or keyboard. That's an additional WinXP restriction.
                    '******************************************************************************

                    HIDUsage = MyHID.GetHIDUsage(MyHID.Capabilities)

                    '*****************************************************************************
                    ' Open handles to the device.
                    ' Requesting GENERIC_READ and GENERIC_WRITE forces exclusive access,
                    ' But of course the device must allow sharing or you'll get a sharing violation.
                    ' Sharing conflicts will occur only when a top-level collection is shared,
                    'i.e. by a mouse or keyboard.
                    'Also sharing conflicts are possible with USB-> serial converters
                    ' that add an additional serial COM port to a device, and with drivers
                    ' that allow multiple instances of a device.
                    ' *****************************************************************************
                    ReadHandle = FileIOApiDeclarations.CreateFile(MyDevicePathName, &H80000000, _
                        FileIOApiDeclarations.FILE_SHARE_READ Or _
                        FileIOApiDeclarations.FILE_SHARE_WRITE, _
                        security_attributes, _
                        FileIOApiDeclarations.OPEN_EXISTING, _
                        FileIOApiDeclarations.FILE_FLAG_OVERLAPPED, 0)
                    '*****************************************************************************
                    'try for exclusive access
                    '*****************************************************************************
                    If ReadHandle = -1 Then
                        ' On this path WriteHandle is not opened.
                        ExclusiveAccess = True
                    Else
                        '*****************************************************************************
                        'now the WriteHandle
                        '*****************************************************************************
                        WriteHandle = FileIOApiDeclarations.CreateFile(MyDevicePathName, &H40000000, _
                            FileIOApiDeclarations.FILE_SHARE_READ Or _
                            FileIOApiDeclarations.FILE_SHARE_WRITE, _
                            security_attributes, _
                            FileIOApiDeclarations.OPEN_EXISTING, _
                            0, 0)

                        ' ***************************************************************************
                        '  Use special API FlushQueue to remove any pending read reports.
                        ' ****************************************************************************
                        MyHID.FlushQueue(ReadHandle)


                    End If
                End If
            End If

            ' Callers also assign this result to MyDeviceDetected.
            FindTheHid = MyDeviceDetected
        Catch ex As Exception

            HandleException(Me.Name, ex)
        End Try
    End Function


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' This must run before FindTheHid, which registers for notifications with
            ' frmMy.Handle. If frmMy is Nothing there, the search ends in HandleException.
            frmMy = Me

            '***************************************************
            ' Find the HID according to VID/PID
            '**************************************************

            MyDeviceDetected = FindTheHid()

        Catch ex As Exception
            HandleException(Me.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A handle still at its initial 0 was never opened and is skipped.
    ''' </summary>
    Private Sub Form1_Close(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Try
            ' ************************************************************************
            ' Perform cleanup.
            ' Always close handles before exiting the form to avoid leaks.
            '*************************************************************************
            If HIDHandle <> 0 Then
                FileIOApiDeclarations.CloseHandle(HIDHandle)
            End If

            If ReadHandle <> 0 Then
                FileIOApiDeclarations.CloseHandle(ReadHandle)
            End If

            If WriteHandle <> 0 Then
                FileIOApiDeclarations.CloseHandle(WriteHandle)
            End If

            '*******************************************************************
            ' Stop receiving notifications about device removal or attachment.
            '*******************************************************************
            MyDeviceManagement.StopReceivingDeviceNotifications( _
                DeviceNotificationHandle)
        Catch ex As Exception

            HandleException(Me.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only removal of the known device path changes state here. New arrivals are picked up by the
    ''' timer search, not by this handler.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As System.Windows.Forms.Message)
        Try
            '*****************************************************************
            '  The OnDeviceChange routine processes WM_DEVICECHANGE messages.
            '  The wParam parameter contains an event type.
            ' lParam is a structure containing the device path. 
            '****************************************************************
            ' DBT_DEVICEARRIVAL
            If m.WParam.ToInt32 = &H8000 Then
                ' An arrival that matches the current path needs no action because the device is
                ' already set up.
                If MyDeviceManagement.DeviceNameMatch(m, MyDevicePathName) Then

                    ' it was our device, but we already know about it.
                    Exit Sub

                End If
            End If

            ' DBT_DEVICEREMOVECOMPLETE
            If m.WParam.ToInt32 = &H8004 Then
                ' Clearing the flag lets the next timer tick look for the board again, so
                ' replugging is found within about 200 ms.
                If MyDeviceManagement.DeviceNameMatch(m, MyDevicePathName) Then

                    ' ******************************************
                    ' Device we were using is removed
                    ' ******************************************
                    ToolStripStatusLabel1.Text = "DMX512 demoboard not found !"
                    ToolStripStatusLabel1.ForeColor = System.Drawing.Color.Red
                    MyDeviceDetected = False


                End If
            End If
        Catch ex As Exception
            HandleException(Me.Name, ex)
        End Try
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        '  Purposes:  Watches for WM_DEVICECHANGE messages.

        Try
            Select Case m.Msg
                ' WM_DEVICECHANGE.
                Case &H219

                    OnDeviceChange(m)
                Case Else

            End Select

            ' Runs for every message, including WM_DEVICECHANGE, so normal window handling
            ' continues.
            MyBase.WndProc(m)
        Catch ex As Exception

            HandleException(Me.Name, ex)
        End Try
    End Sub 'WndProc

    ''' <summary>
    ''' Every caught exception clears MyDeviceDetected, so any error makes the timer search for the
    ''' board again. A modal message box is shown each time.
    ''' </summary>
    Private Sub HandleException(ByVal moduleName As String, ByVal e As Exception)

        '  Purposes:    Provide basic exception handling. Place this code in
        '               every Catch block. For a production app, you would
        '               probably want to log and present a friendly message.
        '
        '  Accepts:     moduleName - name of the module, for providing context info
        '               e - name of the exception
        '
        '  Notes:       If a device was disconnected and reconnected, the device path
        '               may have changed. Look for the device and try to connect.

        Try

            Dim message As String
            Dim caption As String


            ' *****************************************************************************
            '  Something bad happened. Possibly the device removed and a new device with
            '  the same VID/PID, set it up and start trying to reconnect.
            '*****************************************************************************
            MyDeviceDetected = False

            ToolStripStatusLabel1.Text = "Communication error !"
            ToolStripStatusLabel1.ForeColor = System.Drawing.Color.Red

            ' A real application would provide more specific information.
            message = "Exception: " & e.Message & ControlChars.CrLf & "Module: " & moduleName & _
            ControlChars.CrLf & "Method: " & e.TargetSite.Name
            caption = "Unexpected Exception"
            MessageBox.Show(message, caption, MessageBoxButtons.OK)
        Finally
            ' Resume trying to find the device
        End Try
    End Sub


    ''' <summary>
    ''' Only the scroll bar sends a report. LampNr is read at send time, so changing the lamp number
    ''' alone sends nothing.
    ''' </summary>
    Private Sub Lamp_Bar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles Lamp_Bar.Scroll
        ' Lamp_Val is disabled and only displays the level.
        Lamp_Val.Text = Lamp_Bar.Value

        Try
            ' Without a detected board, moving the bar just updates the text box.
            If MyDeviceDetected = True Then
                WriteToDevice()
            End If
        Catch ex As Exception
            HandleException(Me.Name, ex)
        End Try


    End Sub

    
End Class

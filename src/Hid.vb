' ===============================================================================
'  File:    Hid.vb
'  Purposes:
'
'  - holds the attributes and capabilities of the HID
'  - reads its capabilities and usage, flushes its input queue
'  - sends output reports to it
' ===============================================================================

Public Class Hid

    ' Filled by FindTheHid through HidD_GetAttributes.
    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    ''' <summary>
    ''' Reads the capabilities from the device's preparsed data, which is freed again. If the
    ''' preparsed data can't be read, the capabilities stay empty and OutputReportByteLength is 0.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As Integer) As HIDP_CAPS
        Dim PreparsedData As IntPtr
        Dim DeviceCapabilities As New HIDP_CAPS

        If HidD_GetPreparsedData(hidHandle, PreparsedData) Then
            HidP_GetCaps(PreparsedData, DeviceCapabilities)
            HidD_FreePreparsedData(PreparsedData)
        End If

        Return DeviceCapabilities
    End Function

    ''' <summary>
    ''' Usage page 1 (generic desktop) with usage 2 is a mouse, with usage 6 a keyboard. Any other
    ''' device is described by its usage page and usage in hex.
    ''' </summary>
    Public Function GetHIDUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        If MyCapabilities.UsagePage = 1 And MyCapabilities.Usage = 2 Then
            Return "mouse"
        End If
        If MyCapabilities.UsagePage = 1 And MyCapabilities.Usage = 6 Then
            Return "keyboard"
        End If
        Return "usage page " & Hex(MyCapabilities.UsagePage) & ", usage " & Hex(MyCapabilities.Usage)
    End Function

    ''' <summary>
    ''' Discards the input reports that wait in the driver's buffer. True on success.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As Integer) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function

    '----------------------------------------------------------------
    ' Output report sent through the control pipe (HidD_SetOutputReport)
    '----------------------------------------------------------------
    Public Class OutputReportViaControlTransfer

        ''' <summary>
        ''' Sends the whole buffer, byte 0 being the report ID. Returns whether the report went.
        ''' </summary>
        Public Function Write(ByVal reportBuffer() As Byte, ByVal writeHandle As Integer) As Boolean
            Return HidD_SetOutputReport(writeHandle, reportBuffer, reportBuffer.Length)
        End Function

    End Class

End Class

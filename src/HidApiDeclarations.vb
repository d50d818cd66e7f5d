' ===============================================================================
'  File:    HidApiDeclarations.vb
'  Purposes:
'
'  - hid.dll functions and structures that identify the HID, read its
'    capabilities and send output reports to it
' ===============================================================================

Public Module HidApiDeclarations

    ''' <summary>
    ''' Filled by HidD_GetAttributes. Size must hold the structure size before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDD_ATTRIBUTES
        Dim Size As Integer
        Dim VendorID As Short
        Dim ProductID As Short
        Dim VersionNumber As Short
    End Structure

    ''' <summary>
    ''' Filled by HidP_GetCaps. The report byte lengths include the report ID byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_CAPS
        Dim Usage As Short
        Dim UsagePage As Short
        Dim InputReportByteLength As Short
        Dim OutputReportByteLength As Short
        Dim FeatureReportByteLength As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Dim Reserved() As Short
        Dim NumberLinkCollectionNodes As Short
        Dim NumberInputButtonCaps As Short
        Dim NumberInputValueCaps As Short
        Dim NumberInputDataIndices As Short
        Dim NumberOutputButtonCaps As Short
        Dim NumberOutputValueCaps As Short
        Dim NumberOutputDataIndices As Short
        Dim NumberFeatureButtonCaps As Short
        Dim NumberFeatureValueCaps As Short
        Dim NumberFeatureDataIndices As Short
    End Structure

    ' The HidD_ functions return a one-byte BOOLEAN.

    Public Declare Function HidD_FlushQueue Lib "hid.dll" (ByVal HidDeviceObject As Integer) _
        As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidD_FreePreparsedData Lib "hid.dll" (ByVal PreparsedData As IntPtr) _
        As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidD_GetAttributes Lib "hid.dll" (ByVal HidDeviceObject As Integer, _
        ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Sub HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As Guid)

    Public Declare Function HidD_GetPreparsedData Lib "hid.dll" (ByVal HidDeviceObject As Integer, _
        ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidD_SetOutputReport Lib "hid.dll" (ByVal HidDeviceObject As Integer, _
        ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Integer) _
        As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidP_GetCaps Lib "hid.dll" (ByVal PreparsedData As IntPtr, _
        ByRef Capabilities As HIDP_CAPS) As Integer

End Module

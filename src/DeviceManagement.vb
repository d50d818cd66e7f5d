' ===============================================================================
'  File:    DeviceManagement.vb
'  Purposes:
'
'  - finds the device interfaces of a device class (SetupAPI)
'  - registers for and reads WM_DEVICECHANGE notifications (user32)
' ===============================================================================

Public Class DeviceManagement

    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0
    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10

    ' Offset of dbcc_name in DEV_BROADCAST_DEVICEINTERFACE.
    Private Const DBCC_NAME_OFFSET As Integer = 28

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Dim dbcc_size As Integer
        Dim dbcc_devicetype As Integer
        Dim dbcc_reserved As Integer
        Dim dbcc_classguid As Guid
        Dim dbcc_name As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SP_DEVICE_INTERFACE_DATA
        Dim cbSize As Integer
        Dim InterfaceClassGuid As Guid
        Dim Flags As Integer
        Dim Reserved As IntPtr
    End Structure

    Private Declare Auto Function RegisterDeviceNotification Lib "user32.dll" (ByVal hRecipient As IntPtr, _
        ByRef NotificationFilter As DEV_BROADCAST_DEVICEINTERFACE, ByVal Flags As Integer) As IntPtr

    Private Declare Function UnregisterDeviceNotification Lib "user32.dll" (ByVal Handle As IntPtr) As Boolean

    Private Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr) As Boolean

    Private Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, _
        ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Integer, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean

    Private Declare Auto Function SetupDiGetClassDevs Lib "setupapi.dll" (ByRef ClassGuid As Guid, _
        ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr

    Private Declare Auto Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, _
        ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, _
        ByVal DeviceInfoData As IntPtr) As Boolean

    ''' <summary>
    ''' Puts the path of each present device interface of the class into devicePathName, in order,
    ''' and leaves the other slots as they are. True when at least one was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim BufferSize As Integer
        Dim DetailDataBuffer As IntPtr
        Dim DeviceInfoSet As IntPtr
        Dim MemberIndex As Integer
        Dim MyDeviceInterfaceData As SP_DEVICE_INTERFACE_DATA

        DeviceInfoSet = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        MyDeviceInterfaceData.cbSize = Marshal.SizeOf(MyDeviceInterfaceData)
        MemberIndex = 0

        ' SetupDiEnumDeviceInterfaces returns False after the last device.
        Do While SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, myGuid, MemberIndex, MyDeviceInterfaceData)
            ' The first call only returns the size of SP_DEVICE_INTERFACE_DETAIL_DATA in BufferSize.
            SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, MyDeviceInterfaceData, IntPtr.Zero, 0, BufferSize, IntPtr.Zero)
            DetailDataBuffer = Marshal.AllocHGlobal(BufferSize)

            ' cbSize is the size of the structure's fixed part: a DWORD and one character, padded
            ' to 8 bytes on 64-bit Windows.
            Marshal.WriteInt32(DetailDataBuffer, If(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))

            If SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, MyDeviceInterfaceData, DetailDataBuffer, _
                BufferSize, BufferSize, IntPtr.Zero) Then
                ' The device path follows the 4-byte cbSize.
                devicePathName(MemberIndex) = Marshal.PtrToStringAuto(New IntPtr(DetailDataBuffer.ToInt64 + 4))
            End If
            Marshal.FreeHGlobal(DetailDataBuffer)
            MemberIndex = MemberIndex + 1
        Loop

        SetupDiDestroyDeviceInfoList(DeviceInfoSet)
        Return MemberIndex > 0
    End Function

    ''' <summary>
    ''' Asks for WM_DEVICECHANGE messages about the device interfaces of classGuid to be sent to the
    ''' form. True when a notification handle came back.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, _
        ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim DevBroadcastDeviceInterface As DEV_BROADCAST_DEVICEINTERFACE

        DevBroadcastDeviceInterface.dbcc_size = Marshal.SizeOf(DevBroadcastDeviceInterface)
        DevBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        DevBroadcastDeviceInterface.dbcc_classguid = classGuid

        deviceNotificationHandle = RegisterDeviceNotification(formHandle, DevBroadcastDeviceInterface, _
            DEVICE_NOTIFY_WINDOW_HANDLE)
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        UnregisterDeviceNotification(deviceNotificationHandle)
    End Sub

    ''' <summary>
    ''' True when the WM_DEVICECHANGE message is about a device interface whose name is
    ''' mydevicePathName, ignoring case.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal mydevicePathName As String) As Boolean
        Dim DeviceName As String

        ' The DEV_BROADCAST_HDR at lParam holds dbch_size, then dbch_devicetype.
        If Marshal.ReadInt32(m.LParam, 4) = DBT_DEVTYP_DEVICEINTERFACE Then
            DeviceName = Marshal.PtrToStringAuto(New IntPtr(m.LParam.ToInt64 + DBCC_NAME_OFFSET))
            Return String.Compare(DeviceName, mydevicePathName, True) = 0
        End If
        Return False
    End Function

End Class

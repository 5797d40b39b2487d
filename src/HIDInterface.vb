' The clock's USB HID library, mcHID.dll. It reports to the window given to hidConnect with
' message 32968 (WM_APP + 200): WParam 1 plugged, 2 unplugged, 3 changed, 4 read ready, and
' LParam the device handle.
Module HIDInterface

    Public Declare Function hidConnect Lib "mcHID.dll" (ByVal pHostWin As IntPtr) As Boolean
    Public Declare Function hidGetVendorID Lib "mcHID.dll" (ByVal pHandle As Integer) As Integer
    Public Declare Function hidGetProductID Lib "mcHID.dll" (ByVal pHandle As Integer) As Integer
    Public Declare Sub hidSetReadNotify Lib "mcHID.dll" (ByVal pHandle As Integer, ByVal pValue As Boolean)
    Public Declare Function hidRead Lib "mcHID.dll" (ByVal pHandle As Integer, ByRef pData As Byte) As Boolean
    Public Declare Function hidWriteEx Lib "mcHID.dll" (ByVal pVendorID As Integer, ByVal pProductID As Integer, ByRef pData As Byte) As Boolean

End Module

''' <summary>
''' The HID cache McHid.dll: it posts the form the panel's plug, unplug and read messages.
''' </summary>
Module HIDInterface
  Public Declare Function hidConnect Lib "McHid.dll" (ByVal hWnd As Integer) As Boolean
  Public Declare Function hidGetVendorID Lib "McHid.dll" (ByVal DeviceHandle As Integer) As Integer
  Public Declare Function hidGetProductID Lib "McHid.dll" (ByVal DeviceHandle As Integer) As Integer
  Public Declare Sub hidSetReadNotify Lib "McHid.dll" (ByVal DeviceHandle As Integer, ByVal Notify As Boolean)
  Public Declare Function hidRead Lib "McHid.dll" (ByVal DeviceHandle As Integer, ByRef Data As Byte) As Boolean
End Module

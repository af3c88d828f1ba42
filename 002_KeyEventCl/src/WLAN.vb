' Reads the wireless adapter's link state, signal strength and SSID through the Windows CE NDIS
' user-mode I/O driver. The constructor calls WLanTurnon, opens UIO1:, and calls
' GetNDISUIODeviceName only when the handle is valid; the queries then send requests on that
' shared handle with DeviceIoControl. Each request is a byte array laid out as the driver's
' structure, holding at byte 4 the address of a native Unicode copy of DeviceName, which is
' released right after the call. Free closes the handle, so it belongs after the last query.
Partial Public Class WLAN
#Region "定数"
  Const NDISUIO_DEVICE_NAME = "UIO1:"
  Const INVALID_HANDLE_VALUE = -1
  Const GENERIC_READ = &H80000000
  Const GENERIC_WRITE = &H40000000
  Const OPEN_EXISTING = 3
  Const FILE_ATTRIBUTE_NORMAL = &H80
  Const FILE_FLAG_OVERLAPPED = &H40000000
  Const FILE_DEVICE_NETWORK = &H12
  Const METHOD_BUFFERED = 0
  Const FILE_ANY_ACCESS = 0
  Const OID_GEN_PHYSICAL_MEDIUM = &H10202
  Const OID_802_11_RSSI = &HD010206
  Const OID_802_11_BSSID_LIST = &HD010217
  Const OID_802_11_SSID = &HD010102
  Const ERROR_NO_MORE_ITEMS = 259
  Const MEDIA_STATE_CONNECTED = 0
  Const MEDIA_STATE_DISCONNECTED = 1
  Const MEDIA_STATE_UNKNOWN = -1
#End Region

#Region "API"
  Private Declare Function CreateFile Lib "Coredll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAtributes As Integer, ByVal dwCreateDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
  Private Declare Function CloseHandle Lib "Coredll" (ByVal hObject As Integer) As Integer
  ''' <summary>
  ''' The three declarations share one DeviceIoControl entry point; buffers are passed ByRef As
  ''' Byte, so callers hand over element 0 of a byte array and the driver receives the array's
  ''' start.
  ''' </summary>
  Private Declare Function DeviceIoControl Lib "Coredll" (ByVal hNdis As Integer, ByVal IoControlCode As Integer, ByRef InBuffer As Byte, ByVal InBufferSize As Integer, ByRef OutBuffer As Byte, ByVal OutBufferSize As Integer, ByRef BytesReturned As Integer, ByRef Overlapped As Integer) As Boolean
  Private Declare Function QueryBinding Lib "Coredll" Alias "DeviceIoControl" (ByVal hNdis As Integer, ByVal IoControlCode As Integer, ByRef InBuffer As Byte, ByVal InBufferSize As Integer, ByRef OutBuffer As Byte, ByVal OutBufferSize As Integer, ByRef BytesReturned As Integer, ByRef Overlapped As Integer) As Boolean
  Private Declare Function GetOidValue Lib "Coredll" Alias "DeviceIoControl" (ByVal hNdis As Integer, ByVal IoControlCode As Integer, ByRef InBuffer As Byte, ByVal InBufferSize As Integer, ByRef OutBuffer As Byte, ByVal OutBufferSize As Integer, ByRef BytesReturned As Integer, ByRef Overlapped As Integer) As Boolean
  Private Declare Function GetLastError Lib "Coredll" () As Integer
  Private Declare Sub WLanTurnon Lib "UnitApi" (ByVal bOn As Boolean)
#End Region

#Region "構造体"
  ''' <summary>
  ''' Members number from 0 in declaration order, so NdisPhysicalMediumNative802_11 is 9.
  ''' </summary>
  Private Enum NDIS_PHYSICAL_MEDIUM
      NdisPhysicalMediumUnspecified
      NdisPhysicalMediumWirelessLan
      NdisPhysicalMediumCableModem
      NdisPhysicalMediumPhoneLine
      NdisPhysicalMediumPowerLine
      NdisPhysicalMediumDSL
      NdisPhysicalMediumFibreChannel
      NdisPhysicalMedium1394
      NdisPhysicalMediumWirelessWan
      NdisPhysicalMediumNative802_11
      NdisPhysicalMediumMax
  End Enum

  '[ NDISUIO_QUERY_BINDING 構造体の定義]
  Private Structure NDISUIO_QUERY_BINDING
      Public bBuffer() As Byte
      Public Sub New(ByVal size As Integer)
          ' ReDim takes the upper bound, so the array holds size + 1 bytes.
          ReDim bBuffer(size)
      End Sub
      Public WriteOnly Property BindingIndex() As Integer
          Set(ByVal value As Integer)
              Dim b() As Byte = BitConverter.GetBytes(value)
              Array.Copy(b, 0, bBuffer, 0, b.Length)
          End Set
      End Property
      Public ReadOnly Property DeviceNameOffset() As Integer
          Get
              Return BitConverter.ToInt32(bBuffer, 4)
          End Get
      End Property
      Public ReadOnly Property DeviceNameLength() As Integer
          Get
              Return BitConverter.ToInt32(bBuffer, 8)
          End Get
      End Property
      Default Public ReadOnly Property cBuffer(ByVal index As Integer) As Char
          Get
              Return BitConverter.ToChar(bBuffer, index)
          End Get
      End Property
  End Structure

  '[ NIC_STATISTICS 構造体の定義]
  Private Structure NIC_STATISTICS
      Public bBuffer() As Byte
      Public Sub New(ByVal s As String, ByVal size As Integer)
          ReDim bBuffer(size)
          Me.iSize = size
          ' The native string's address is kept as 4 bytes in the buffer, and Free must be called
          ' to release it.
          Me.ptcDeviceName = Memory.StringToHLocalUni(s)
      End Sub
      Public Sub Free()
          If Me.ptcDeviceName <> IntPtr.Zero Then
              Memory.FreeHLocal(Me.ptcDeviceName)
              ' Nothing writes zero into bytes 4 to 7, so a repeated Free does nothing.
              Me.ptcDeviceName = Nothing
          End If
      End Sub
      Public WriteOnly Property iSize() As Integer
          Set(ByVal value As Integer)
              Dim b() As Byte = BitConverter.GetBytes(value)
              Array.Copy(b, 0, bBuffer, 0, b.Length)
          End Set
      End Property
      Public Property ptcDeviceName() As IntPtr
          Get
              Return BitConverter.ToInt32(bBuffer, 4)
          End Get
          Set(ByVal value As IntPtr)
              Dim b() As Byte = BitConverter.GetBytes(CUInt(value.ToInt32()))
              Array.Copy(b, 0, bBuffer, 4, b.Length)
          End Set
      End Property
      Public ReadOnly Property MediaState() As Integer
          Get
              Return BitConverter.ToInt32(bBuffer, 16)
          End Get
      End Property
  End Structure
  '[ NDISUIO_QUERY_OID 構造体の定義]
  Private Structure NDISUIO_QUERY_OID
      Public bBuffer() As Byte
      Public Sub New(ByVal s As String, ByVal size As Integer)
          ' Oid takes bytes 0 to 3, the name pointer 4 to 7, and the data area starts at 8; with
          ' the upper-bound rule, size 4 gives 13 bytes.
          ReDim bBuffer(8 + size)
          Me.ptcDeviceName = Memory.StringToHLocalUni(s)
      End Sub
      Public Sub Free()
          If Me.ptcDeviceName <> IntPtr.Zero Then
              Memory.FreeHLocal(Me.ptcDeviceName)
              Me.ptcDeviceName = Nothing
          End If
      End Sub
      Public WriteOnly Property Oid() As Integer
          Set(ByVal value As Integer)
              Dim b() As Byte = BitConverter.GetBytes(value)
              Array.Copy(b, 0, bBuffer, 0, b.Length)
          End Set
      End Property
      Public Property ptcDeviceName() As IntPtr
          Get
              Return BitConverter.ToInt32(bBuffer, 4)
          End Get
          Set(ByVal value As IntPtr)
              Dim b() As Byte = BitConverter.GetBytes(CUInt(value.ToInt32()))
              Array.Copy(b, 0, bBuffer, 4, b.Length)
          End Set
      End Property
      Public ReadOnly Property Data() As Integer
          Get
              Return BitConverter.ToInt32(bBuffer, 8)
          End Get
      End Property
  End Structure
#End Region

#Region "変数"
  ''' <summary>
  ''' CTL_CODE packs the fields: device &amp;H12 shifted 16 gives &amp;H120000 and function
  ''' &amp;H203 shifted 2 gives &amp;H80C, so this code is &amp;H12080C; the two below come to
  ''' &amp;H120804 and &amp;H120824.
  ''' </summary>
  Private IOCTL_NDISUIO_QUERY_BINDING As Integer = CTL_CODE(FILE_DEVICE_NETWORK, &H203, METHOD_BUFFERED, FILE_ANY_ACCESS)
  Private IOCTL_NDISUIO_QUERY_OID_VALUE As Integer = CTL_CODE(FILE_DEVICE_NETWORK, &H201, METHOD_BUFFERED, FILE_ANY_ACCESS)
  Private IOCTL_NDISUIO_NIC_STATISTICS As Integer = CTL_CODE(FILE_DEVICE_NETWORK, &H209, METHOD_BUFFERED, FILE_ANY_ACCESS)
  Private hNdis As Long
  Private DeviceName As String = ""
#End Region

#Region "関数"
  Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
      Return (DeviceType << 16) Or (Access << 14) Or (Func << 2) Or Method
  End Function
#End Region

#Region "イベント"
  Public Sub New()
      WLanTurnon(True)

      '"UIO1:"のハンドル取得
      hNdis = CreateFile(NDISUIO_DEVICE_NAME, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL Or FILE_FLAG_OVERLAPPED, INVALID_HANDLE_VALUE)
      ' If the device cannot be opened, DeviceName stays empty.
      If hNdis <> INVALID_HANDLE_VALUE Then
          GetNDISUIODeviceName()
      End If
  End Sub

  Public Sub Free()
      CloseHandle(hNdis)
  End Sub
#End Region

#Region "関数"
  '電波状態を取得する関数
  Public Function IsConnect() As Boolean
      Dim ret As Boolean
      ' The driver is told 112 bytes, one fewer than the array holds.
      Dim iSize As Integer = 112
      Dim ust As NIC_STATISTICS = New NIC_STATISTICS(DeviceName, iSize)
      Dim bRet As Integer = 0
      ' No input buffer is passed, so the size and name pointer reach the driver in the output
      ' buffer, from which the media state is then read.
      ret = DeviceIoControl(hNdis, IOCTL_NDISUIO_NIC_STATISTICS, 0, Nothing, ust.bBuffer(0), iSize, bRet, Nothing)
      ' Free only releases the native name and clears bytes 4 to 7; the media state at byte 16 is
      ' still read afterwards.
      ust.Free()
      ' A failed request counts as not connected.
      If ret = False Then
          Dim er As Integer = GetLastError()
          Return False
      End If

      ' Only 0 means connected; 1, -1 or any other value yields False.
      If ust.MediaState = MEDIA_STATE_CONNECTED Then
          Return True
      Else
          Return False
      End If
  End Function

  '電波の強さを取得する関数
  Public Function GetSignalValue() As Integer?
      Dim ndis As NDISUIO_QUERY_OID = New NDISUIO_QUERY_OID(DeviceName, 4)
      ndis.Oid = OID_802_11_RSSI
      Dim ret As Boolean
      Dim bRet As Integer = 0
      ' Input and output share one buffer: the driver reads Oid and the name pointer from it, and
      ' the answer is read from byte 8 on.
      ret = GetOidValue(hNdis, IOCTL_NDISUIO_QUERY_OID_VALUE, ndis.bBuffer(0), ndis.bBuffer.Length, ndis.bBuffer(0), ndis.bBuffer.Length, bRet, Nothing)
      ' A failed query returns Nothing.
      Dim value As Integer? = Nothing
      If ret = False Then
          Dim er As Integer = GetLastError()
      Else
          value = ndis.Data
      End If
      ndis.Free()
      Return value
  End Function

  'SSIDを取得する関数
  Public Function GetSSID() As String
      ' 100 bytes of data room (109 in all) hold the 4-byte length plus the SSID bytes.
      Dim ndis As NDISUIO_QUERY_OID = New NDISUIO_QUERY_OID(DeviceName, 100)
      ndis.Oid = OID_802_11_SSID
      Dim ret As Boolean
      Dim bRet As Integer = 0
      ret = GetOidValue(hNdis, IOCTL_NDISUIO_QUERY_OID_VALUE, ndis.bBuffer(0), ndis.bBuffer.Length, ndis.bBuffer(0), ndis.bBuffer.Length, bRet, Nothing)
      Dim value As String = ""
      If ret = False Then
          Dim er As Integer = GetLastError()
      Else
          ' Bytes 8 to 11 give the SSID length, and the SSID itself starts at byte 12.
          Dim num As Integer = BitConverter.ToInt32(ndis.bBuffer, 8)
          ' Copying stops at the stated length or at a zero byte, and Chr turns each byte into one
          ' character, so a length of 5 over bytes 'a', 'b', 0 yields "ab", and a length of 0
          ' yields "".
          For i As Integer = 0 To num - 1
              If ndis.bBuffer(12 + i) = 0 Then Exit For
              value = value & Chr(ndis.bBuffer(12 + i))
          Next
      End If
      ' The native name is freed on both the success and failure paths.
      ndis.Free()
      Return value
  End Function
#End Region

End Class

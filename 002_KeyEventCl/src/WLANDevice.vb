Partial Public Class WLAN
  '無線LANアダプタ名を取得する関数
  Private Sub GetNDISUIODeviceName()
      ' Binding indexes are tried from 0 upward until a wireless adapter is found or the driver
      ' reports no more items.
      Dim index As Integer = 0
      Do
          Dim binding As NDISUIO_QUERY_BINDING = New NDISUIO_QUERY_BINDING(1024)
          binding.BindingIndex = index
          Dim bRet As Integer = 0
          ' The same buffer is both input, carrying BindingIndex, and output of the query.
          If QueryBinding(hNdis, IOCTL_NDISUIO_QUERY_BINDING, binding.bBuffer(0), binding.bBuffer.Length, binding.bBuffer(0), binding.bBuffer.Length, bRet, Nothing) Then
              Dim name As String = ""
              ' DeviceNameLength counts bytes, so the name is read one character per two-byte step
              ' and stops early at a NUL.
              For i As Integer = 0 To binding.DeviceNameLength - 2 Step 2
                  Dim c As Char = binding(binding.DeviceNameOffset + i)
                  If c = vbNullChar Then Exit For
                  name &= c
              Next
              ' The first adapter whose physical medium is wireless is kept.
              Dim ndis As NDISUIO_QUERY_OID = New NDISUIO_QUERY_OID(name, 4)
              ndis.Oid = OID_GEN_PHYSICAL_MEDIUM
              Dim found As Boolean = GetOidValue(hNdis, IOCTL_NDISUIO_QUERY_OID_VALUE, ndis.bBuffer(0), ndis.bBuffer.Length, ndis.bBuffer(0), ndis.bBuffer.Length, bRet, Nothing) AndAlso _
                  (ndis.Data = NDIS_PHYSICAL_MEDIUM.NdisPhysicalMediumWirelessLan OrElse ndis.Data = NDIS_PHYSICAL_MEDIUM.NdisPhysicalMediumNative802_11)
              ' The query buffer is freed on every pass, whether or not the adapter matched.
              ndis.Free()
              If found Then
                  DeviceName = name
                  Exit Do
              End If
          ElseIf GetLastError() = ERROR_NO_MORE_ITEMS Then
              Exit Do
          End If
          index += 1
      Loop
  End Sub
End Class

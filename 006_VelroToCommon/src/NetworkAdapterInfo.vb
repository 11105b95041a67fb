Imports System.Runtime.InteropServices

''' <summary>
''' Lists the machine's network adapters through the IP Helper GetAdaptersInfo call and picks the
''' first wired or wireless one, returning its MAC address or its description.
''' </summary>
Public Class NetworkAdapterInfo


    ''' <summary>
    ''' Ansi marshalling makes the fixed-size string fields below read as single-byte characters.
    ''' pOutBufLen goes in as the buffer size and, on ERROR_BUFFER_OVERFLOW, comes back holding the
    ''' size the call needs.
    ''' </summary>
    Private Declare Ansi Function GetAdaptersInfo Lib "iphlpapi.dll" (ByVal pAdapterInfo As IntPtr, ByRef pOutBufLen As ULong) As Integer

    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8

    Public Structure IP_ADDRESS_STRING
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Public value As String
    End Structure

    ''' <summary>
    ''' One node of a native linked list; Next points to the following node or is zero at the end,
    ''' and nothing here follows it.
    ''' </summary>
    Public Structure IP_ADDR_STRING
        Public [Next] As IntPtr
        Public IpAddress As IP_ADDRESS_STRING
        Public IpMask As IP_ADDRESS_STRING
        Public Context As Integer
    End Structure

    ''' <summary>
    ''' Sequential layout, with fields in exactly the native order, is what lets PtrToStructure copy
    ''' one list entry. Adding, removing or reordering a field shifts every later one.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Class IP_ADAPTER_INFO
        Public [Next] As IntPtr
        Public ComboIndex As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(MAX_ADAPTER_NAME_LENGTH + 4))> Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(MAX_ADAPTER_DESCRIPTION_LENGTH + 4))> Public AdapterDescription As String
        Public AddressLength As Integer
        ''' <summary>
        ''' This is always eight bytes, and only the first AddressLength of them are the hardware
        ''' address.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_ADAPTER_ADDRESS_LENGTH)> Public Address() As Byte
        Public Index As Integer
        Public Type As AdapterType
        Public DhcpEnabled As Integer
        Public CurrentIpAddress As IntPtr
        Public IpAddressList As IP_ADDR_STRING
        Public GatewayList As IP_ADDR_STRING
        Public DhcpServer As IP_ADDR_STRING
        Public HaveWins As Integer
        Public PrimaryWinsServer As IP_ADDR_STRING
        Public SecondaryWinsServer As IP_ADDR_STRING
        Public LeaseObtained As Integer
        Public LeaseExpires As Integer
    End Class

    Public Enum AdapterType
        MIB_IF_TYPE_OTHER = 1
        MIB_IF_TYPE_ETHERNET = 6
        MIB_IF_TYPE_TOKENRING = 9
        MIB_IF_TYPE_FDDI = 15
        MIB_IF_TYPE_PPP = 23
        MIB_IF_TYPE_LOOPBACK = 24
        MIB_IF_TYPE_SLIP = 28
        MIB_IF_TYPE_IEEE80211 = &H47
    End Enum

    Public Shared Function GetAdapters() As List(Of IP_ADAPTER_INFO)
        Const ERROR_BUFFER_OVERFLOW As Integer = &H6F
        Dim adapterInfoList As New List(Of IP_ADAPTER_INFO)
        Dim buffer As IntPtr
        Dim bufferPtr As IntPtr
        Dim size As ULong
        Dim result As Integer
        Dim structSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(IP_ADAPTER_INFO))
        ' The first call gets room for one entry only. With more adapters, the API reports
        ' overflow and the real size.
        buffer = System.Runtime.InteropServices.Marshal.AllocHGlobal(structSize)
        size = Convert.ToUInt64(structSize)

        result = GetAdaptersInfo(buffer, size)
        ' On overflow, size now holds the byte count the API asked for, so the buffer is grown to
        ' it and the call repeated. Any other non-zero result skips the walk and returns an empty
        ' list.
        If (result = ERROR_BUFFER_OVERFLOW) Then
            buffer = Marshal.ReAllocHGlobal(buffer, New IntPtr(Convert.ToInt64(size)))
            result = GetAdaptersInfo(buffer, size)
        End If

        If (result = 0) Then
            bufferPtr = buffer
            Dim adapterInfo As IP_ADAPTER_INFO
            ' The walk follows Next from entry to entry and copies each one into a new managed
            ' object, so its strings and numbers stay valid after the buffer is freed. Next,
            ' CurrentIpAddress and the nested Next pointers still refer to the freed memory.
            Do
                adapterInfo = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(bufferPtr, GetType(IP_ADAPTER_INFO)), IP_ADAPTER_INFO)
                adapterInfoList.Add(adapterInfo)
                bufferPtr = adapterInfo.Next
            Loop While bufferPtr <> IntPtr.Zero
        End If
        System.Runtime.InteropServices.Marshal.FreeHGlobal(buffer)

        Return adapterInfoList

    End Function
    Public Shared Function GetFirstMacAddress() As String
        Dim adapters = GetAdapters()
        Try

            ' Logs every qualifying adapter. A failure while logging is caught and written out, so
            ' it cannot stop the lookup below.
            For Each info In adapters
                If IsRelevantNIC(info) Then
                    Log.General.WriteVerbose("NIC: {0} - Type:{1} Mac:{2} IP:{3}", info.AdapterDescription, info.Type, MacAddressToString(info), info.IpAddressList.IpAddress.value)
                End If
            Next
        Catch ex As Exception
            Log.General.WriteVerbose(ex.ToString)
        End Try

        ' Adapters are checked in the API's list order, so the first Ethernet or wireless adapter
        ' that is not Bluetooth wins; Nothing is returned when none qualify.
        For Each info In adapters
            If IsRelevantNIC(info) Then
                Log.General.WriteLine("Primary NIC: {0}", info.AdapterDescription)
                Return MacAddressToString(info)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same selection rule as GetFirstMacAddress but returns the description text rather
    ''' than the MAC.
    ''' </summary>
    Public Shared Function GetFirstAdapterName() As String
        Dim adapters = GetAdapters()
        For Each info In adapters
            If IsRelevantNIC(info) Then
                Return info.AdapterDescription
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function MacAddressToString(ByVal Entry As NetworkAdapterInfo.IP_ADAPTER_INFO) As String
        Dim sb As New System.Text.StringBuilder

        ' Example: AddressLength 6 with bytes 0,26,43,60,77,94 gives "00-1A-2B-3C-4D-5E"; an
        ' AddressLength of 0 gives an empty string.
        For i As Integer = 0 To Entry.AddressLength - 1
            sb.AppendFormat("{0:X2}-", Entry.Address(i))
        Next
        Return sb.ToString.TrimEnd("-"c)
    End Function

    ''' <summary>
    ''' Only Ethernet and 802.11 types count, and either kind is dropped when its name or
    ''' description contains BLUETOOTH in any letter case.
    ''' </summary>
    Public Shared Function IsRelevantNIC(ByVal adapter As NetworkAdapterInfo.IP_ADAPTER_INFO) As Boolean
        Select Case adapter.Type
            Case AdapterType.MIB_IF_TYPE_ETHERNET, AdapterType.MIB_IF_TYPE_IEEE80211
                If adapter.AdapterName.ToUpperInvariant.Contains("BLUETOOTH") OrElse adapter.AdapterDescription.ToUpperInvariant.Contains("BLUETOOTH") Then
                    Return False
                End If
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class

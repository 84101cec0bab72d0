' Declares the native entry points of six unmanaged libraries so the rest of the program can call
' them as shared functions of a VB module. Each library exposes the same family of calls, told
' apart only by a numeric suffix on the entry-point name. Every call uses Cdecl and returns a
' 32-bit Integer that nothing here interprets. Byte arrays reach the native side only as a pointer
' to their first element, with no length, so sizing each buffer is up to the caller.
Imports System.Runtime.InteropServices

''' <summary>
''' Members of a Module are implicitly Shared, so callers can write these functions unqualified.
''' Each DLL is loaded on the first call into it, not at startup. A missing DLL raises
''' DllNotFoundException at that call, and a missing export raises EntryPointNotFoundException.
''' </summary>
Module WinpCap

    'NetCore.dll
    <DllImport("NetCore.dll", EntryPoint:="open_and_init", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function open_and_init(<MarshalAs(UnmanagedType.LPArray)> ByVal mac_adr() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal mode As Integer, <MarshalAs(UnmanagedType.I4)> ByVal packet_len As Integer, <MarshalAs(UnmanagedType.I4)> ByVal out_time As Integer) As Integer
    End Function
    ''' <summary>
    ''' Takes no arguments and returns a plain Integer, so nothing but the return value crosses the
    ''' boundary.
    ''' </summary>
    <DllImport("NetCore.dll", EntryPoint:="get_alldevs_num", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_alldevs_num() As Integer
    End Function
    ''' <summary>
    ''' size travels separately because the native side gets only a pointer. A size larger than
    ''' s_message.Length would let it read past the array.
    ''' </summary>
    <DllImport("NetCore.dll", EntryPoint:="send_packet", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function send_packet(<MarshalAs(UnmanagedType.LPArray)> ByVal s_message() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal size As Integer) As Integer
    End Function
    ''' <summary>
    ''' Byte is blittable, so r_message is pinned rather than copied, and bytes the native code
    ''' writes are visible in the same array after the call. The array must already be long enough
    ''' for whatever get_data writes.
    ''' </summary>
    <DllImport("NetCore.dll", EntryPoint:="get_data", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_data(<MarshalAs(UnmanagedType.LPArray)> ByVal r_message() As Byte) As Integer
    End Function
    ''' <summary>
    ''' Source and Target both go across as raw pointers, and the caller must allocate Target.
    ''' ImageHeight, ImageWith and lineIndex are passed by value as 32-bit integers.
    ''' </summary>
    <DllImport("NetCore.dll", EntryPoint:="YUV2RGB", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function YUV2RGB(<MarshalAs(UnmanagedType.LPArray)> ByVal Source() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal Target() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal ImageHeight As Integer, <MarshalAs(UnmanagedType.I4)> ByVal ImageWith As Integer, <MarshalAs(UnmanagedType.I4)> ByVal lineIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' No parameters; the Integer result is the only data returned.
    ''' </summary>
    <DllImport("NetCore.dll", EntryPoint:="data_table", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function data_table() As Integer
    End Function
    ''' <summary>
    ''' Takes nothing and returns an Integer status that callers may check.
    ''' </summary>
    <DllImport("NetCore.dll", EntryPoint:="close_exit", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function close_exit() As Integer
    End Function
    'NetMsb.dll
    <DllImport("NetMsb.dll", EntryPoint:="open_and_init1", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function open_and_init1(<MarshalAs(UnmanagedType.LPArray)> ByVal mac_adr() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal mode As Integer, <MarshalAs(UnmanagedType.I4)> ByVal packet_len As Integer, <MarshalAs(UnmanagedType.I4)> ByVal out_time As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same shape as the NetCore call but bound to NetMsb.dll, so the two libraries are loaded and
    ''' called independently.
    ''' </summary>
    <DllImport("NetMsb.dll", EntryPoint:="get_alldevs_num1", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_alldevs_num1() As Integer
    End Function
    ''' <summary>
    ''' Out marks r_message as filled by the callee. Because the byte array is pinned, the callee
    ''' writes straight into the caller's array. SizeConst 1024 states the expected element count;
    ''' pass at least that many bytes.
    ''' </summary>
    <DllImport("NetMsb.dll", EntryPoint:="get_data1", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_data1(<Out(), MarshalAs(UnmanagedType.LPArray, SizeConst:=1024)> ByVal r_message() As Byte) As Integer
    End Function
    ''' <summary>
    ''' Same argument layout as YUV2RGB, bound to NetMsb.dll; Target must be preallocated by the
    ''' caller.
    ''' </summary>
    <DllImport("NetMsb.dll", EntryPoint:="YUV2RGB1", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function YUV2RGB1(<MarshalAs(UnmanagedType.LPArray)> ByVal Source() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal Target() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal ImageHeight As Integer, <MarshalAs(UnmanagedType.I4)> ByVal ImageWith As Integer, <MarshalAs(UnmanagedType.I4)> ByVal lineIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' No arguments cross the boundary; only the Integer result comes back.
    ''' </summary>
    <DllImport("NetMsb.dll", EntryPoint:="data_table1", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function data_table1() As Integer
    End Function
    <DllImport("NetMsb.dll", EntryPoint:="close_exit1", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function close_exit1() As Integer
    End Function
    'NetNtb.dll
    <DllImport("NetNtb.dll", EntryPoint:="open_and_init2", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function open_and_init2(<MarshalAs(UnmanagedType.LPArray)> ByVal mac_adr() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal mode As Integer, <MarshalAs(UnmanagedType.I4)> ByVal packet_len As Integer, <MarshalAs(UnmanagedType.I4)> ByVal out_time As Integer) As Integer
    End Function
    ''' <summary>
    ''' CharSet.Unicode changes nothing for these arguments, because none of the parameters in this
    ''' group is a string.
    ''' </summary>
    <DllImport("NetNtb.dll", EntryPoint:="get_alldevs_num2", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_alldevs_num2() As Integer
    End Function
    ''' <summary>
    ''' Same buffer rule as get_data: the caller allocates r_message, and the native side receives
    ''' no length.
    ''' </summary>
    <DllImport("NetNtb.dll", EntryPoint:="get_data2", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_data2(<MarshalAs(UnmanagedType.LPArray)> ByVal r_message() As Byte) As Integer
    End Function
    <DllImport("NetNtb.dll", EntryPoint:="YUV2RGB2", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function YUV2RGB2(<MarshalAs(UnmanagedType.LPArray)> ByVal Source() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal Target() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal ImageHeight As Integer, <MarshalAs(UnmanagedType.I4)> ByVal ImageWith As Integer, <MarshalAs(UnmanagedType.I4)> ByVal lineIndex As Integer) As Integer
    End Function
    <DllImport("NetNtb.dll", EntryPoint:="data_table2", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function data_table2() As Integer
    End Function
    ''' <summary>
    ''' This declaration uses CharSet.Ansi while the rest of the NetNtb group uses Unicode. With no
    ''' string parameters, argument marshaling is the same either way.
    ''' </summary>
    <DllImport("NetNtb.dll", EntryPoint:="close_exit2", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function close_exit2() As Integer
    End Function

    'NetPtd.dll
    <DllImport("NetPtd.dll", EntryPoint:="open_and_init3", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function open_and_init3(<MarshalAs(UnmanagedType.LPArray)> ByVal mac_adr() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal mode As Integer, <MarshalAs(UnmanagedType.I4)> ByVal packet_len As Integer, <MarshalAs(UnmanagedType.I4)> ByVal out_time As Integer) As Integer
    End Function
    ''' <summary>
    ''' Declared without MarshalAs attributes. A no-argument Integer function marshals identically
    ''' either way.
    ''' </summary>
    <DllImport("NetPtd.dll", EntryPoint:="get_alldevs_num3", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_alldevs_num3() As Integer
    End Function
    ''' <summary>
    ''' Without explicit MarshalAs, Byte() still defaults to a pointer to its first element and
    ''' Integer to a 32-bit value. The call therefore matches the annotated send_packet.
    ''' </summary>
    <DllImport("NetPtd.dll", EntryPoint:="send_packet3", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function send_packet3(ByVal s_message() As Byte, ByVal size As Integer) As Integer
    End Function
    ''' <summary>
    ''' Default marshaling pins the byte array, so native writes land in r_message directly.
    ''' </summary>
    <DllImport("NetPtd.dll", EntryPoint:="get_data3", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_data3(ByVal r_message() As Byte) As Integer
    End Function
    ''' <summary>
    ''' All five parameters use default marshaling: two array pointers followed by three 32-bit
    ''' integers in this order.
    ''' </summary>
    <DllImport("NetPtd.dll", EntryPoint:="YUV2RGB3", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function YUV2RGB3(ByVal Source() As Byte, ByVal Target() As Byte, ByVal ImageHeight As Integer, ByVal ImageWith As Integer, ByVal lineIndex As Integer) As Integer
    End Function
    <DllImport("NetPtd.dll", EntryPoint:="data_table3", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function data_table3() As Integer
    End Function
    ''' <summary>
    ''' Called with no arguments; the Ansi setting has no effect because nothing here is a string.
    ''' </summary>
    <DllImport("NetPtd.dll", EntryPoint:="close_exit3", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function close_exit3() As Integer
    End Function


    'NetSmt.dll
    <DllImport("NetSmt.dll", EntryPoint:="get_devs_name4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_devs_name4(ByVal name_num As Integer, ByVal ala As Byte()) As Integer
    End Function
    ''' <summary>
    ''' mac_adr is passed as a bare pointer, so the native side cannot tell its length. mode,
    ''' packet_len and out_time are passed by value as 32-bit integers.
    ''' </summary>
    <DllImport("NetSmt.dll", EntryPoint:="open_and_init4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function open_and_init4(<MarshalAs(UnmanagedType.LPArray)> ByVal mac_adr() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal mode As Integer, <MarshalAs(UnmanagedType.I4)> ByVal packet_len As Integer, <MarshalAs(UnmanagedType.I4)> ByVal out_time As Integer) As Integer
    End Function
    <DllImport("NetSmt.dll", EntryPoint:="get_alldevs_num4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_alldevs_num4() As Integer
    End Function
    ''' <summary>
    ''' size must not exceed s_message.Length, since only the pointer crosses the boundary.
    ''' </summary>
    <DllImport("NetSmt.dll", EntryPoint:="send_packet4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function send_packet4(ByVal s_message() As Byte, ByVal size As Integer) As Integer
    End Function
    ''' <summary>
    ''' The caller allocates r_message; whatever the native code writes into it remains after
    ''' return.
    ''' </summary>
    <DllImport("NetSmt.dll", EntryPoint:="get_data4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_data4(ByVal r_message() As Byte) As Integer
    End Function
    ''' <summary>
    ''' Both arrays are pinned for the duration of the call only. The native code must not keep
    ''' either pointer after returning.
    ''' </summary>
    <DllImport("NetSmt.dll", EntryPoint:="YUV2RGB4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function YUV2RGB4(ByVal Source() As Byte, ByVal Target() As Byte, ByVal ImageHeight As Integer, ByVal ImageWith As Integer, ByVal lineIndex As Integer) As Integer
    End Function
    <DllImport("NetSmt.dll", EntryPoint:="data_table4", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function data_table4() As Integer
    End Function
    ''' <summary>
    ''' Returns an Integer; no arguments are marshaled.
    ''' </summary>
    <DllImport("NetSmt.dll", EntryPoint:="close_exit4", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function close_exit4() As Integer
    End Function
    'NetTst.dll
    <DllImport("NetTst.dll", EntryPoint:="get_devs_name5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_devs_name5(ByVal name_num As Integer, ByVal ala As Byte()) As Integer
    End Function
    ''' <summary>
    ''' Same signature as the other open_and_init declarations, bound to NetTst.dll and its own
    ''' suffix.
    ''' </summary>
    <DllImport("NetTst.dll", EntryPoint:="open_and_init5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function open_and_init5(<MarshalAs(UnmanagedType.LPArray)> ByVal mac_adr() As Byte, <MarshalAs(UnmanagedType.I4)> ByVal mode As Integer, <MarshalAs(UnmanagedType.I4)> ByVal packet_len As Integer, <MarshalAs(UnmanagedType.I4)> ByVal out_time As Integer) As Integer
    End Function
    <DllImport("NetTst.dll", EntryPoint:="get_alldevs_num5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_alldevs_num5() As Integer
    End Function
    ''' <summary>
    ''' Only the pointer and the explicit size cross the boundary, so keep size within the array.
    ''' </summary>
    <DllImport("NetTst.dll", EntryPoint:="send_packet5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function send_packet5(ByVal s_message() As Byte, ByVal size As Integer) As Integer
    End Function
    ''' <summary>
    ''' r_message must be preallocated and large enough for the data the native side writes.
    ''' </summary>
    <DllImport("NetTst.dll", EntryPoint:="get_data5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function get_data5(ByVal r_message() As Byte) As Integer
    End Function
    ''' <summary>
    ''' Same layout as YUV2RGB4, with default marshaling: two byte-array pointers, then height,
    ''' width and line index.
    ''' </summary>
    <DllImport("NetTst.dll", EntryPoint:="YUV2RGB5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function YUV2RGB5(ByVal Source() As Byte, ByVal Target() As Byte, ByVal ImageHeight As Integer, ByVal ImageWith As Integer, ByVal lineIndex As Integer) As Integer
    End Function
    <DllImport("NetTst.dll", EntryPoint:="data_table5", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Function data_table5() As Integer
    End Function
    ''' <summary>
    ''' Final entry in the NetTst group; it takes no arguments and returns an Integer.
    ''' </summary>
    <DllImport("NetTst.dll", EntryPoint:="close_exit5", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Function close_exit5() As Integer
    End Function
End Module

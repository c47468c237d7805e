' Lists raw disks on a Windows CE device and copies a chosen range of their sectors into a file.
' Form1_Load finds disk device names either through HKLM\Drivers\Active or through the store
' manager. It then queries each disk's geometry and device type, reads sector 0, and parses the
' filled MBR slots into per-disk arrays. The list and radio-button handlers only read those arrays
' to fill Label3 and ListBox2. Button1 hands control to Dump, which picks a start sector and
' count, checks free space and memory, then loops DISK_IOCTL_READ and WriteFile. obuff and PN are
' shared between the MBR read and ReadPart, so ReadPart must run while obuff still holds the
' sector just read.
Imports System.Runtime.InteropServices

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Const STANDARD_RIGHTS_READ As Integer = &H20000
    Public Const KEY_QUERY_VALUE As Integer = (&H1)
    Public Const KEY_ENUMERATE_SUB_KEYS As Integer = (&H8)
    Public Const KEY_NOTIFY As Integer = (&H10)
    Public Const SYNCHRONIZE As Integer = &H100000
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Const FILE_ATTRIBUTE_READONLY As Integer = &H1
    Const FILE_ATTRIBUTE_HIDDEN As Integer = &H2
    Const FILE_ATTRIBUTE_SYSTEM As Integer = &H4
    Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10
    Const FILE_ATTRIBUTE_ARCHIVE As Integer = &H20
    Const FILE_ATTRIBUTE_INROM As Integer = &H40
    Const FILE_ATTRIBUTE_ENCRYPTED As Integer = &H40
    Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Const FILE_ATTRIBUTE_TEMPORARY As Integer = &H100
    Const FILE_ATTRIBUTE_SPARSE_FILE As Integer = &H200

    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const FILE_DEVICE_DISK As Integer = &H7
    Public Const FILE_DEVICE_DISK_FILE_SYSTEM As Integer = &H8
    Public Const FILE_DEVICE_FILE_SYSTEM As Integer = &H9
    Public Const DISK_IOCTL_GETINFO As Integer = (1)      ' Get Disk Information
    Public Const DISK_IOCTL_SETINFO As Integer = (5)      ' Set Disk Information
    ''' <summary>
    ''' These small codes are passed directly as control codes; every sector read in this form uses
    ''' DISK_IOCTL_READ, not the CTL_CODE-built IOCTL_DISK_READ further down.
    ''' </summary>
    Public Const DISK_IOCTL_READ As Integer = (2)
    Public Const DISK_IOCTL_WRITE As Integer = (3)
    Public Const DISK_IOCTL_GETNAME As Integer = (9)
    Public Const METHOD_BUFFERED As Integer = 0
    Public Const METHOD_IN_DIRECT As Integer = 1
    Public Const METHOD_OUT_DIRECT As Integer = 2
    Public Const METHOD_NEITHER As Integer = 3
    Public Const FILE_ANY_ACCESS As Integer = 0
    Public Const FILE_READ_ACCESS As Integer = (&H1)    ' file & pipe
    Public Const FILE_WRITE_ACCESS As Integer = (&H2)    ' file & pipe
    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Public Const FILE_SHARE_DELETE As Integer = &H4
    Public Const FILE_SHARE_RW As Integer = (FILE_SHARE_READ Or FILE_SHARE_WRITE)
    Public Const FILE_FLAG_WRITE_THROUGH As Int32 = &H80000000
    Public Const CREATE_NEW As Integer = 1
    Public Const CREATE_ALWAYS As Integer = 2
    Public Const OPEN_EXISTING As Integer = 3
    Public Const OPEN_ALWAYS As Integer = 4
    Public Const TRUNCATE_EXISTING As Integer = 5
    Declare Function RegOpenKeyEx Lib "Coredll" Alias "RegOpenKeyExW" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal lpReserved As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Declare Function RegQueryValueEx Lib "Coredll" Alias "RegQueryValueExW" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Declare Function RegCloseKey Lib "Coredll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegEnumKeyEx Lib "Coredll.dll" Alias "RegEnumKeyExW" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByRef lpcbName As Integer, ByVal lpReserved As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByRef lpftLastWriteTime As Integer) As Integer
    Private Declare Function RegQueryInfoKey Lib "coredll.dll" Alias "RegQueryInfoKeyW" (ByVal hKey As Integer, ByVal lpClass As Integer, ByVal lpcbClass As Integer, ByVal lpReserved As Integer, ByRef lpcSubKeys As Integer, ByVal lpcbMaxSubKeyLen As Integer, ByVal lpcbMaxClassLen As Integer, ByVal lpcValues As Integer, ByVal lpcbMaxValueNameLen As Integer, ByVal lpcbMaxValueLen As Integer, ByVal lpcbSecurityDescriptor As Integer, ByVal lpftLastWriteTime As Integer) As Integer
    Public Declare Function DeviceIoControl Lib "coredll.dll" (ByVal hDevice As IntPtr, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer, ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Public Declare Function CreateFile Lib "coredll.dll" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFLagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    Public Declare Function ReadFile Lib "coredll.dll" (ByVal hnd As IntPtr, ByVal pOutBuf() As Byte, ByVal NumberOfBytesRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal Overlapped As IntPtr) As Integer
    ' Define fields and constants for loading openfile dialog parameters
    Private Const OFN_OVERWRITEPROMPT As Integer = &H2
    Private Const OFN_PATHMUSTEXIST As Integer = &H800


    Public Structure OpenFileName
        Public lStructSize As Integer
        Public hwndOwner As IntPtr
        Public hInstance As IntPtr                ' ignored for Win32
        Public lpstrFilter As IntPtr
        Public lpstrCustomFilter As IntPtr               ' ignored for Win32
        Public nMaxCustFilter As Integer                  ' ignored for Win32
        Public nFilterIndex As Integer
        Public lpstrFile As IntPtr
        Public nMaxFile As Integer
        Public lpstrFileTitle As IntPtr
        Public nMaxFileTitle As Integer
        Public lpstrInitialDir As IntPtr
        Public lpstrTitle As IntPtr
        Public Flags As Integer
        Public nFileOffset As Short
        Public nFileExtension As Short
        Public lpstrDefExt As IntPtr
        Public lCustData As Integer                  ' ignored for Win32
        Public lpfnHook As IntPtr           ' ignored for Win32
        Public lpTemplateName As IntPtr  ' ignored for Win32
    End Structure
    Declare Function GetSaveFileNameW Lib "coredll.dll" (ByRef lpofn As OpenFileName) As Boolean
    Declare Function KernelIoControl Lib "coredll" (ByVal ioctl As Integer, ByVal inbuf As IntPtr, ByVal inbufSize As Integer, ByVal oubuf As IntPtr, ByVal obufSize As Integer, ByRef res As Integer) As Boolean
    Public Declare Function CloseHandle Lib "coredll.dll" (ByVal hnd As IntPtr) As Boolean
    Public Declare Function GetDiskFreeSpace Lib "coredll.dll" Alias "GetDiskFreeSpaceExW" (ByVal DirName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Boolean

    Public Structure MEMORYSTATUS
        Public dwLength As Integer
        Public dwMemoryLoad As Integer
        Public dwTotalPhys As Integer
        Public dwAvailPhys As Integer
        Public dwTotalPageFile As Integer
        Public dwAvailPageFile As Integer
        Public dwTotalVirtual As Integer
        Public dwAvailVirtual As Integer
    End Structure
    Declare Sub GlobalMemoryStatus Lib "coredll" (ByRef memstat As MEMORYSTATUS)
    Declare Function MessageBeep Lib "coredll.dll" (ByVal wType As Integer) As Integer

    ''' <summary>
    ''' Six 32-bit fields, 24 bytes in all, matching the output size passed with IOCTL_DISK_GETINFO
    ''' in Form1_Load; only bytes per sector, sectors and total sectors are kept from it.
    ''' </summary>
    Public Structure DISK_INFO
        Public di_total_sectors As Integer
        Public di_bytes_per_sect As Integer
        Public di_cylinders As Integer
        Public di_heads As Integer
        Public di_sectors As Integer
        Public di_flags As Integer
    End Structure

    ''' <summary>
    ''' Holds one decoded 16-byte MBR partition entry; ReadPart overwrites the single shared PN on
    ''' each call, so callers copy start_sect and sectors out before the next call.
    ''' </summary>
    Public Structure Part_Info
        Public csp As Integer
        Public s_head As Integer
        Public s_cylsec As Integer
        Public part_type As Integer
        Public e_head As Integer
        Public e_cylsec As Integer
        Public start_sect As Integer
        Public sectors As Integer
    End Structure

    Structure DEVICE_ID
        Dim dwSize As Integer
        Dim dwPresetIDOffset As Integer
        Dim dwPresetIDBytes As Integer
        Dim dwPlatformIDOffset As Integer
        Dim dwPlatformIDBytes As Integer
    End Structure

    Public Declare Function WriteFile Lib "coredll.dll" (ByVal hnd As IntPtr, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    ''' <summary>
    ''' Filled by FindFirstStore and FindNextStore; only szDeviceName is read back, and it becomes
    ''' the name later passed to CreateFile for that disk.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Public Structure STORAGEINFO
        Public cbSize As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Public szDeviceName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szStoreName As String
        Public dwDeviceClass As Integer
        Public dwDeviceType As Integer
        Public sdi As STORAGEDEVICEINFO
        Public dwDeviceFlags As Integer
        Public snNumSectors As Long
        Public dwBytesPerSector As Integer
        Public snFreeSectors As Long
        Public snBiggestPartCreatable As Long
        Public ftCreated As Long
        Public ftLastModified As Long
        Public dwAttributes As Integer
        Public dwPartitionCount As Integer
        Public dwMountCount As Integer
    End Structure

    ''' <summary>
    ''' Sent and returned through the same unmanaged buffer with IOCTL_DISK_DEVICE_INFO;
    ''' dwDeviceType decides whether a disk is listed, and szProfile is shown in Label3.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Public Structure STORAGEDEVICEINFO
        Dim cbSize As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szProfile As String
        Public dwDeviceClass As Integer
        Public dwDeviceType As Integer
        Public dwDeviceFlags As Integer
    End Structure


    Declare Function FindFirstStore Lib "coredll" (ByRef store As STORAGEINFO) As IntPtr
    Declare Function FindNextStore Lib "coredll" (ByVal hnd As IntPtr, ByRef store As STORAGEINFO) As Boolean
    Declare Function FindCloseStore Lib "coredll" (ByVal hnd As IntPtr) As Boolean
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Public Structure PARTINFO
        Dim cbSize As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPartitionName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szFileSys As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public szVolumeName As String
        Public snNumSectors As Long
        Public ftCreated As Long
        Public ftLastModified As Long
        Public dwAttributes As Integer
        Public bPartType As Byte
    End Structure

    Declare Function FindFirstPartition Lib "coredll" (ByVal hStore As IntPtr, ByRef part As PARTINFO) As IntPtr
    Declare Function FindNextPartition Lib "coredll" (ByVal hnd As IntPtr, ByRef part As PARTINFO) As Boolean
    Declare Function FindClosePartition Lib "coredll" (ByVal hnd As IntPtr) As Boolean
    Declare Function OpenStore Lib "coredll" (ByVal sName As String) As IntPtr

    Public Structure SECIOREQ
        Public sr_flags As Integer
        Public sr_sec As Integer
        Public sr_csecs As Integer
    End Structure

    ''' <summary>
    ''' One scatter-gather segment: the address and byte length of the buffer that a read fills.
    ''' </summary>
    Public Structure SG_BUF
        Public sb_buf As IntPtr
        Public sb_len As Integer
    End Structure
    ''' <summary>
    ''' Sector read request marshaled into unmanaged memory as the input buffer of DISK_IOCTL_READ:
    ''' sr_start is the first sector, sr_num_sec the count, and sr_num_sg stays 1 to match the
    ''' single inline SG_BUF. The shared sg field is rebuilt before each use, first for one-sector
    ''' MBR reads, then for bulk dumps.
    ''' </summary>
    Public Structure SG_REQ
        Public sr_start As Integer
        Public sr_num_sec As Integer
        Public sr_num_sg As Integer
        Public sr_status As Integer
        Public sr_callback As IntPtr
        Public sr_sglist As SG_BUF
    End Structure

    Public access As Integer = GENERIC_READ Or GENERIC_WRITE
    Dim IOCTL_DISK_BASE As Integer = FILE_DEVICE_DISK

    ''' <summary>
    ''' Control codes are built when the form is created; for example IOCTL_DISK_GETINFO is (7
    ''' &lt;&lt; 16) Or (1792 &lt;&lt; 2) = &amp;H71C00.
    ''' </summary>
    Dim IOCTL_DISK_GET_DEVICE_PARAMETERS As Integer = CTL_CODE(IOCTL_DISK_BASE, 128, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_GET_VOLUME_PARAMETERS As Integer = CTL_CODE(IOCTL_DISK_BASE, 129, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_GET_FREE_SPACE As Integer = CTL_CODE(IOCTL_DISK_BASE, 130, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_DEVICE_INFO As Integer = CTL_CODE(IOCTL_DISK_BASE, 1536, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_GETINFO As Integer = CTL_CODE(IOCTL_DISK_BASE, 1792, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_READ As Integer = CTL_CODE(IOCTL_DISK_BASE, 1794, METHOD_BUFFERED, FILE_READ_ACCESS)
    Dim IOCTL_DISK_GETNAME As Integer = CTL_CODE(IOCTL_DISK_BASE, 1800, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_GET_STORAGEID As Integer = CTL_CODE(IOCTL_DISK_BASE, 1801, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Dim IOCTL_DISK_WRITE As Integer = CTL_CODE(IOCTL_DISK_BASE, 1795, METHOD_BUFFERED, FILE_WRITE_ACCESS)
    Dim IOCTL_STORE_FINDFIRST As Integer = CTL_CODE(9, 1, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Const IOCTL_DISK_USER_START As Integer = 2016
    Dim result As Integer
    Dim y As Integer
    Public Const max_path As Integer = 260
    Dim context As IntPtr
    Dim obuff(16) As Byte
    Dim t As Boolean
    Dim t1 As Boolean
    Dim BPS As Integer
    Dim ibuff(16) As Byte
    Dim Key_Read As Integer = &H20019
    Dim errnum As Integer
    Dim y1 As Boolean = False
    Dim pIBuff As IntPtr
    Dim pOBuff As IntPtr
    Dim context0 As IntPtr
    Dim rSize As Integer
    Dim SIOReq As SECIOREQ
    Dim SGB As SG_BUF
    Public sg As SG_REQ
    Dim SDI As STORAGEDEVICEINFO
    Dim PN As Part_Info
    Dim MEM_STAT As MEMORYSTATUS
    Dim OSFN As OpenFileName
    ''' <summary>
    ''' Per-disk tables whose first index (0 to 4) is the disk's position in Stores and whose second
    ''' (0 to 3) is the MBR slot: start sector, sector count and display name of each partition.
    ''' numparts gives how many leading slots are filled.
    ''' </summary>
    Dim ssect(4, 3) As Integer
    Dim nsect(4, 3) As Integer
    Dim numparts(4) As Integer
    Dim PartName(4, 3) As String
    ''' <summary>
    ''' Two size estimates for a whole-disk dump, compared in Dump: the end of the last filled
    ''' MBR partition and the total sectors reported by IOCTL_DISK_GETINFO.
    ''' </summary>
    Public MBR_Sectors As Integer
    Public IOCTL_Sectors As Integer
    Public Form2_Sectors As Integer
    Public Sync As Integer
    Dim di As DISK_INFO
    Dim CE6 As Boolean = False
    ''' <summary>
    ''' Set once a disk or partition has been picked; PartSel is cleared when partition mode refills
    ''' the list, and Dump refuses a partition dump until PartSel is true.
    ''' </summary>
    Dim DiskSel As Boolean = False
    Dim PartSel As Boolean = False
    ''' <summary>
    ''' Per-disk values with five slots, indexed like Stores; Stores itself holds up to eleven
    ''' names, and StoreCount counts how many were found.
    ''' </summary>
    Dim BytesPerSector(4) As Integer
    Dim SI_Sectors(4) As Integer
    Public SI_TotalSectors(4) As Integer
    Dim StoreProfile(4) As String
    Dim DeviceType(4) As Integer
    Dim Stores(10) As String
    Dim StoreCount As Integer = 0

    ''' <summary>
    ''' Builds every per-disk table the rest of the form reads. It finds device names, queries
    ''' geometry and device type for each, lists the ones of type 2, and parses the partition table
    ''' from sector 0 of each listed disk.
    ''' </summary>
    Public Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CE6 = False
        Dim hKey As Integer
        Dim numsubs As Integer
        Dim n As Integer
        Dim m As Integer
        Dim nameLen As Integer = 256

        ' The presence of this file selects the store-manager path in the Else branch; otherwise
        ' the active driver keys are scanned in the registry.
        If Not System.IO.File.Exists("\windows\k.coredll.dll") Then
            If RegOpenKeyEx(HKEY_LOCAL_MACHINE, "Drivers\Active", 0, Nothing, hKey) <> 0 Then
                y = MessageBeep(&H30)
                MsgBox("Cannot open" & vbCrLf & "HKLM\Drivers\Active")
                Me.Close()
            End If

            ' Only the subkey count is requested; every other output argument is passed as
            ' Nothing.
            If RegQueryInfoKey(hKey, Nothing, Nothing, Nothing, numsubs, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) <> 0 Then
                y = MessageBeep(&H30)
                MsgBox("Cannot query active count")
                Me.Close()
            End If

            Dim rn As String
            Dim rvn As String
            Dim aKey As Integer
            Dim valType As Integer
            Dim ret As Integer
            Dim j As Integer

            ' Subkeys are walked from the last index down to 0, so disks land in Stores in reverse
            ' enumeration order.
            For m = numsubs - 1 To 0 Step -1
                rn = ""
                ' The name buffer is a string of 256 NUL characters, so the native call has room
                ' to write the key name into it.
                For n = 0 To nameLen - 1
                    rn = rn & Chr(0)
                Next
                If RegEnumKeyEx(hKey, m, rn, nameLen, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero) <> 0 Then
                    y = MessageBeep(&H30)
                    MsgBox("Reg Read Error")
                    y = RegCloseKey(hKey)
                    Me.Close()
                End If

                If RegOpenKeyEx(hKey, rn, Nothing, Nothing, aKey) <> 0 Then
                    y = MessageBeep(&H30)
                    MsgBox("Reg Read Error")
                    y = RegCloseKey(hKey)
                    Me.Close()
                End If
                rvn = ""
                ' nameLen is passed ByRef, and RegEnumKeyEx overwrote it with the key name length,
                ' so it is reset before the value buffer is sized.
                nameLen = 256
                For j = 0 To nameLen - 1
                    rvn = rvn & Chr(0)
                Next

                ret = RegQueryValueEx(aKey, "Name", 0, valType, rvn, nameLen)
                ' A return of 2 is tolerated: the key is skipped without an error, because only
                ' ret = 0 adds a store below.
                If ret <> 0 And ret <> 2 Then
                    y = MessageBeep(&H30)
                    MsgBox("Reg Value Read Error")
                    ret = RegCloseKey(aKey)
                    ret = RegCloseKey(hKey)
                    Me.Close()
                End If

                If ret = 0 Then
                    ' Only drivers whose Name value starts with DSK are kept as raw disks, and the
                    ' value, without the buffer's trailing NULs, is stored as the device name.
                    If Mid(rvn, 1, 3) = "DSK" Then
                        Stores(StoreCount) = rvn.TrimEnd(Chr(0))
                        StoreCount += 1
                    End If

                End If
                y = RegCloseKey(aKey)

            Next

            y = RegCloseKey(hKey)
        Else        ' CE 6.0
            CE6 = True
            Dim pFinder As IntPtr
            Dim si As STORAGEINFO
            si = New STORAGEINFO
            si.cbSize = Marshal.SizeOf(si)
            pFinder = FindFirstStore(si)
            ' The first store is added only when the find handle is valid; the Do loop then
            ' appends one name per FindNextStore call until it returns False.
            If pFinder <> -1 Then
                Stores(StoreCount) = si.szDeviceName
                StoreCount += 1
            End If
            Do
                If FindNextStore(pFinder, si) = False Then Exit Do
                Stores(StoreCount) = si.szDeviceName
                StoreCount += 1
            Loop
            FindCloseStore(pFinder)
        End If

        Dim hDisk As IntPtr
        Dim pInfo As IntPtr
        Dim i As Integer
        ' For each name, opens the device and reads its geometry into an unmanaged buffer of
        ' DISK_INFO size. Bytes per sector, sectors and total sectors are kept at the same index i
        ' as the name.
        For i = 0 To StoreCount - 1
            hDisk = CreateFile(Stores(i), GENERIC_READ, access, IntPtr.Zero, OPEN_EXISTING, Nothing, IntPtr.Zero)
            pInfo = Marshal.AllocHGlobal(Marshal.SizeOf(di))
            y1 = DeviceIoControl(hDisk, IOCTL_DISK_GETINFO, IntPtr.Zero, 0, pInfo, 24, result, IntPtr.Zero)
            If y1 Then
            Else
                MsgBox("IOCTL_DISK_GETINFO failed")
                Me.Close()
            End If
            di = Marshal.PtrToStructure(pInfo, GetType(DISK_INFO))
            Marshal.FreeHGlobal(pInfo)

            BytesPerSector(i) = di.di_bytes_per_sect
            SI_Sectors(i) = di.di_sectors
            SI_TotalSectors(i) = di.di_total_sectors

            SDI.cbSize = Marshal.SizeOf(SDI)
            pInfo = Marshal.AllocHGlobal(SDI.cbSize)
            Marshal.StructureToPtr(SDI, pInfo, False)
            ' SDI travels in the input buffer, and the driver's answer is read back from that same
            ' buffer, which is why no output buffer is given.
            y1 = DeviceIoControl(hDisk, IOCTL_DISK_DEVICE_INFO, pInfo, SDI.cbSize, IntPtr.Zero, 0, result, IntPtr.Zero)
            SDI = Marshal.PtrToStructure(pInfo, GetType(STORAGEDEVICEINFO))
            Marshal.FreeHGlobal(pInfo)

            DeviceType(i) = SDI.dwDeviceType
            StoreProfile(i) = SDI.szProfile
            y1 = CloseHandle(hDisk)
        Next

        ListBox1.BeginUpdate()
        ' Only stores whose device type is 2 are shown; the selection handlers find the picked
        ' name in Stores to get its index into the per-disk arrays.
        For i = 0 To StoreCount - 1
            If DeviceType(i) = 2 Then
                ListBox1.Items.Add(Stores(i))
            End If
        Next
        ListBox1.EndUpdate()

        ' Prepares a one-sector request at sector 0, reused for each listed disk; only the buffer
        ' address and length change from disk to disk.
        sg.sr_start = 0
        sg.sr_num_sec = 1
        sg.sr_num_sg = 1
        sg.sr_status = 0
        sg.sr_callback = IntPtr.Zero
        For i = 0 To StoreCount - 1
            If DeviceType(i) = 2 Then
                Dim rSize As Integer = Marshal.SizeOf(sg)
                Dim pIBuff As IntPtr = Marshal.AllocHGlobal(rSize)

                ' obuff gets BytesPerSector + 1 bytes (indices 0 to BytesPerSector), for example
                ' 513 for 512-byte sectors, which covers the 512 bytes ReadPart parses.
                ReDim obuff(0 To BytesPerSector(i))
                Dim objHandle As GCHandle = GCHandle.Alloc(obuff, GCHandleType.Pinned)
                pOBuff = objHandle.AddrOfPinnedObject()

                sg.sr_sglist.sb_buf = pOBuff
                sg.sr_sglist.sb_len = BytesPerSector(i)

                '
                ' retrieve the MBR
                '
                Marshal.StructureToPtr(sg, pIBuff, False)
                hDisk = CreateFile(Stores(i), GENERIC_READ, access, IntPtr.Zero, OPEN_EXISTING, Nothing, IntPtr.Zero)
                ' sg was copied into pIBuff first because the driver reads the request from
                ' unmanaged memory; on success obuff holds sector 0.
                y1 = DeviceIoControl(hDisk, DISK_IOCTL_READ, pIBuff, rSize, IntPtr.Zero, 0, result, IntPtr.Zero)
                If Not y1 Then
                    MsgBox("Cannot read MBR")
                    y1 = CloseHandle(hDisk)
                    Marshal.FreeHGlobal(pIBuff)
                    objHandle.Free()
                    Me.Close()
                    Exit Sub
                End If
                y1 = CloseHandle(hDisk)
                Marshal.FreeHGlobal(pIBuff)
                objHandle.Free()
                '
                ' read the partitions
                '

                Dim z As Integer
                numparts(i) = 0
                ' Scans the four MBR slots in order and stops at the first empty one. numparts
                ' therefore counts only the filled slots before any gap: slots 0 and 1 used with
                ' slot 2 empty gives 2, even if slot 3 is used.
                For z = 0 To 3
                    If ReadPart(Stores(i), z) = False Then
                        Exit For
                    End If
                    ' Str(z) puts a leading space before the digit, which Trim removes, giving
                    ' names Part00 to Part03.
                    PartName(i, z) = "Part0" & Trim(Str(z))
                    ssect(i, z) = PN.start_sect
                    nsect(i, z) = PN.sectors
                    numparts(i) += 1
                Next
            End If
        Next

        ' Selecting index 0 fires ListBox1_SelectedIndexChanged, which enables the dump controls
        ' and fills Label3.
        If ListBox1.Items.Count <> 0 Then ListBox1.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Decodes MBR slot partnum from the sector already in obuff into PN, and returns False for an
    ''' empty slot (type byte 0). Entries start at byte 446 and are 16 bytes apart, so slot 2 begins
    ''' at 478. Multi-byte fields are little-endian: start-sector bytes 00 08 00 00 give 0 + 256 * 8
    ''' = 2048.
    ''' </summary>
    Private Function ReadPart(ByVal dsk As String, ByVal partnum As Integer) As Boolean
        Dim m As Integer
        m = 446 + partnum * 16
        PN.part_type = obuff(m + 4)
        If PN.part_type = 0 Then
            Return (False)
        End If
        PN.csp = obuff(m)
        PN.s_head = obuff(m + 1)
        PN.s_cylsec = obuff(m + 2) + 256 * obuff(m + 3)
        PN.e_head = obuff(m + 5)
        PN.e_cylsec = obuff(m + 6) + 256 * obuff(m + 7)
        PN.start_sect = obuff(m + 8) + 256 * obuff(m + 9) + 65536 * obuff(m + 10) + 16777216 * obuff(m + 11)
        PN.sectors = obuff(m + 12) + 256 * obuff(m + 13) + 65536 * obuff(m + 14) + 16777216 * obuff(m + 15)

        Return (True)
    End Function


    ''' <summary>
    ''' Packs device type into bits 16 and up, access into bits 14 and 15, function into bits 2 to
    ''' 13 and method into bits 0 and 1. For example IOCTL_DISK_READ = (7 &lt;&lt; 16) Or (1
    ''' &lt;&lt; 14) Or (1794 &lt;&lt; 2) Or 0 = &amp;H75C08.
    ''' </summary>
    Function CTL_CODE(ByVal DeviceType, ByVal Func, ByVal Method, ByVal access) As Integer
        CTL_CODE = (DeviceType << 16) Or (access << 14) Or (Func << 2) Or Method
    End Function

    ''' <summary>
    ''' Runs one dump for the disk selected in ListBox1. The checked radio button sets rdsectst
    ''' (sectors to copy), a default file name, MBRlen (bytes) and MBRstartsector. After the save
    ''' dialog it checks free space and available memory, sizes the buffer, and copies in chunks of
    ''' wSize sectors. Each failed check after the dialog disposes the form.
    ''' </summary>
    Private Sub Dump()
        Dim ofilex As String
        Dim bufx(255) As Char
        Dim answer As Integer
        Dim rdsectst As Integer
        Dim MBRlen As Long = 0
        Dim MBRstartsector As Integer = 0
        Dim mlen As Integer
        Dim pCounter As Integer
        Dim wSize As Integer
        Dim mylen As Integer
        Dim i As Integer
        Dim zfree As Long
        Dim ztot As Long
        Dim zztot As Long
        Dim root As String = ""
        Dim dname As String = ""
        Dim hFile As IntPtr
        Dim hDisk As IntPtr
        Dim rSize As Integer
        Dim pIBuff As IntPtr
        Dim dsk As Integer = Array.IndexOf(Stores, ListBox1.SelectedItem)
        Dim part As Integer = ListBox2.SelectedIndex

        If RadioButton1.Checked = True Then
            ' The MBR size is the end of the last filled slot, start plus count: a last partition
            ' at &H800 with &H3F800 sectors gives &H40000. When this differs from the IOCTL total
            ' the user chooses, and a Yes answer picks the MBR value.
            If numparts(dsk) > 0 Then MBR_Sectors = ssect(dsk, numparts(dsk) - 1) + nsect(dsk, numparts(dsk) - 1) Else MBR_Sectors = SI_TotalSectors(dsk)
            IOCTL_Sectors = SI_TotalSectors(dsk)

            If IOCTL_Sectors <> MBR_Sectors Then
                answer = MsgBox("Size from IOCTL: 0x" & Hex(IOCTL_Sectors) & " sectors" & vbCrLf & "Size from MBR:    0x" & Hex(MBR_Sectors) & " sectors" & vbCrLf & "Do you want to use MBR size?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "NAND size mismatch")
                If answer = MsgBoxResult.Yes Then
                    rdsectst = MBR_Sectors
                Else
                    rdsectst = IOCTL_Sectors
                End If
            Else
                rdsectst = SI_TotalSectors(dsk)
            End If
            bufx = "Dump.bin"
        End If

        If RadioButton2.Checked = True Then
            If PartSel = False Then
                y = MessageBeep(&H30)
                MsgBox("Please select a partition", , )
                Exit Sub
            End If
            ' A partition dump copies exactly that slot's sector count, starting at the slot's
            ' start sector, which is set below.
            rdsectst = nsect(dsk, part)

            bufx = (ListBox2.SelectedItem.ToString & ".bin")
        End If

        If RadioButton3.Checked = True Then
            ' The hidden area is every sector before the first partition, so its count equals slot
            ' 0's start sector as read from sector 0.
            rdsectst = ssect(dsk, 0)
            bufx = "Hidden.bin"
        End If
        SaveFileDialog1.FileName = bufx
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If
        ' Waits a second and repaints the form after the dialog closes, before the copy loop runs
        ' on the UI thread.
        Threading.Thread.Sleep(1000)

        '
        ' use the biggest practical buffer.
        '
        Me.Update()
        ofilex = SaveFileDialog1.FileName
        ' MBRlen is the dump size in bytes, and MBRstartsector is the first sector read. A hidden
        ' area before &H800 on a 512-byte-sector disk is 512 * &H800 = &H100000 bytes read from
        ' sector 0.
        If RadioButton1.Checked Then
            MBRlen = CLng(BytesPerSector(dsk)) * rdsectst
            MBRstartsector = 0
        End If
        If RadioButton2.Checked Then
            MBRlen = CLng(BytesPerSector(dsk)) * nsect(dsk, part)
            MBRstartsector = ssect(dsk, part)
        End If
        If RadioButton3.Checked Then
            MBRlen = CLng(BytesPerSector(dsk)) * ssect(dsk, 0)
            MBRstartsector = 0
        End If


        ' need to check the partition size against the available size.
        For i = Len(ofilex) To 1 Step -1
            ' Walks back to the last backslash so that root is the destination folder with its
            ' trailing separator: \Temp\Dump.bin gives \Temp\, which is the path GetDiskFreeSpace
            ' is queried for.
            If Mid(ofilex, i, 1) = "\" Then
                root = Mid(ofilex, 1, i)
                Exit For
            End If
        Next
        If GetDiskFreeSpace(root, zfree, ztot, zztot) = False Then
            y = MessageBeep(&H30)
            MsgBox("GetDiskFreeSpace failed")
            Me.Dispose()
            Exit Sub
        End If

        ' zfree is the free byte count available to the caller; the dump is refused when its byte
        ' length exceeds it.
        If MBRlen > zfree Then
            y = MessageBeep(&H30)
            MsgBox("Insufficient space" & vbCrLf & "on destination disk!")
            Me.Dispose()
            Exit Sub
        End If

        '
        ' read and use a buffer size up to 1 megabyte.  Some SD controllers, notably
        ' texas instruments omap1510 controller used by ipaq 3970, do not work well
        ' with buffers larger or equal to 2 megs.  (Only 48 bytes are read. BAD!) In addition,
        ' trying to allocate a 2 meg buffer will seriously cripple the ipaq, limiting the
        ' number of programs that can run at the same time.  For this reason, some IPAQs
        ' will not support the 2meg->nk.bin conversion.  The new ipaq, 4150, will be able
        ' to support the larger buffer.  In any case, we must allocate the largest possible
        ' buffer depending on the size of the NAND flash, SD card, or partition that we are dumping.
        ' The 1090 model, for example, has a 128M flash.  It will not support a 1 meg buffer.
        '

        GlobalMemoryStatus(MEM_STAT)
        ' Picks the largest of 16, 256, 4 KB, 64 KB and 1 MB that divides MBRlen exactly, so whole
        ' buffers cover the dump with no remainder. &H1F800 leaves &H800 under the &HFFF mask but
        ' nothing under &HFF, giving 256; &H100000 gives 1048576. A length that is not a multiple
        ' of 16 leaves mlen at 0.
        mlen = 0
        If (MBRlen And &HF) = 0 Then mlen = 16
        If (MBRlen And &HFF) = 0 Then mlen = 256
        If (MBRlen And &HFFF) = 0 Then mlen = 4096
        If (MBRlen And &HFFFF) = 0 Then mlen = 65536
        If (MBRlen And &HFFFFF) = 0 Then mlen = 1048576
        ' The buffer must fit within half of the reported available virtual memory, or the dump
        ' stops here.
        If (MEM_STAT.dwAvailVirtual / 2) < mlen Then
            y = MessageBeep(&H30)
            MsgBox("Please allocate more memory")
            Me.Dispose()
            Exit Sub
        End If
        ' obuff is re-created with mlen + 1 bytes, but never less than one sector and a byte,
        ' replacing the MBR sector buffer; after this point ReadPart no longer sees sector 0.
        ReDim obuff(0 To Math.Max(mlen, BytesPerSector(dsk)))
        Dim objHandle As GCHandle = GCHandle.Alloc(obuff, GCHandleType.Pinned)
        pOBuff = objHandle.AddrOfPinnedObject()

        ' wSize is the number of sectors per read. Assigning the quotient to an Integer rounds it,
        ' so the extra byte drops out: 1048577 / 512 rounds to 2048, and mylen becomes 1048576.
        wSize = obuff.Length / BytesPerSector(dsk)

        rSize = Marshal.SizeOf(sg)
        pIBuff = Marshal.AllocHGlobal(rSize)

        mylen = wSize * BytesPerSector(dsk)
        ' sg now describes a bulk read of wSize sectors into the same address for every chunk;
        ' only sr_start changes inside the loop.
        sg.sr_start = 0
        sg.sr_num_sec = wSize
        sg.sr_num_sg = 1
        sg.sr_status = 0
        sg.sr_callback = IntPtr.Zero
        sg.sr_sglist.sb_buf = pOBuff
        sg.sr_sglist.sb_len = mylen

        ' ready to try

        Try
            ' The output file is opened with no sharing and CREATE_ALWAYS, so an existing file of
            ' that name is replaced; the disk is opened for reading only.
            hFile = CreateFile(ofilex, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, CREATE_ALWAYS, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
            hDisk = CreateFile(Stores(dsk), GENERIC_READ, access, IntPtr.Zero, OPEN_EXISTING, Nothing, IntPtr.Zero)
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = rdsectst - 1         ' reset this
            ProgressBar1.Visible = True

            ' Each pass reads wSize sectors starting at pCounter + MBRstartsector and writes all
            ' mylen bytes, so the file grows by one full chunk per pass: &H40000 sectors in chunks
            ' of 2048 take 128 passes. pCounter never exceeds rdsectst - 1, so the progress value
            ' stays within the bar's range. A failed read or short write ends the dump in the Catch.
            For pCounter = 0 To (rdsectst - 1) Step wSize
                sg.sr_start = pCounter + MBRstartsector
                Marshal.StructureToPtr(sg, pIBuff, False)
                y1 = DeviceIoControl(hDisk, DISK_IOCTL_READ, pIBuff, rSize, IntPtr.Zero, 0, result, IntPtr.Zero)
                If Not y1 Then Throw New IO.IOException("DISK_IOCTL_READ failed")
                y1 = WriteFile(hFile, pOBuff, mylen, result, IntPtr.Zero)
                If Not y1 Or result <> mylen Then Throw New IO.IOException("WriteFile failed")
                ProgressBar1.Value = pCounter
            Next
            Marshal.FreeHGlobal(pIBuff)
            objHandle.Free()
            y1 = CloseHandle(hDisk)
            y1 = CloseHandle(hFile)

            ' After a completed loop, the form is closed, so each run of the program makes a
            ' single dump.
            ProgressBar1.Visible = False
            y = MessageBeep(&H30)
            MsgBox("Done")
            Me.Close()
        Catch ex As System.Exception
            MsgBox("Error " + ex.ToString)
            Me.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' The only path that starts a dump; the checked radio button and the two list selections
    ''' decide what Dump copies.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dump()
    End Sub

    ''' <summary>
    ''' Enables the three dump modes and the dump button once any disk is picked. It shows the name,
    ''' profile, sector size and total sectors in hex, so 512 bytes per sector appears as 0x200.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim dsk As Integer = Array.IndexOf(Stores, ListBox1.SelectedItem)
        RadioButton1.Enabled = True
        RadioButton2.Enabled = True
        RadioButton3.Enabled = True
        Button1.Enabled = True
        DiskSel = True
        Label3.Text = Stores(dsk) & " (" & StoreProfile(dsk) & ")   0x" & Hex(BytesPerSector(dsk)) & " Bytes/Sector" & vbCrLf & "Total Sectors: 0x" & Hex(SI_TotalSectors(dsk)) & vbCrLf
        Label3.Update()
    End Sub


    ''' <summary>
    ''' Adds the picked partition's start sector and size to the disk details; PartSel becomes true
    ''' here, and Dump checks it before a partition dump.
    ''' </summary>
    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        Dim dsk As Integer = Array.IndexOf(Stores, ListBox1.SelectedItem)
        Dim part As Integer = ListBox2.SelectedIndex
        PartSel = True
        Label3.Text = ListBox1.SelectedItem.ToString & " (" & StoreProfile(dsk) & ")  0x" & Hex(BytesPerSector(dsk)) & " Bytes/Sector" & vbCrLf & "Total Sectors: 0x" & Hex(SI_TotalSectors(dsk)) & vbCrLf & ListBox2.SelectedItem.ToString & vbCrLf & "Starting sect: 0x" & Hex(ssect(dsk, part)) & vbCrLf & "Partition Size:0x" & Hex(nsect(dsk, part)) & " sectors"
    End Sub

    ''' <summary>
    ''' Whole-disk mode hides the partition list; the label is refreshed only after a disk has been
    ''' chosen.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        Dim dsk As Integer
        If RadioButton1.Checked Then
            Label2.Visible = False
            Label2.Enabled = False
            ListBox2.Enabled = False
            ListBox2.Visible = False
            If DiskSel Then
                dsk = Array.IndexOf(Stores, ListBox1.SelectedItem)
                Label3.Text = ListBox1.SelectedItem.ToString & " (" & StoreProfile(dsk) & ")  0x" & Hex(BytesPerSector(dsk)) & " Bytes/Sector" & vbCrLf & "Total Sectors: 0x" & Hex(SI_TotalSectors(dsk)) & vbCrLf
            End If

        End If
    End Sub

    ''' <summary>
    ''' Partition mode refills ListBox2 with the names of the selected disk's filled slots and shows
    ''' the list, so a partition is picked anew each time.
    ''' </summary>
    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        Dim dsk As Integer
        Dim i As Integer
        If RadioButton2.Checked = True Then
            Label2.Visible = True
            Label2.Enabled = True
            ListBox2.Enabled = True
            dsk = Array.IndexOf(Stores, ListBox1.SelectedItem)
            ListBox2.BeginUpdate()
            ListBox2.Items.Clear()
            PartSel = False
            For i = 0 To numparts(dsk) - 1
                ListBox2.Items.Add(PartName(dsk, i))
            Next
            ListBox2.EndUpdate()
            ListBox2.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Hidden-area mode hides the partition list and shows the count of sectors before the first
    ''' partition, which is slot 0's start sector. The label is rewritten whether or not the button
    ''' became checked, because that code sits outside the If.
    ''' </summary>
    Private Sub RadioButton3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged
        Dim dsk As Integer
        If RadioButton3.Checked = True Then
            Label2.Visible = False
            Label2.Enabled = False
            ListBox2.Enabled = False
            ListBox2.Visible = False
        End If
        dsk = Array.IndexOf(Stores, ListBox1.SelectedItem)
        Label3.Text = Stores(dsk) & " (" & StoreProfile(dsk) & ")  0x" & Hex(BytesPerSector(dsk)) & " Bytes/Sector" & vbCrLf & "Total Sectors: 0x" & Hex(SI_TotalSectors(dsk)) & vbCrLf & vbCrLf & "Hidden sectors: 0x" & Hex(ssect(dsk, 0))
    End Sub


End Class

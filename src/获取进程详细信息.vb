' Finds the base address of a module loaded in a given process. GetProcessModuleHandle takes a
' Toolhelp module snapshot for the process ID and walks its entries with Module32First and
' Module32Next. It returns the modBaseAddr of the first entry when no name is given, or of the
' first entry whose name matches. Trim0 cuts each module name at its first null character before
' the comparison. The result is 0 when the snapshot fails or no module matches.
Imports System.Runtime.InteropServices
Module 获取进程详细信息
    Structure MODULEENTRY32
        Public dwSize As Integer
        Public th32ModuleID As Integer '  这个模块在其中上下文中的ID
        Public th32ProcessID As Integer ' 拥有这个模块的进程的ID
        Public GlblcntUsage As Integer ' 这个模块在全部范围内的使用计数
        Public ProccntUsage As Integer ' 这个模块在相关的进程内的使用计数
        Public modBaseAddr As IntPtr ' 模块在拥有这个模块的进程的地址空间中的基地址
        Public modBaseSize As Integer ' 这个模块占据的内存的字节数
        Public hModule As IntPtr ' 拥有这个模块的进程中的这个模块的句柄
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public szModule As String ' 模块名
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szExePath As String ' 模块路径 
    End Structure

    Structure PROCESSENTRY32
        Public dwSize As Integer
        Public cntusage As Integer '  这个进程的使用计数
        Public th32ProcessID As Integer ' 进程ID
        Public th32DefaultHeapID As Long ' 进程默认的堆ID
        Public th32ModuleID As Integer ' ModuleID
        Public cntThreads As Integer ' 本进程启用的线程数量
        Public th32ParentProcessID As Integer ' 父进程ID
        Public pcPriClassBase As Long ' 已分配给本进程创建的任何线程的基本优先级
        Public dwFlags As Integer '保留
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szExeFile As String '本进程的程序名称
    End Structure

    Public Const TH32CS_SNAPmodule As Int32 = &H8
    Public Const PROCESS_QUERY_INFORMATION As Int32 = 1024
    Public Const PROCESS_VM_READ As Int32 = 16
    Public Const STANDARD_RIGHTS_REQUIRED As Int32 = 983040
    Public Const SYNCHRONIZE As Int32 = 1048576
    Public Const PROCESS_ALL_ACCESS As Int32 = STANDARD_RIGHTS_REQUIRED + SYNCHRONIZE + &HFFF

    Public Declare Function CreateToolhelp32Snapshot Lib "kernel32" (ByVal dwFlags As Int32, ByVal th32ProcessID As Int32) As Int32 ' 定位进程BASE
    Public Declare Function Module32First Lib "kernel32" Alias "Module32First" (ByVal hSnapShot As Int32, ByRef lppe As MODULEENTRY32) As Int32
    Public Declare Function Module32Next Lib "kernel32" Alias "Module32Next" (ByVal hSnapShot As Int32, ByRef lppe As MODULEENTRY32) As Int32
    Public Declare Function OpenProcess Lib "kernel32.dll" Alias "OpenProcess" (ByVal dwDesiredAccess As Int32, ByVal bInheritHandle As Int32, ByVal dwProcessId As Int32) As Int32
    Public Declare Function CloseHandle Lib "kernel32.dll" Alias "CloseHandle" (ByVal hObject As Int32) As Int32
    Public Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Int64, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpProcName As String) As Int64
    ''' <summary>
    ''' An empty ModuleName (the default) selects the first module in the snapshot instead of
    ''' searching by name.
    ''' </summary>
    Public Function GetProcessModuleHandle(PID As Int32, Optional ModuleName As String = "") As Int64
        Dim ModuleCount As Int32
        Dim hSnapShot As Int32
        Dim ts As PROCESSENTRY32
        Dim MoudInfo As MODULEENTRY32
        ts = New PROCESSENTRY32
        MoudInfo = New MODULEENTRY32
        ts.dwSize = Marshal.SizeOf(GetType(PROCESSENTRY32))
        ' Flag &H8 requests module entries for PID only; a failed snapshot gives a value that is
        ' not positive, so enumeration is skipped.
        hSnapShot = CreateToolhelp32Snapshot(TH32CS_SNAPmodule, PID)
        If hSnapShot > 0 Then
            MoudInfo.dwSize = Marshal.SizeOf(GetType(MODULEENTRY32)) ' 必须在使用结构前赋此值，用于版本兼容
            If Module32First(hSnapShot, MoudInfo) Then
                Do
                    Dim ttModuleName As String
                    ' Only the text before the first null takes part in the comparison.
                    ttModuleName = Trim0(MoudInfo.szModule)
                    If ModuleName = "" Then
                        ' The IntPtr base address is widened to the Int64 result, and the snapshot
                        ' handle is closed before every early return.
                        GetProcessModuleHandle = MoudInfo.modBaseAddr
                        CloseHandle(hSnapShot)
                        Exit Function
                    Else
                        ' UCase on both sides makes the match case-insensitive, so "KERNEL32.DLL"
                        ' matches "kernel32.dll".
                        If UCase(ttModuleName) = UCase(ModuleName) Then
                            GetProcessModuleHandle = MoudInfo.modBaseAddr
                            CloseHandle(hSnapShot)
                            Exit Function
                        End If
                    End If
                    ModuleCount = ModuleCount + 1
                Loop While Module32Next(hSnapShot, MoudInfo)
            End If
        End If
        ' Reached when the snapshot failed or no entry matched, so 0 means not found.
        CloseHandle(hSnapShot)
        GetProcessModuleHandle = 0 ' 异常
    End Function

    Public Function Trim0(ByVal MyStr As String) As String
        Dim L As Int32
        ' InStr is 1-based: for "abc" & Chr(0) & "x", L is 4 and Left returns "abc". L of 0 (no
        ' null) or 1 (leading null) returns the input unchanged.
        L = InStr(MyStr, Chr(0))
        If L >= 2 Then
            Trim0 = Left(MyStr, L - 1)
        Else
            Trim0 = MyStr
        End If
    End Function

End Module

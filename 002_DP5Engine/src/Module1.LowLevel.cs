/*
 * Collects the engine's native imports and static helpers in one partial class: module start-up
 * and unload bookkeeping, a reference-counted process lock, at-exit lists, BSTR and VARIANT
 * reference handling, MBR record tests, FAT cluster arithmetic and entry checks, and NTFS
 * data-run, index and attribute parsing. Much of it shares static state, such as lastErrorMessage,
 * openFile, driveHandle and the data-run cursor. File and device helpers store an error text and
 * then throw typed exceptions. Some helpers need earlier calls: initNTFSScannerLocal and
 * initDataRunProcessing before dataFromDataRuns, and fileOpen before fileRead or fileWrite.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

internal partial class Module1
{
    /// <summary>
    /// FixedAddressValueType keeps each of these statics at one address, so native code can hold
    /// pointers to them. This flag is set to 1 by the first DomainUnload that gets through its
    /// Interlocked.Exchange, which makes the unload work run at most once.
    /// </summary>
    [FixedAddressValueType]
    internal static int uninitialized;

    [FixedAddressValueType]
    internal static Progress.State initializedVtables;

    [FixedAddressValueType]
    internal static bool isDefaultDomain;

    [FixedAddressValueType]
    internal static Progress.State initializedNative;

    /// <summary>
    /// DomainUnload does nothing while this is 0, and ResetInitialized puts it back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int initialized;

    [FixedAddressValueType]
    internal static Progress.State initializedPerProcess;

    [FixedAddressValueType]
    internal static Progress.State initializedPerAppDomain;

    /// <summary>
    /// Size of the app-domain exit list in entries. _initatexit_app_domain sets it to 32 and makes
    /// the begin and end pointers equal, which marks the list as empty.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;

    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_app_domain;

    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Holds a GCHandle as a raw pointer. GetLockHandle turns it back into a GCHandle and treats
    /// null as no lock.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe void* lockHandle;

    /// <summary>
    /// Counts outstanding AllocateLock calls. The lock object is destroyed when the count falls
    /// back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int lockRefCount;

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _getFiberPtrId();

    /// <summary>
    /// Every DllImport here sets SetLastError, so Marshal.GetLastWin32Error gives the code left by
    /// the latest imported call; fileWrite reads it after fwrite.
    /// </summary>
    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _amsg_exit(int value);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void __security_init_cookie();

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void Sleep(uint value);

    [DllImport("System", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void ThrowModuleLoadException(string str, Exception ex);

    [DllImport("System", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void ThrowModuleLoadException(string str);

    [DllImport("System", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void bmx();

    [DllImport("System", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void ThrowNestedModuleLoadException(Exception ex1, Exception ex2);

    [DllImport("System.Core", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void AddDomainUnloadHandler(EventHandler value);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _cexit();

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void terminate();

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.locale.facet* bnb(std.locale.facet* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.basic_string* bnc(std.basic_string* obj, std.basic_string* other);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bnd(std.basic_string* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* c_str(std.basic_string* obj);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* @new(uint size);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void delete(void* ptr);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void deleteArray(void* ptr);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _lock(int obj);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _unlock(int obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.exception* bni(std.exception* obj, std.exception* other);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bnj(std.exception* obj);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void abort();

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _encode_pointer(void* ptr);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _decode_pointer(void* ptr);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _encoded_null();

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* arg1_);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.dm* bnk(std.dm* obj, std.dm* other);

    [DllImport("ADVAPI32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int RegSetValueExW(HKEY__* hKey, char* lpValueName, uint Reserved, uint dwType, byte* lpData, uint cbData);

    [DllImport("ADVAPI32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int RegCloseKey(HKEY__* hKey);

    [DllImport("combase", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int CoInitializeEx(void* pvReserved, uint dwCoInit);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void SysFreeString(char* bstrString);

    [DllImport("ADVAPI32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int RegOpenKeyExW(HKEY__* hKey, char* lpSubKey, uint ulOptions, uint samDesired, HKEY__** phkResult);

    [DllImport("SHELL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe HINSTANCE__* ShellExecuteW(HWND__* hwnd, char* lpOperation, char* lpFile, char* lpParameters, char* lpDirectory, int nShowCmd);

    [DllImport("SHELL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint SHGetFileInfoW(char* pszPath, uint dwFileAttributes, _SHFILEINFOW* psfi, uint cbFileInfo, uint uFlags);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _com_issue_error(int hr);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memset(void* dest, int c, uint count);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe char* ConvertStringToBSTR(sbyte* pachName);

    [DllImport("ADVAPI32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int RegQueryValueExW(HKEY__* hKey, char* lpValueName, uint* lpReserved, uint* lpType, byte* lpData, uint* lpcbData);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void VariantInit(tagVARIANT* pvarg);

    [DllImport("ADVAPI32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int RegCreateKeyExW(HKEY__* hKey, char* lpSubKey, uint Reserved, char* lpClass, uint dwOptions, uint samDesired, _SECURITY_ATTRIBUTES* lpSecurityAttributes, HKEY__** phkResult, uint* lpdwDisposition);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* GetProcessHeap();

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int VariantCopy(tagVARIANT* pvargDest, tagVARIANT* pvargSrc);

    /// <summary>
    /// Memory from malloc and realloc is released with free from the same library. stringToWChar,
    /// stringToCCharArray, getAnyNameString, unpackDataRuns, mapIndexEntry and the attribute
    /// mappers hand such buffers to their callers, who then own them.
    /// </summary>
    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* malloc(uint size);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int HeapFree(void* hHeap, uint dwFlags, void* lpMem);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void free(void* ptr);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int InterlockedDecrement(int* lpAddend);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int InterlockedIncrement(int* lpAddend);

    [DllImport("combase", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void CoUninitialize();

    [DllImport("OLE32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int CoSetProxyBlanket(IUnknown* pProxy, uint dwAuthnSvc, uint dwAuthzSvc, char* pServerPrincName, uint dwAuthnLevel, uint dwImpLevel, void* pAuthInfo, uint dwCapabilities);

    [DllImport("OLE32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int CoCreateInstance(_GUID* rclsid, IUnknown* pUnkOuter, uint dwClsContext, _GUID* riid, void** ppv);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int VariantClear(tagVARIANT* pvarg);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* bnm(std.exception* obj);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe char* SysAllocString(char* bstrString);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int __CxxQueryExceptionSize();

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __CxxDetectRethrow(void* ppExcepObj);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SafeArrayGetUBound(tagSAFEARRAY* psa, uint nDim, int* plUbound);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SafeArrayUnaccessData(tagSAFEARRAY* psa);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void __CxxUnregisterExceptionObject(void* pExcepObj, int _Frame_cloned);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __CxxExceptionFilter(void* ppExcepRec, void* pRN, int dwFrameInfo, void* pDC);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint SafeArrayGetDim(tagSAFEARRAY* psa);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __CxxRegisterExceptionObject(void* pExcepObj, void* pRN);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SafeArrayAccessData(tagSAFEARRAY* psa, void** ppvData);

    [DllImport("OLEAUT32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SafeArrayGetLBound(tagSAFEARRAY* psa, uint nDim, int* plLbound);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* realloc(void* ptr, uint size);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint wcslen(char* str);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memcpy(void* dest, void* src, uint count);

    /// <summary>
    /// Bound under another name through EntryPoint so that the managed memchr helper further down
    /// can wrap it.
    /// </summary>
    [DllImport("ntdll", EntryPoint = "memchr", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* constMemchr(void* buf, int val, uint size);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* LocalFree(void* hMem);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int CloseHandle(void* hObject);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int fclose(_iobuf* _File);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint fwrite(void* _Str, uint _Size, uint _Count, _iobuf* _File);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int ferror(_iobuf* _File);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint _getdiskfree(uint _Drive, _diskfree_t* _DiskInfo);

    /// <summary>
    /// closeDevice reads this straight after a failed CloseHandle, before another call can change
    /// the code.
    /// </summary>
    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern uint GetLastError();

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint fread(void* _DstBuf, uint _ElementSize, uint _Count, _iobuf* _File);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* CreateFileW(char* lpFileName, uint dwDesiredAccess, uint dwShareMode, _SECURITY_ATTRIBUTES* lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, void* hTemplateFile);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int ReadFile(void* hFile, void* lpBuffer, uint nNumberOfBytesToRead, uint* lpNumberOfBytesRead, _OVERLAPPED* lpOverlapped);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FormatMessageW(uint dwFlags, void* lpSource, uint dwMessageId, uint dwLanguageId, char* lpBuffer, uint nSize, sbyte** Arguments);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int* _errno();

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int WriteFile(void* hFile, void* lpBuffer, uint nNumberOfBytesToWrite, uint* lpNumberOfBytesWritten, _OVERLAPPED* lpOverlapped);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe char* _wcserror(int _ErrMsgNum);

    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SetFilePointerEx(void* hFile, _LARGE_INTEGER liDistanceToMove, _LARGE_INTEGER* lpNewFilePointer, uint dwMoveMethod);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int feof(_iobuf* _File);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int _wfopen_s(_iobuf** _File, char* _Filename, char* _Mode);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int abs(int _X);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int wcscmp(char* _Str1, char* _Str2);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint bno(char* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    public static extern unsafe bool bnp(ushort* a, ushort* b);

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern ushort bnq();

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint bnr(std.locale.id* loc);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bns(std.locale.facet* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bnt(std.locale* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.locale.facet* bnu(std.locale* obj, uint id);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U2)]
    public static extern unsafe char bnv(std.ag* a, sbyte b);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint bnw(std.locale.facet** vec, std.locale* loc);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    public static extern unsafe bool bnx(std.ios_base* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int bny(std.ios_base* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int bnz(std.ios_base* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int bnz(std.ios_base* obj, int n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.locale* boa(std.ios_base* obj, std.locale* other);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* bob(std.ap* arg1_);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* boc(std.yh* obj, uint n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bod(std.yh* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void boe(std.aq* obj, int le_errno, [MarshalAs(UnmanagedType.U1)] bool addexcept);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ar* bof(std.aq* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* bog(std.ap* obj, ushort n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* bog(std.ap* obj, int n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* bog(std.ap* obj, uint n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* bog(std.ap* obj, long n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* bog(std.ap* obj, ulong n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* boh(std.ap* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.yh* boi(std.yh* obj, char* src, int dstsize, int streamsize, int n);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void boj(std.yh* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe ushort bok(std.ar* obj, [MarshalAs(UnmanagedType.U2)] char arg2);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bol(std.ar* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U2)]
    public static extern unsafe char bom(std.aq* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bon(std.ar* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.ap* boo(std.aq* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bop(std.ap* obj);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int boq(std.ar* obj, char* _Dest, int arg3);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void _CxxThrowException(void* pExceptionObject, _s__ThrowInfo* pThrowInfo);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int _vswprintf_c_l(char* _DstBuf, uint _SizeInWords, char* _Format, localeinfo_struct* _Locale, sbyte* _ArgList);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint strlen(sbyte* _Str);

    [DllImport("ntdll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    public static extern bool bor();

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.bad_cast* bos(std.bad_cast* obj, std.bad_cast* other);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe std.bad_cast* bos(std.bad_cast* obj, sbyte* str);

    [DllImport("MSVCP110", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void bot(std.bad_cast* obj);

    /// <summary>
    /// Any reason other than uint.MaxValue counts as being inside DllMain. The next two checks
    /// single out 1 as process attach and 0 as process detach.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsInDllMain()
    {
        return __native_dllmain_reason != uint.MaxValue;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsInProcessAttach()
    {
        return __native_dllmain_reason == 1U;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsInProcessDetach()
    {
        return __native_dllmain_reason == 0U;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsInVcclrit()
    {
        return __native_vcclrit_reason != uint.MaxValue;
    }

    /// <summary>
    /// Managed code is allowed outside DllMain, during the vcclrit phase, or inside DllMain for any
    /// reason except attach and detach. For example, reason 2 returns true and reason 1 returns
    /// false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsSafeForManagedCode()
    {
        if (!IsInDllMain())
        {
            return true;
        }

        if (IsInVcclrit())
        {
            return true;
        }
        return !IsInProcessAttach() && !IsInProcessDetach();
    }

    internal static unsafe int DoNothing(void* cookie)
    {
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool NeedsInitialization()
    {
        bool result;
        // True when a per-process part exists that the default domain has not initialised. Also
        // true when a native part exists that is neither initialised for the default domain nor
        // past the __uninitialized start-up state.
        if ((Module1.HasPerProcess() && !Module1.defaultDomainInitializedPerProcess) || (Module1.HasNative() && !Module1.defaultDomainInitializedNative && Module1.__native_startup_state == Module1.__enative_startup_state.@__uninitialized))
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool NeedsUninitialization()
    {
        // Uninitialisation is needed exactly when the default domain was entered.
        return Module1.defaultDomainEntered;
    }

    /// <summary>
    /// Each Reset method puts one flag back to its field default: 0, false, or __Cold, which is the
    /// first and therefore zero member of Progress.State.
    /// </summary>
    internal static void ResetInitialized()
    {
        Module1.initialized = 0;
    }

    internal static void ResetUninitialized()
    {
        Module1.uninitialized = 0;
    }

    internal static void ResetIsDefaultDomain()
    {
        Module1.isDefaultDomain = false;
    }

    internal static void ResetInitializedPerProcess()
    {
        Module1.initializedPerProcess = Module1.Progress.State.@__Cold;
    }

    internal static void ResetInitializedNative()
    {
        Module1.initializedNative = Module1.Progress.State.@__Cold;
    }

    internal static void ResetInitializedPerAppDomain()
    {
        Module1.initializedPerAppDomain = Module1.Progress.State.@__Cold;
    }

    internal static void ResetInitializedVtables()
    {
        Module1.initializedVtables = Module1.Progress.State.@__Cold;
    }

    /// <summary>
    /// The message is set before the call so that, if InitializeDefaultDomain throws, GetMessage on
    /// the same target yields this text.
    /// </summary>
    internal static unsafe void InitializeDefaultAppDomain(LanguageSupport* target)
    {
        Module1.SetMessage(target, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        Module1.InitializeDefaultDomain();
    }

    [DebuggerStepThrough]
    internal static unsafe void InitializeUninitializer(LanguageSupport* target)
    {
        Module1.SetMessage(target, "The C++ module failed to load during registration for the unload events.\n");
        // Registers DomainUnload, whose once-only guard on uninitialized keeps repeated unload
        // events from cleaning up twice.
        Module1.AddDomainUnloadHandler(new EventHandler(Module1.DomainUnload));
    }

    /// <summary>
    /// Runs only the app-domain exit callback. The default-domain teardown is done separately, and
    /// only for the last domain.
    /// </summary>
    internal static void UninitializeAppDomain()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Undoes default-domain start-up and always returns 0. _cexit runs only when native start-up
    /// came from a static constructor. In that case the native state also goes back to
    /// __uninitialized, which lets NeedsInitialization report true again.
    /// </summary>
    internal static unsafe int _UninitializeDefaultDomain(void* cookie)
    {
        _exit_callback();
        defaultDomainInitializedPerProcess = false;
        if (Module1.initializedNativeFromCctor)
        {
            Module1._cexit();
            Module1.__native_startup_state = Module1.__enative_startup_state.@__uninitialized;
            initializedNativeFromCctor = false;
        }
        defaultDomainInitializedNative = false;
        return 0;
    }

    [PrePrepareMethod]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    internal static void DomainUnload(object source, EventArgs arguments)
    {
        // The body runs only after start-up, and only for the first caller to swap uninitialized
        // from 0 to 1, even if the event fires on several threads.
        if (initialized != 0 && Interlocked.Exchange(ref Module1.uninitialized, 1) == 0)
        {
            // defaultDomainCount counts live domains. With two, the first unload takes it to 1 and
            // tidies only its own domain; the second takes it to 0 and also tears down the default
            // domain.
            bool lastDomain = Interlocked.Decrement(ref defaultDomainCount) == 0;
            Module1.UninitializeAppDomain();
            if (lastDomain)
            {
                Module1.UninitializeDefaultDomain();
            }
        }
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    internal static unsafe void Cleanup(LanguageSupport* target, Exception innerException)
    {
        // Does the same teardown as DomainUnload but without the once-only guard. Initialize calls
        // it only after adding to defaultDomainCount, so this decrement matches that increment.
        try
        {
            bool lastDomain = Interlocked.Decrement(ref defaultDomainCount) == 0;
            Module1.UninitializeAppDomain();
            if (lastDomain)
            {
                Module1.UninitializeDefaultDomain();
            }
        }
        catch (Exception ex)
        {
            // A failure during cleanup is reported together with the start-up failure that led
            // here. The catch without a type covers thrown objects that are not Exception.
            Module1.ThrowNestedModuleLoadException(innerException, ex);
        }
        catch
        {
            Module1.ThrowNestedModuleLoadException(innerException, null);
        }
    }

    [DebuggerStepThrough]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    internal static unsafe void Initialize(LanguageSupport* target)
    {
        bool countIncremented = false;
        // Doing the increment in a finally block of a constrained region keeps a thread abort from
        // falling between the increment and setting countIncremented. Cleanup then runs exactly
        // when a decrement is owed.
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            Module1.SetMessage(target, "The C++ module failed to load.\n");
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                Interlocked.Increment(ref defaultDomainCount);
                countIncremented = true;
            }
            Module1.InitializeCore(target);
        }
        catch (Exception ex)
        {
            if (countIncremented)
            {
                Module1.Cleanup(target, ex);
            }
            // The reported text is whatever SetMessage stored last: the default-appdomain text if
            // that step threw, otherwise the generic text set at the top.
            Module1.ThrowModuleLoadException(Module1.GetMessage(target), ex);
        }
        catch
        {
            if (countIncremented)
            {
                Module1.Cleanup(target, null);
            }
            Module1.ThrowModuleLoadException(Module1.GetMessage(target), null);
        }
    }

    /// <summary>
    /// Construct must run before any SetMessage or GetMessage on the target, and Destruct after the
    /// last one, since those calls read the handle stored in the target's first four bytes.
    /// </summary>
    internal static unsafe LanguageSupport* ConstructLanguageSupport(LanguageSupport* target)
    {
        Module1.AllocMessageHandle(target);
        return target;
    }

    internal static unsafe void DestructLanguageSupport(LanguageSupport* target)
    {
        Module1.FreeMessageHandle(target);
    }

    [DebuggerStepThrough]
    internal static unsafe LanguageSupport* AllocMessageHandle(LanguageSupport* target)
    {
        // The handle is made with no target; SetMessage later points it at message strings. Its
        // value is kept as a 32-bit int.
        IntPtr ptr = (IntPtr)GCHandle.Alloc(null);
        *(int*)target = ptr.ToInt32();
        return target;
    }

    [DebuggerStepThrough]
    internal static unsafe void FreeMessageHandle(LanguageSupport* target)
    {
        IntPtr intPtr = new IntPtr(*(int*)target);
        GCHandle gchandle = (GCHandle)intPtr;
        // The slot is zeroed after Free so that it no longer holds the released handle's value.
        gchandle.Free();
        *(int*)target = 0;
    }

    [DebuggerStepThrough]
    internal static unsafe LanguageSupport* SetMessage(LanguageSupport* target, string message)
    {
        IntPtr intPtr = new IntPtr(*(int*)target);
        GCHandle gchandle = (GCHandle)intPtr;
        // Replaces the handle's target, so only the latest message is kept.
        gchandle.Target = message;
        return target;
    }

    internal static unsafe string GetMessage(LanguageSupport* source)
    {
        IntPtr intPtr = new IntPtr(*(int*)source);
        GCHandle gchandle = (GCHandle)intPtr;
        // Null when SetMessage has not been called since the handle was made.
        string result = (string)gchandle.Target;
        return result;
    }

    /// <summary>
    /// Assigning between these objects copies nothing; the destination pointer comes back
    /// unchanged. AssignAx further down behaves the same way.
    /// </summary>
    [SpecialName]
    internal static unsafe std._Container_base_aux* AssignContainerBaseAux(std._Container_base_aux* arg1_, std._Container_base_aux* arg2_)
    {
        return arg1_;
    }

    internal static unsafe sbyte* LogicErrorWhat(std.logic_error* obj)
    {
        // The message string sits 12 bytes into the exception object, and RuntimeErrorWhat reads
        // the same offset.
        return Module1.c_str((std.basic_string*)((byte*)obj + 12));
    }

    internal static unsafe sbyte* RuntimeErrorWhat(std.runtime_error* obj)
    {
        return Module1.c_str((std.basic_string*)((byte*)obj + 12));
    }

    internal static unsafe void _AtModuleExit_m(delegate*<void> pf)
    {
        // Any non-zero result from _atexit_m_appdomain ends the process through abort instead of
        // carrying on without the exit handler.
        bool flag = Module1._atexit_m_appdomain(pf) != 0;
        if (flag)
        {
            Module1.abort();
        }
    }

    /// <summary>
    /// A node is 8 bytes: the next-node pointer at offset 0 and the facet pointer at offset 4,
    /// matching the 8-byte allocation in _Facet_Register_m.
    /// </summary>
    internal static unsafe std._Fac_node* FacNodeConstruct(std._Fac_node* __this, std._Fac_node* _Nextarg, std.locale.facet* _Facptrarg)
    {
        *(std._Fac_node**)__this = _Nextarg;
        *(std.locale.facet**)((byte*)__this + 4) = _Facptrarg;
        return __this;
    }

    internal static unsafe void _Fac_tidy_m()
    {
        std._Fac_node* node = null;
        int lockId = 0;
        bool locked = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            // Runtime lock 0 is taken inside the finally block, so locked is true exactly when the
            // lock is held. The outer finally then releases only what was taken.
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                Module1._lock(lockId);
                locked = true;
            }
            while (Module1.facetHead != null)
            {
                node = Module1.facetHead;
                // The next pointer is read from the node's first field before that node is
                // deleted.
                Module1.facetHead = *(std._Fac_node**)Module1.facetHead;
                // Flag 1 both destroys and frees each node, so facetHead is null when the loop
                // ends.
                Module1.FacNodeDelete(node, 1U);
            }
        }
        finally
        {
            if (locked)
            {
                Module1._unlock(lockId);
            }
        }
    }

    /// <summary>
    /// Bit 0 of the flags decides whether the node's memory is freed after it is destroyed: 1 frees
    /// it, 0 only destroys it.
    /// </summary>
    internal static unsafe void* FacNodeDelete(std._Fac_node* arg1_, uint arg2_)
    {
        Module1.FacNodeDestroy(arg1_);
        if ((arg2_ & 1U) != 0U)
        {
            Module1.delete(arg1_);
        }
        return arg1_;
    }

    internal static unsafe void _Facet_Register_m(std.locale.facet* fac)
    {
        // The tidy routine is registered for module exit whenever the list is empty at
        // registration time, so it is in place before the first node is added.
        if (Module1.facetHead == null)
        {
            Module1._AtModuleExit_m(&Module1._Fac_tidy_m);
        }
        std._Fac_node* node = (std._Fac_node*)Module1.@new(8U);
        bool constructed = false;
        std._Fac_node* newHead;
        try
        {
            if (node != null)
            {
                // The new node points at the old head, which makes the list last-in-first-out.
                newHead = Module1.FacNodeConstruct(node, Module1.facetHead, fac);
            }
            else
            {
                newHead = null;
            }
            constructed = true;
        }
        finally
        {
            // If construction throws, the allocated node is freed before the exception leaves.
            if (!constructed)
            {
                Module1.delete(node);
            }
        }
        // The head moves only after the node is fully built.
        Module1.facetHead = newHead;
    }

    [SpecialName]
    internal static unsafe std.ax* AssignAx(std.ax* arg1_, std.ax* arg2_)
    {
        return arg1_;
    }

    [DebuggerStepThrough]
    internal static unsafe ValueType GetLockHandle()
    {
        // lockHandle stores the GCHandle's IntPtr. Null means there is no lock object and is
        // returned as a null ValueType.
        if (Module1.lockHandle != null)
        {
            IntPtr intPtr = new IntPtr(Module1.lockHandle);
            return (ValueType)GCHandle.FromIntPtr(intPtr);
        }
        return null;
    }

    [DebuggerStepThrough]
    internal static unsafe void InitializeLockObject(object value)
    {
        Module1.lockHandle = null;
        Module1.SetLockObject(value);
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsLockInitialized()
    {
        return Module1.GetLockObject() != null;
    }

    [DebuggerStepThrough]
    internal static unsafe void AllocateLock()
    {
        // The object is created only on the first call, when the count is also reset to 0. Every
        // call then adds one, so three calls leave lockRefCount at 3.
        if (!Module1.IsLockInitialized())
        {
            object value = new object();
            Module1.lockHandle = null;
            Module1.SetLockObject(value);
            Module1.lockRefCount = 0;
        }
        Module1.lockRefCount++;
    }

    [DebuggerStepThrough]
    internal static void DeallocateLock()
    {
        Module1.lockRefCount--;
        // The lock is destroyed only when the last AllocateLock has been matched.
        // DeallocateGlobalLock below follows the same rule.
        if (Module1.lockRefCount == 0)
        {
            Module1.DestroyLock();
        }
    }

    [DebuggerStepThrough]
    internal static void EnterLock()
    {
        // Assumes the lock exists; Monitor.Enter throws ArgumentNullException if GetLockObject
        // returns null. EnterGlobalLock below checks first.
        object syncObject = Module1.GetLockObject();
        Monitor.Enter(syncObject);
    }

    [DebuggerStepThrough]
    internal static void ExitLock()
    {
        object syncObject = Module1.GetLockObject();
        Monitor.Exit(syncObject);
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool EnterGlobalLock()
    {
        bool entered = false;
        // Returns whether the lock was taken, so callers know whether to call ExitGlobalLock.
        if (Module1.IsLockInitialized())
        {
            object syncObject = Module1.GetLockObject();
            Monitor.Enter(syncObject);
            entered = true;
        }
        return entered;
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool ExitGlobalLock()
    {
        bool exited = false;
        if (Module1.IsLockInitialized())
        {
            object syncObject = Module1.GetLockObject();
            Monitor.Exit(syncObject);
            exited = true;
        }
        return exited;
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool AllocateGlobalLock()
    {
        // True whenever a lock object exists after the allocation, including when it already
        // existed before.
        Module1.AllocateLock();
        return Module1.IsLockInitialized();
    }

    [DebuggerStepThrough]
    internal static void DeallocateGlobalLock()
    {
        Module1.lockRefCount--;
        if (Module1.lockRefCount == 0)
        {
            Module1.DestroyLock();
        }
    }

    [DebuggerStepThrough]
    internal static unsafe int _initatexit_m()
    {
        int result = 0;
        // Returns 1 only when the global lock could be set up, otherwise 0. The app-domain version
        // below returns 1 in both cases.
        if (Module1.AllocateGlobalLock())
        {
            // With 4-byte function pointers, 128 bytes hold 32 entries, matching the list size of
            // 32. Begin and end start equal, which marks the list empty, and the stored pointer is
            // encoded by _encode_pointer.
            IntPtr buffer = Marshal.AllocHGlobal(128);
            Module1.onExitBegin = (delegate*<void>*)Module1._encode_pointer(buffer.ToPointer());
            Module1.onExitEnd = Module1.onExitBegin;
            Module1.exitListSize = 32U;
            result = 1;
        }
        return result;
    }

    [DebuggerStepThrough]
    internal static unsafe int _initatexit_app_domain()
    {
        if (Module1.AllocateGlobalLock())
        {
            IntPtr buffer = Marshal.AllocHGlobal(128);
            Module1.__onexitbegin_app_domain = (delegate*<void>*)Module1._encode_pointer(buffer.ToPointer());
            Module1.__onexitend_app_domain = Module1.__onexitbegin_app_domain;
            Module1.__exit_list_size_app_domain = 32U;
        }
        return 1;
    }

    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        // ResolveMethod searches the metadata of the module that holds the ThisModule type.
        Type type = typeof(ThisModule);
        return type.Module.ModuleHandle;
    }

    [DebuggerStepThrough]
    internal static unsafe delegate*<void*> ResolveMethod(delegate*<void*> methodToken)
    {
        ModuleHandle moduleHandle = Module1.GetThisModuleHandle();
        // The pointer argument carries a method token. Its low 32 bits are resolved in this
        // module's metadata, and the method's native entry point is returned.
        RuntimeMethodHandle handle = moduleHandle.ResolveMethodHandle((int)(void*)methodToken);
        IntPtr functionPointer = handle.GetFunctionPointer();
        return (delegate*<void*>)functionPointer.ToPointer();
    }

    internal static void CheckComError(int hr)
    {
        // Only negative HRESULTs, which have the failure bit set, raise a COM error. 0 and other
        // success codes such as 1 pass through.
        if (hr < 0)
        {
            Module1._com_issue_error(hr);
        }
    }

    /// <summary>
    /// Copying shares the Data_t: the pointer in the first field is copied and its reference count
    /// raised, so both wrappers later release the same data.
    /// </summary>
    [SpecialName]
    internal static unsafe _bstr_t* BstrCopy(_bstr_t* arg1_, _bstr_t* arg2_)
    {
        *(int*)arg1_ = *(int*)arg2_;
        Module1.BstrAddRef(arg1_);
        return arg1_;
    }

    internal static unsafe void BstrDestroy(_bstr_t* __this)
    {
        Module1.BstrFree(__this);
    }

    internal static unsafe char* BstrToWString(_bstr_t* __this)
    {
        // A wrapper with no Data_t yields a null string. Otherwise the string pointer is the
        // Data_t's first field, which GetWString exposes.
        _bstr_t.Data_t* data = *(_bstr_t.Data_t**)__this;
        char* result;
        if (data != null)
        {
            result = *Module1.GetWString(data);
        }
        else
        {
            result = null;
        }
        return result;
    }

    internal static unsafe void BstrAddRef(_bstr_t* __this)
    {
        _bstr_t.Data_t* data = *(_bstr_t.Data_t**)__this;
        if (data != null)
        {
            Module1.DataAddRef(data);
        }
    }

    internal static unsafe void BstrFree(_bstr_t* __this)
    {
        _bstr_t.Data_t* data = *(_bstr_t.Data_t**)__this;
        if (data != null)
        {
            // The pointer is cleared after release, so freeing the same wrapper twice releases
            // only once.
            Module1.DataRelease(data);
            *(int*)__this = 0;
        }
    }

    /// <summary>
    /// Data_t layout used by all these helpers: the wide BSTR pointer at offset 0, a second buffer
    /// pointer at offset 4 that starts null, and the reference count at offset 8 that starts at 1.
    /// </summary>
    internal static unsafe _bstr_t.Data_t* DataConstruct(_bstr_t.Data_t* __this, sbyte* s)
    {
        *(int*)((byte*)__this + 4) = 0;
        *(int*)((byte*)__this + 8) = 1;
        *(char**)__this = Module1.ConvertStringToBSTR(s);
        return __this;
    }

    internal static unsafe _bstr_t.Data_t* DataConstruct(_bstr_t.Data_t* __this, char* s)
    {
        *(int*)((byte*)__this + 4) = 0;
        *(int*)((byte*)__this + 8) = 1;
        *(char**)__this = Module1.SysAllocString(s);
        // A null source may give a null string, but a null result from a non-null source is raised
        // as a COM error.
        if (*(char**)__this == null && s != null)
        {
            Module1._com_issue_error(-2147024882);
        }
        return __this;
    }

    internal static unsafe uint DataAddRef(_bstr_t.Data_t* __this)
    {
        // Returns the count read back after the increment; for example, a count of 1 becomes 2 and
        // 2 is returned.
        Module1.InterlockedIncrement((int*)((byte*)__this + 8));
        uint result = (uint)(*(int*)((byte*)__this + 8));
        return result;
    }

    internal static unsafe uint DataRelease(_bstr_t.Data_t* __this)
    {
        uint count = (uint)Module1.InterlockedDecrement((int*)((byte*)__this + 8));
        // The data is deleted and freed when the count reaches 0. A count of 2 only drops to 1 and
        // the data stays. The new count is returned in both cases.
        if (count == 0U)
        {
            if (__this != null)
            {
                Module1.DataDelete(__this, 1U);
            }
        }
        return count;
    }

    internal static unsafe void* DataDelete(_bstr_t.Data_t* __this, uint __flags)
    {
        Module1.DataDestroy(__this);
        // Same flag rule as FacNodeDelete: bit 0 frees the memory after DataDestroy.
        if ((__flags & 1U) != 0U)
        {
            Module1.delete(__this);
        }
        return __this;
    }

    internal static unsafe char** GetWString(_bstr_t.Data_t* __this)
    {
        return (char**)__this;
    }

    internal static unsafe void* OperatorNew(uint sz)
    {
        return Module1.@new(sz);
    }

    internal static unsafe void DataDestroy(_bstr_t.Data_t* __this)
    {
        Module1.DataFree(__this);
    }

    internal static unsafe void DataFree(_bstr_t.Data_t* __this)
    {
        // The BSTR goes back through SysFreeString and the second buffer through deleteArray, each
        // only when it is set.
        if (*(char**)__this != null)
        {
            Module1.SysFreeString(*(char**)__this);
        }
        if (*(void**)((byte*)__this + 4) != null)
        {
            Module1.deleteArray(*(void**)((byte*)__this + 4));
        }
    }

    [SpecialName]
    internal static unsafe _variant_t* VariantCopyConstruct(_variant_t* arg1_, _variant_t* varSrc)
    {
        // The destination is initialised to an empty variant before VariantCopy. A failing HRESULT
        // from the copy is raised by CheckComError.
        Module1.VariantInit((tagVARIANT*)arg1_);
        Module1.CheckComError(Module1.VariantCopy((tagVARIANT*)arg1_, (tagVARIANT*)varSrc));
        return arg1_;
    }

    /// <summary>
    /// Returns a malloc buffer holding the text and a zero terminator, which the caller frees. Null
    /// gives null, but an empty string gives a 2-byte buffer holding only the terminator, unlike
    /// stringToWChar, which returns null for empty text.
    /// </summary>
    internal static unsafe char* stringToCCharArray(string text)
    {
        char* result = null;
        char[] array = null;
        if (text != null)
        {
            uint length = (uint)text.Length;
            array = new char[length];
            text.CopyTo(0, array, 0, (int)length);
            length = length + 1U;
            result = (char*)Module1.malloc(length * 2U);
            Module1.memset(result, 0, length * 2U);
            for (uint i = 0U; i < length - 1U; i++)
            {
                result[i] = array[i];
            }
        }
        return result;
    }

    internal static unsafe uint findPartitionSectorsPerCluster(void* driveHandle, uint bytesPerSector, ulong sector)
    {
        uint result = 0U;
        DP5Engine.FatBootSector fatBootSector = null;
        // Returns 0 when the boot sector cannot be read. The FatBootSector is built only after
        // readBootSector succeeds.
        if (Module1.readBootSector(driveHandle, bytesPerSector, sector, false))
        {
            fatBootSector = new DP5Engine.FatBootSector();
            result = fatBootSector.SectorsPerCluster;
        }
        return result;
    }

    internal static string findPartitionDriveLetter(DP5Engine.PartitionDriveMap[] partitionDriveMapArray, DP5Engine.AttachedDrive attachedDrive, DP5Engine.DrivePartition drivePartition, int partitionIndex)
    {
        string driveLetter = null;
        string result;
        // Any null argument returns null without searching.
        if (partitionDriveMapArray == null || attachedDrive == null || drivePartition == null)
        {
            result = null;
            return result;
        }
        bool found = false;
        string partitionName = null;
        // The partition's WMI name is built from the disk Index and the given number, for example
        // Disk #0, Partition #1, and then searched for inside each Antecedent string.
        partitionName = string.Format(CultureInfo.InvariantCulture, "Disk #{0}, Partition #{1}", attachedDrive.Index, partitionIndex);
        int index = 0;
        while (index < partitionDriveMapArray.Length && !found)
        {
            ulong endAddress = partitionDriveMapArray[index].EndAddress;
            ulong startAddress = partitionDriveMapArray[index].StartAddress;
            ulong startSector;
            // Byte addresses become sectors using the drive's sector size, or 512 when that size
            // is 0. For example, StartAddress 1,048,576 gives sector 2048 on 512-byte sectors.
            if (attachedDrive.BytesPerSector != 0U)
            {
                startSector = startAddress / (ulong)attachedDrive.BytesPerSector;
            }
            else
            {
                startSector = startAddress / 512UL;
            }
            string antecedent = partitionDriveMapArray[index].Antecedent;
            string dependent = partitionDriveMapArray[index].Dependent;
            int nameIndex = antecedent.IndexOf(partitionName);
            // A map entry matches only if both the name and the start sector agree. The first
            // match ends the search, even when its Dependent is null, in which case null is
            // returned.
            if (nameIndex != -1 && startSector == drivePartition.StartSector)
            {
                if (dependent != null)
                {
                    int equalsIndex = dependent.LastIndexOf("=");
                    // The letter is the character two places after the last equals sign. For a
                    // Dependent ending in DeviceID="C:", that gives C.
                    driveLetter = dependent.Substring(equalsIndex + 2, 1);
                    ulong endSector;
                    if (attachedDrive.BytesPerSector != 0U)
                    {
                        endSector = endAddress / (ulong)attachedDrive.BytesPerSector;
                    }
                    else
                    {
                        endSector = endAddress / 512UL;
                    }
                    // A match also replaces the partition's EndSector with the end derived from
                    // EndAddress, so this call changes drivePartition.
                    drivePartition.EndSector = endSector;
                }
                found = true;
            }
            index++;
        }
        result = driveLetter;
        return result;
    }

    /// <summary>
    /// Unpacks MBR CHS bytes: the low 6 bits of the sector byte are the sector, and its top 2 bits
    /// become bits 8 and 9 of the cylinder. Example: rawSector 193 and rawCylinder 5 give sector 1
    /// and cylinder 5 + 768 = 773. A null output pointer skips that output.
    /// </summary>
    internal static unsafe void calcSectorAndCylinder(byte rawSector, byte rawCylinder, byte* sector, ushort* cylinder)
    {
        if (sector != null)
        {
            *sector = (byte)(rawSector & 63);
        }
        if (cylinder != null)
        {
            ushort cylinderValue = (ushort)rawCylinder;
            *cylinder = (ushort)(cylinderValue | ((int)rawSector & 192) << 2);
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isPartitionEntryUsed(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        // SystemId and BootIndicator are left out of the test, so a slot whose geometry and both
        // counts are zero is unused whatever its type byte holds.
        bool unused = partitionRec->StartHead == 0 && partitionRec->StartSector == 0 && partitionRec->StartCylinder == 0 && partitionRec->EndHead == 0 && partitionRec->EndSector == 0 && partitionRec->EndCylinder == 0 && partitionRec->RelativeSector == 0 && partitionRec->TotalSectors == 0;
        if (unused)
        {
            result = false;
            return result;
        }
        result = true;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isPartitionActive(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        // Only 128 counts as active. Any other boot indicator, zero or not, is inactive.
        if (partitionRec->BootIndicator == 128)
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isFATPartition(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        // Accepts SystemId 1, 4, 6 or 14, or any id that isFAT32Partition accepts (11 or 12), so
        // every FAT32 slot also passes this test.
        if (partitionRec->SystemId == 1 || partitionRec->SystemId == 4 || partitionRec->SystemId == 6 || partitionRec->SystemId == 14 || Module1.isFAT32Partition(partitionRec))
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isFAT32Partition(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        if (partitionRec->SystemId == 11 || partitionRec->SystemId == 12)
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    /// <summary>
    /// The remaining tests each accept fixed type ids: 7 here, 5 or 15 for extended, 66 for dynamic
    /// and 238 for GPT. Each returns false for a null record.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isNTFSPartition(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        if (partitionRec->SystemId == 7)
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isExtendedPartition(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        if (partitionRec->SystemId == 5 || partitionRec->SystemId == 15)
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isDynamicPartition(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        if (partitionRec->SystemId == 66)
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isGPTPartition(FPartRecType* partitionRec)
    {
        bool result;
        if (partitionRec == null)
        {
            result = false;
            return result;
        }
        if (partitionRec->SystemId == 238)
        {
            result = true;
            return result;
        }
        result = false;
        return result;
    }

    internal static unsafe uint extractDiskSignature(byte* mbrBuffer)
    {
        uint signature = 0U;
        if (mbrBuffer != null)
        {
            // The signature is the 4 bytes at offset 440, read in the machine's byte order. A null
            // buffer gives 0.
            signature = *(uint*)((byte*)mbrBuffer + 440L);
        }
        return signature;
    }

    internal static ulong variant2DWORD64(tagVARIANT dword64Variant)
    {
        string text = null;
        ulong value = 0UL;
        // The value goes through text. Empty or null text gives 0, while non-numeric text makes
        // Convert.ToUInt64 throw FormatException.
        text = Module1.variant2String(dword64Variant);
        if (!string.IsNullOrEmpty(text))
        {
            value = Convert.ToUInt64(text);
        }
        return value;
    }

    internal static uint clusterToSector(uint cluster)
    {
        uint result;
        // Data clusters are numbered from 2, and clusters 0 and 1 map to sector 0. Example: with
        // FirstDataSector 1000 and 8 sectors per cluster, cluster 5 starts at 1000 + 3 × 8 = 1024.
        if (cluster > 1U)
        {
            result = DP5Engine.FatScanner.FirstDataSector + (cluster - 2U) * Module1.fatSectorsPerCluster;
        }
        else
        {
            result = 0U;
        }
        return result;
    }

    internal static uint sectorToCluster(ulong sector)
    {
        uint result;
        // Inverse of clusterToSector. Sectors before the data region give 0, and every sector in a
        // cluster maps back to it: with the figures above, sectors 1024 to 1031 all give cluster
        // 5. When fatSectorsPerCluster is 0 it divides by 2 instead.
        if (sector >= DP5Engine.FatScanner.FirstDataSector)
        {
            ulong dataSector = sector - DP5Engine.FatScanner.FirstDataSector;
            uint clusterOffset;
            if (Module1.fatSectorsPerCluster > 0)
            {
                clusterOffset = (uint)dataSector / Module1.fatSectorsPerCluster;
            }
            else
            {
                clusterOffset = (uint)dataSector / 2U;
            }
            result = clusterOffset + 2U;
        }
        else
        {
            result = 0U;
        }
        return result;
    }

    internal static byte clusterValueType(TFileSystem varFATType, uint lngClusVal)
    {
        byte valueType = 0;
        // Starts as 2 for a zero value and 1 otherwise. The checks below can only raise it to 4 or
        // 8, and the zero test uses the value before masking.
        if (lngClusVal == 0U)
        {
            valueType = 2;
        }
        else
        {
            valueType = 1;
        }
        switch (varFATType)
        {
            // Each FAT width is first masked to its entry size: 12 bits, 16 bits, or the low 28
            // bits for FAT32. The top eight values give 8 and the seven below them give 4; for
            // FAT16, 65535 gives 8, 65525 gives 4 and 100 stays 1. Unknown types keep 1 or 2.
            case TFileSystem.FAS_FAT12:
                lngClusVal &= 4095U;
                if (lngClusVal >= 4088U)
                {
                    valueType = 8;
                }
                else if (lngClusVal >= 4081U)
                {
                    valueType = 4;
                }
                break;
            case TFileSystem.FAS_FAT16:
                lngClusVal &= 65535U;
                if (lngClusVal >= 65528U)
                {
                    valueType = 8;
                }
                else if (lngClusVal >= 65521U)
                {
                    valueType = 4;
                }
                break;
            case TFileSystem.FAS_FAT32:
                lngClusVal &= 268435455U;
                if (lngClusVal >= 268435448U)
                {
                    valueType = 8;
                }
                else if (lngClusVal >= 268435441U)
                {
                    valueType = 4;
                }
                break;
        }
        return valueType;
    }

    /// <summary>
    /// Copies a packed 32-byte short entry from the start of bytData: 11 name bytes, three single
    /// bytes, seven 16-bit fields, and the 32-bit size at byte 28. Nothing happens if either
    /// pointer is null.
    /// </summary>
    internal static unsafe void mapNormalDirEntry(byte* bytData, uint intOffset, FATNormalDirRecord* varDirEntry)
    {
        if (bytData != null && varDirEntry != null)
        {
            byte* entry = (byte*)varDirEntry;
            int pos = 0;
            for (int i = 0; i < 11; i++)
            {
                entry[i] = bytData[pos];
                pos++;
            }
            varDirEntry->Attr = bytData[pos];
            pos++;
            varDirEntry->NTRes = bytData[pos];
            pos++;
            varDirEntry->CrtTimeTenth = bytData[pos];
            pos++;
            varDirEntry->CrtTime = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->CrtDate = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->LstAccDate = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->FstClusHI = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->WrtTime = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->WrtDate = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->FstClusLO = *(ushort*)(bytData + pos);
            pos += 2;
            varDirEntry->FileSize = *(uint*)(bytData + pos);
        }
    }

    internal static unsafe void mapLongDirEntry(byte* bytData, uint intOffset, FATExtendedDirRecord* varLngEntry)
    {
        if (bytData != null && varLngEntry != null)
        {
            byte* entry = (byte*)varLngEntry;
            int pos = 0;
            // On disk the long entry is packed, but the record's character fields sit at its own
            // offsets 2, 16 and 30 instead of 1, 14 and 28. They are therefore copied through byte
            // offsets, 13 UTF-16 characters in groups of 5, 6 and 2.
            varLngEntry->Ord = bytData[pos];
            pos++;
            for (int i = 0; i < 5; i++)
            {
                *(ushort*)(entry + 2 + i * 2) = *(ushort*)(bytData + pos);
                pos += 2;
            }
            varLngEntry->Attr = bytData[pos];
            pos++;
            varLngEntry->Type = bytData[pos];
            pos++;
            varLngEntry->Chksum = bytData[pos];
            pos++;
            for (int j = 0; j < 6; j++)
            {
                *(ushort*)(entry + 16 + j * 2) = *(ushort*)(bytData + pos);
                pos += 2;
            }
            varLngEntry->FstClusLO = *(ushort*)(bytData + pos);
            pos += 2;
            for (int k = 0; k < 2; k++)
            {
                *(ushort*)(entry + 30 + k * 2) = *(ushort*)(bytData + pos);
                pos += 2;
            }
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool isEndOfClusterChain(uint lngValue)
    {
        // Relies on the shared FATType, which must be set for the volume being scanned before a
        // chain is followed.
        return Module1.clusterValueType(Module1.FATType, lngValue) == 8;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool isValidDirEntry(FATNormalDirRecord* varDirEntry)
    {
        byte* entry = (byte*)varDirEntry;
        bool result;
        // An entry whose first byte is a space is rejected at once.
        if (entry[0] == 32)
        {
            result = false;
            return result;
        }
        bool invalid = false;
        string invalidChars = null;
        invalidChars = new string(Module1.invalidNameChars);
        for (int i = 0; i < 11; i++)
        {
            // Any of the 11 name bytes below 32 makes the entry invalid, except a 5 in the first
            // byte. Other bytes are checked against invalidNameChars, and the first failure
            // returns false.
            if (entry[i] < 32)
            {
                if (i == 0)
                {
                    if (entry[i] != 5)
                    {
                        invalid = true;
                    }
                }
                else
                {
                    invalid = true;
                }
            }
            else
            {
                char c = (char)entry[i];
                if (invalidChars.IndexOf(c) != -1)
                {
                    invalid = true;
                }
            }
            if (invalid)
            {
                result = false;
                return result;
            }
        }
        uint sectorCount;
        // An entry whose size in sectors exceeds totalDataSectors cannot fit on the volume; with
        // 512-byte sectors a 1 MiB file needs 2048. When fatBytesPerSector is 0, 512 is used.
        if (Module1.fatBytesPerSector > 0)
        {
            sectorCount = varDirEntry->FileSize / Module1.fatBytesPerSector;
        }
        else
        {
            sectorCount = varDirEntry->FileSize / 512U;
        }
        if (sectorCount > Module1.totalDataSectors)
        {
            result = false;
        }
        else
        {
            // The start cluster joins the high and low halves; for example, FstClusHI 1 and
            // FstClusLO 5 give 65541.
            uint firstCluster = ((uint)varDirEntry->FstClusHI << 16) + varDirEntry->FstClusLO;
            // Under FAT attribute rules, a volume label (bit 8) must have no cluster. A zero-size
            // entry may have one only if it is a directory (bit 16). Any other entry needs a
            // cluster from 2 to numClusters + 1, for example 2 to 1001 for 1000 clusters.
            if ((varDirEntry->Attr & 8) != 0)
            {
                if (firstCluster != 0U)
                {
                    result = false;
                    return result;
                }
            }
            else if (varDirEntry->FileSize == 0)
            {
                if (firstCluster != 0U && (varDirEntry->Attr & 16) == 0)
                {
                    result = false;
                    return result;
                }
            }
            else if (firstCluster < 2U || firstCluster > Module1.numClusters + 1U)
            {
                result = false;
                return result;
            }
            result = true;
        }
        return result;
    }

    internal static unsafe void* memchr(void* _Pv, int _C, uint _N)
    {
        return Module1.constMemchr(_Pv, _C, _N);
    }

    internal static unsafe uint FormatMessage(uint dwFlags, void* lpSource, uint dwMessageId, uint dwLanguageId, char* lpBuffer, uint nSize, sbyte** Arguments)
    {
        return Module1.FormatMessageW(dwFlags, lpSource, dwMessageId, dwLanguageId, lpBuffer, nSize, Arguments);
    }

    internal static unsafe char* stringToWChar(string strText)
    {
        char[] array = null;
        char* result = null;
        // Null and empty text both return null. Otherwise the result is a zero-terminated malloc
        // buffer that the caller must free, as setLastErrorMessage does.
        if (!string.IsNullOrEmpty(strText))
        {
            array = strText.ToCharArray();
            if (array != null)
            {
                uint size = (uint)((array.Length + 1) * 2);
                result = (char*)Module1.malloc(size);
                Module1.memset(result, 0, size);
                for (int i = 0; i < array.Length; i++)
                {
                    result[i] = array[i];
                }
            }
        }
        return result;
    }

    internal static unsafe void setLastErrorMessage(string message)
    {
        // The previous message buffer is freed before the new one is made. A null or empty message
        // leaves lastErrorMessage null, which the file helpers read as no error.
        if (Module1.lastErrorMessage != null)
        {
            Module1.free(Module1.lastErrorMessage);
            Module1.lastErrorMessage = null;
        }
        Module1.lastErrorMessage = Module1.stringToWChar(message);
    }

    internal static unsafe string getLastErrorMessage()
    {
        string result;
        // Returns a managed copy, so it stays valid after the buffer is freed. Returns empty text
        // when no error is stored.
        if (Module1.lastErrorMessage != null)
        {
            result = new string(Module1.lastErrorMessage);
        }
        else
        {
            result = string.Empty;
        }
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool closeDevice(void** devHandle)
    {
        string message = null;
        bool result = true;
        // A null pointer or a null handle returns true without doing anything, and true is the
        // only value ever returned: a failed close throws LowLevelDeviceCloseException instead.
        if (devHandle != null && *devHandle != null)
        {
            // Clearing the handle on success lets a second closeDevice on the same variable do
            // nothing.
            if (Module1.CloseHandle(*devHandle) != 0)
            {
                *devHandle = null;
                Module1.setLastErrorMessage(null);
            }
            else
            {
                message = string.Format(CultureInfo.InvariantCulture, "Attempt to close handle failed: {0}", Module1.getWin32ErrorMessage(Module1.GetLastError()));
                Module1.setLastErrorMessage(message);
                throw new DP5Engine.LowLevelDeviceCloseException(message);
            }
        }
        return result;
    }

    internal static unsafe uint fileWrite(byte* buffer, uint offset, uint byteCount)
    {
        uint result = 0U;
        if (buffer != null)
        {
            if (Module1.openFile != null)
            {
                // Writes byteCount bytes starting at buffer + offset to the open stream.
                result = Module1.fwrite((void*)(buffer + offset), 1U, byteCount, Module1.openFile);
                // A short write stores the errnoMessage text for the last Win32 error, and the
                // check below turns any stored message into LowLevelFileWriteException. A full
                // write clears the message and returns the count.
                Module1.setLastErrorMessage(result == byteCount ? null : Module1.errnoMessage(Marshal.GetLastWin32Error()));
            }
            else
            {
                Module1.setLastErrorMessage("fileOpen must be called before fileWrite");
            }
        }
        else
        {
            Module1.setLastErrorMessage("Buffer passed to fileWrite was null");
        }
        if (Module1.lastErrorMessage != null)
        {
            throw new DP5Engine.LowLevelFileWriteException(new string(Module1.lastErrorMessage));
        }
        return result;
    }

    internal static unsafe uint fileRead(byte* buffer, uint offset, uint byteCount)
    {
        uint result = 0U;
        if (buffer != null)
        {
            if (Module1.openFile != null)
            {
                // A short read is not treated as an error here. Callers tell end of file from
                // failure with fileEof and fileErrorString.
                result = Module1.fread((void*)(buffer + offset), 1U, byteCount, Module1.openFile);
                Module1.setLastErrorMessage(null);
            }
            else
            {
                Module1.setLastErrorMessage("fileOpen must be called before fileRead");
            }
        }
        else
        {
            Module1.setLastErrorMessage("Buffer passed to fileRead was null");
        }
        if (Module1.lastErrorMessage != null)
        {
            // Only a missing buffer or an unopened file reaches this throw.
            throw new DP5Engine.LowLevelFileReadException(new string(Module1.lastErrorMessage));
        }
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool fileEof()
    {
        bool result;
        if (Module1.openFile != null)
        {
            result = Module1.feof(Module1.openFile) != 0;
        }
        else
        {
            // With no file open this reports end of file, so read loops stop.
            result = true;
        }
        return result;
    }

    internal static unsafe string fileErrorString()
    {
        string text = null;
        text = string.Empty;
        // Empty unless the stream's error flag is set; then it is the runtime's text for the
        // current errno.
        if (Module1.openFile != null && Module1.ferror(Module1.openFile) != 0)
        {
            char* message = Module1._wcserror(*Module1._errno());
            if (message != null)
            {
                text = new string(message);
            }
        }
        return text;
    }

    internal static string errnoMessage(int errorCode)
    {
        string result;
        // Maps C errno numbers to text. A number not listed, such as 15 or 26, gives "Error code"
        // followed by the number.
        switch (errorCode)
        {
            case 1:
                result = "Operation not permitted";
                return result;
            case 2:
                result = "No such file or directory";
                return result;
            case 3:
                result = "No such process";
                return result;
            case 4:
                result = "Interrupted function";
                return result;
            case 5:
                result = "I/O error";
                return result;
            case 6:
                result = "No such device or address";
                return result;
            case 7:
                result = "Argument list too long";
                return result;
            case 8:
                result = "Exec format error";
                return result;
            case 9:
                result = "Bad file number";
                return result;
            case 10:
                result = "No spawned processes";
                return result;
            case 11:
                result = "No more processes or not enough memory or maximum nesting level reached";
                return result;
            case 12:
                result = "Not enough memory";
                return result;
            case 13:
                result = "Permission denied";
                return result;
            case 14:
                result = "Bad address";
                return result;
            case 16:
                result = "Device or resource busy";
                return result;
            case 17:
                result = "File exists";
                return result;
            case 18:
                result = "Cross-device link";
                return result;
            case 19:
                result = "No such device";
                return result;
            case 20:
                result = "Not a directory";
                return result;
            case 21:
                result = "Is a directory";
                return result;
            case 22:
                result = "Invalid argument";
                return result;
            case 23:
                result = "Too many files open in system";
                return result;
            case 24:
                result = "Too many open files";
                return result;
            case 25:
                result = "Inappropriate I/O control operation";
                return result;
            case 27:
                result = "File too large";
                return result;
            case 28:
                result = "No space left on device";
                return result;
            case 29:
                result = "Invalid seek";
                return result;
            case 30:
                result = "Read-only file system";
                return result;
            case 31:
                result = "Too many links";
                return result;
            case 32:
                result = "Broken pipe";
                return result;
            case 33:
                result = "Math argument";
                return result;
            case 34:
                result = "Result too large";
                return result;
            case 36:
                result = "Resource deadlock would occur";
                return result;
            case 38:
                result = "Filename too long";
                return result;
            case 39:
                result = "No locks available";
                return result;
            case 40:
                result = "Function not supported";
                return result;
            case 41:
                result = "Directory not empty";
                return result;
            case 42:
                result = "Illegal byte sequence";
                return result;
            case 80:
                result = "String was truncated";
                return result;
        }
        result = string.Format(CultureInfo.InvariantCulture, "Error code {0}", errorCode);
        return result;
    }

    internal static unsafe void fileClose()
    {
        if (Module1.openFile != null)
        {
            // openFile is cleared after closing, so repeated calls do nothing and fileEof then
            // reports true.
            Module1.fclose(Module1.openFile);
            Module1.openFile = null;
        }
    }

    internal static void checkVariantClearResult(int vcRes)
    {
        string text = null;
        // Only these three HRESULTs throw, each as ArgumentException. Success and every other code
        // return silently.
        switch (vcRes)
        {
            case -2147352568:
                text = "VariantClear exception: The variant type is not a valid type of variant";
                break;
            case -2147352563:
                text = "VariantClear exception: Variant contains an array that is locked";
                break;
            case -2147024809:
                text = "VariantClear exception: The argument passed to VariantClear is invalid";
                break;
        }
        if (text != null)
        {
            throw new ArgumentException(text);
        }
    }

    internal static uint ntfsSectorToCluster(ulong sector)
    {
        uint result;
        // Unlike the FAT version there is no +2: clusters count from 0 at
        // NtfsScanner.FirstDataSector. For example, sector 800 with 8 sectors per cluster and a
        // first data sector of 0 gives cluster 100. It divides by sectorsPerCluster, or by 2 when
        // that is 0.
        if (sector >= DP5Engine.NtfsScanner.FirstDataSector)
        {
            ulong dataSector = sector - DP5Engine.NtfsScanner.FirstDataSector;
            uint clusterOffset;
            if (Module1.sectorsPerCluster > 0U)
            {
                clusterOffset = (uint)dataSector / Module1.sectorsPerCluster;
            }
            else
            {
                clusterOffset = (uint)dataSector / 2U;
            }
            result = clusterOffset;
        }
        else
        {
            result = 0U;
        }
        return result;
    }

    internal static void checkLZFunctionResult(int res, string errMsgPrefix)
    {
        string text = null;
        // Adding 6 maps results -6 to -1 onto cases 0 to 5; for example, -3 selects the invalid
        // source format text. 0 and positive results throw nothing.
        switch (res + 6)
        {
            case 0:
                text = "The LZ file handle cannot be locked down.";
                break;
            case 1:
                text = "The maximum number of open compressed files has been exceeded or local memory cannot be allocated.";
                break;
            case 2:
                text = "There is insufficient space for the output file.";
                break;
            case 3:
                text = "The source file format is not valid.";
                break;
            case 4:
                text = "The handle identifying the destination file is not valid. The file cannot be written.";
                break;
            case 5:
                text = "The handle identifying the source file is not valid. The file cannot be read.";
                break;
        }
        if (text != null)
        {
            throw new DP5Engine.NtfsRecoveryException(errMsgPrefix + ": " + text);
        }
    }

    internal static unsafe void _Facet_Register(std.locale.facet* pVar)
    {
        Module1._Facet_Register_m(pVar);
    }

    internal static void initNTFSScannerLocal(uint mftRecSize, uint sectBytes, uint clusSects)
    {
        // Sets the sizes the data-run helpers use; cluster bytes are derived, so 512-byte sectors
        // and 8 sectors per cluster give 4096. Must run before dataRunsTotalSize or
        // dataFromDataRuns.
        Module1.lngMFTRecLen = mftRecSize;
        Module1.lngSectorBytes = sectBytes;
        Module1.lngClusterLen = clusSects;
        Module1.lngClusterBytes = sectBytes * clusSects;
    }

    internal static void endNTFSScannerLocal()
    {
    }

    internal static void initDataRunProcessing()
    {
        // Resets the shared cursor so that the next dataFromDataRuns call starts at the first
        // cluster of its run. Call it before reading a different run list.
        Module1.lngCurrCluster = 0UL;
        Module1.lngCurrCount = 0UL;
        Module1.blnIsFirstCall = true;
    }

    /// <summary>
    /// Runs are 24-byte records as built by unpackDataRuns, with the cluster count at offset 8 and
    /// the start offset at 16. Runs of 10 and 6 clusters at 4096 bytes each total 65,536 bytes. No
    /// runs give 0.
    /// </summary>
    internal static unsafe ulong dataRunsTotalSize(uint runCount, DataRunUnpackedType* runs)
    {
        ulong result;
        if (runCount == 0U || runs == null)
        {
            result = 0UL;
            return result;
        }
        ulong totalClusters = 0UL;
        for (uint i = 0U; i < runCount; i++)
        {
            totalClusters += (ulong)(*(long*)((byte*)runs + i * 24U + 8U));
        }
        totalClusters *= Module1.lngClusterBytes;
        result = totalClusters;
        return result;
    }

    internal static unsafe uint getDataRunBufferSize(uint runCount, DataRunUnpackedType* runs, uint maxBufferSize)
    {
        ulong totalSize = Module1.dataRunsTotalSize(runCount, runs);
        // A maxBufferSize of 0 means no cap; otherwise the size is capped, so 65,536 with a cap of
        // 16,384 gives 16,384. The result keeps only the low 32 bits.
        if (maxBufferSize != 0U && totalSize > (ulong)maxBufferSize)
        {
            totalSize = (ulong)maxBufferSize;
        }
        uint result = (uint)(totalSize & 4294967295UL);
        return result;
    }

    internal static ulong extractFileRecordNo(ulong fileRef)
    {
        // The file record number is the low 48 bits of the reference; for example,
        // 0x0005000000000023 gives record 35.
        ulong result = fileRef & 281474976710655UL;
        return result;
    }

    internal static ulong extractFileSequenceNo(ulong fileRef)
    {
        // The sequence number is the top 16 bits, so the same reference gives 5.
        ulong result = (fileRef & 18446462598732840960UL) >> 48;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool dataFromDataRuns(DataRunUnpackedType* runArray, uint arrLen, uint* arrIdx, ushort flags, byte* dataBuffer, uint bufferSize, uint* bytesInBuffer)
    {
        // Bad arguments return false without touching the buffer. Past this point the buffer is
        // zeroed first, so runs with no clusters on disk come out as zeros.
        if (runArray == null || arrIdx == null || arrLen == 0U || dataBuffer == null || bytesInBuffer == null || bufferSize == 0U)
        {
            return false;
        }
        Module1.memset(dataBuffer, 0, bufferSize);
        *bytesInBuffer = 0U;
        if (*arrIdx >= arrLen)
        {
            return false;
        }
        byte* runs = (byte*)runArray;
        uint runIndex = *arrIdx;
        ulong runStartCluster = 0UL;
        ulong vcnStart = 0UL;
        ulong nextCluster = Module1.lngCurrCluster;
        // Each run's start offset is relative to the previous run, so run n's absolute start is
        // the sum of offsets 0 to n. Its first VCN is the sum of the lengths before it. Example:
        // run 0 at 1000 for 10 clusters and run 1 with offset -200 for 5 clusters put run 1 at
        // clusters 800 to 804, VCNs 10 to 14.
        for (uint i = 0U; i <= runIndex; i++)
        {
            runStartCluster += (ulong)(*(long*)(runs + i * 24U + 16U));
            if (i != runIndex)
            {
                vcnStart += (ulong)(*(long*)(runs + i * 24U + 8U));
            }
        }
        ulong runEndCluster = runStartCluster + (ulong)(*(long*)(runs + runIndex * 24U + 8U)) - 1UL;
        ulong vcnEnd = vcnStart + (ulong)(*(long*)(runs + runIndex * 24U + 8U)) - 1UL;
        bool readOk = true;
        bool result = false;
        while (*bytesInBuffer < bufferSize && runIndex < arrLen && readOk)
        {
            result = true;
            byte* run = runs + runIndex * 24U;
            bool isFirstCluster = false;
            // On the first call after initDataRunProcessing, reading starts at the run's first
            // cluster and does not advance lngCurrCount, which stays at VCN 0 for that cluster.
            if (Module1.blnIsFirstCall)
            {
                nextCluster = runStartCluster;
                Module1.blnIsFirstCall = false;
                isFirstCluster = true;
            }
            else if (Module1.lngCurrCount == vcnEnd)
            {
                // When the cursor sits on the run's last VCN, the next run is entered, and its
                // start is found by adding its offset to the previous start. Running out of runs
                // ends the call with false.
                runIndex += 1U;
                if (runIndex >= arrLen)
                {
                    result = false;
                    break;
                }
                run = runs + runIndex * 24U;
                runStartCluster += (ulong)(*(long*)(run + 16));
                runEndCluster = runStartCluster + (ulong)(*(long*)(run + 8)) - 1UL;
                vcnStart = vcnEnd + 1UL;
                vcnEnd = vcnStart + (ulong)(*(long*)(run + 8)) - 1UL;
                nextCluster = runStartCluster;
            }
            else
            {
                // Otherwise reading resumes at the cluster after the last one read by an earlier
                // call.
                nextCluster = Module1.lngCurrCluster + 1UL;
            }
            // A run with a stored offset of 0 has no clusters on disk. Its space is counted in
            // bytesInBuffer but left as the zeros written above, with no read.
            if (*(long*)(run + 16) == 0L)
            {
                if (isFirstCluster)
                {
                    *bytesInBuffer += Module1.lngClusterBytes;
                    isFirstCluster = false;
                }
                for (ulong vcn = Module1.lngCurrCount + 1UL; vcn <= vcnEnd && *bytesInBuffer < bufferSize; vcn++)
                {
                    *bytesInBuffer += Module1.lngClusterBytes;
                    Module1.lngCurrCount = Module1.lngCurrCount + 1UL;
                }
            }
            else
            {
                for (ulong cluster = nextCluster; cluster <= runEndCluster && *bytesInBuffer < bufferSize && readOk; cluster++)
                {
                    // Clusters become sectors by multiplying by lngClusterLen. For example,
                    // cluster 800 with 8 sectors per cluster reads sectors 6400 to 6407 through
                    // the shared driveHandle.
                    ulong sector = cluster * Module1.lngClusterLen;
                    readOk = Module1.readSectors(Module1.driveHandle, Module1.lngSectorBytes, sector, Module1.lngClusterLen, dataBuffer + *bytesInBuffer);
                    if (readOk)
                    {
                        *bytesInBuffer += Module1.lngClusterBytes;
                        // lngCurrCluster and lngCurrCount are updated after each cluster, so a
                        // later call continues exactly where this one stopped.
                        Module1.lngCurrCluster = cluster;
                        if (isFirstCluster)
                        {
                            isFirstCluster = false;
                        }
                        else
                        {
                            Module1.lngCurrCount = Module1.lngCurrCount + 1UL;
                        }
                    }
                }
            }
        }
        // A failed read makes the call return false even when earlier clusters are already in the
        // buffer. The run index is written back so that the next call resumes in the same run.
        if (!readOk)
        {
            result = false;
        }
        *arrIdx = runIndex;
        return result;
    }

    internal static unsafe void mapGUIDType(byte* dataBuff, uint* runningIdx, guidType* remapped)
    {
        if (dataBuff != null && runningIdx != null && remapped != null)
        {
            // Copies the 16 GUID bytes as stored, with no reordering, and advances the index by
            // 16.
            for (int i = 0; i < 16; i++)
            {
                ((byte*)remapped)[i] = dataBuff[*runningIdx];
                *runningIdx += 1U;
            }
        }
    }

    internal static unsafe char* getAnyNameString(byte* dataBuff, uint* runningIdx, uint nameLen)
    {
        char* result = null;
        if (dataBuff != null && runningIdx != null && nameLen != 0U)
        {
            // Reserves nameLen UTF-16 units plus a zero terminator, and the index advances 2 bytes
            // per unit. A zero length returns null and leaves the index unchanged. The caller
            // frees the buffer.
            uint size = (nameLen + 1U) * 2U;
            result = (char*)Module1.malloc(size);
            if (result != null)
            {
                Module1.memset(result, 0, size);
                for (uint i = 0U; i < nameLen; i++)
                {
                    *(ushort*)((byte*)result + i * 2U) = *(ushort*)(dataBuff + *runningIdx);
                    *runningIdx += 2U;
                }
            }
        }
        return result;
    }

    internal static unsafe ulong longintFromBytes(byte* buff, byte wordLen, [MarshalAs(UnmanagedType.U1)] bool blnSigned)
    {
        ulong result = 0UL;
        ulong part = 0UL;
        ulong shift = 0UL;
        byte byteCount;
        // Reads little-endian: byte i is shifted left by 8 × i, and lengths over 8 are clipped to
        // 8.
        if (wordLen <= 8)
        {
            byteCount = wordLen;
        }
        else
        {
            byteCount = 8;
        }
        byte totalBytes;
        // Signed values are sign-extended to 8 bytes from the top bit of the last byte read. Bytes
        // F0 FF give 65,520 unsigned, but signed they extend to 0xFFFFFFFFFFFFFFF0, which is -16
        // as a long. A length of 0 gives 0 either way.
        if (blnSigned)
        {
            totalBytes = 8;
        }
        else
        {
            totalBytes = byteCount;
        }
        bool negative = false;
        ulong fillByte = 255UL;
        for (byte i = 0; i < totalBytes; i++)
        {
            if (i < byteCount)
            {
                part = (ulong)buff[i];
                part <<= (int)shift;
                result |= part;
                shift += 8UL;
                if ((buff[i] & 128) != 0)
                {
                    negative = true;
                }
                else
                {
                    negative = false;
                }
            }
            else
            {
                if (!negative)
                {
                    break;
                }
                part = fillByte << (int)shift;
                result |= part;
                shift += 8UL;
            }
        }
        return result;
    }

    internal static unsafe DataRunUnpackedType* unpackDataRuns(byte* dataBuff, uint* runningIdx, uint bufferLen, uint* runCount)
    {
        DataRunUnpackedType* runs = null;
        *runCount = 0U;
        if (dataBuff != null && runningIdx != null && bufferLen != 0U)
        {
            uint remaining = bufferLen;
            // Decoding stops at a zero header byte or once bufferLen bytes have been used.
            // runCount must point to writable memory, since it is set to 0 before any other check.
            while (dataBuff[*runningIdx] != 0 && remaining != 0U)
            {
                byte header = dataBuff[*runningIdx];
                *runningIdx += 1U;
                remaining -= 1U;
                // Each header's low nibble gives the byte count of the cluster count, and its high
                // nibble that of the signed start offset. Example: header 0x21 followed by 18 34
                // 56 gives 24 clusters with offset 0x5634, or 22,068.
                byte lengthSize = (byte)(header & 15);
                byte offsetSize = (byte)((header & 240) >> 4);
                // A header whose sizes overrun the remaining bytes ends the parse, and the runs
                // already decoded are kept.
                if ((uint)(lengthSize + offsetSize) > remaining)
                {
                    remaining = 0U;
                }
                else
                {
                    // The array grows by one 24-byte record per run: header at 0, cluster count at
                    // 8, offset at 16. The caller frees it.
                    runs = (DataRunUnpackedType*)Module1.realloc(runs, (*runCount + 1U) * 24U);
                    if (runs == null)
                    {
                        break;
                    }
                    byte* run = (byte*)runs + *runCount * 24U;
                    *run = header;
                    *(long*)(run + 8) = (long)Module1.longintFromBytes(dataBuff + *runningIdx, lengthSize, false);
                    *runningIdx += lengthSize;
                    remaining -= lengthSize;
                    *(long*)(run + 16) = (long)Module1.longintFromBytes(dataBuff + *runningIdx, offsetSize, true);
                    *runningIdx += offsetSize;
                    remaining -= offsetSize;
                    *runCount += 1U;
                }
            }
        }
        return runs;
    }

    internal static unsafe IndexEntryType* mapIndexEntry(byte* dataBuff, uint* runningIdx, uint totalDataSize, uint* entryCount)
    {
        IndexEntryType* entries = null;
        if (dataBuff == null || runningIdx == null || entryCount == null)
        {
            return entries;
        }
        *entryCount = 0U;
        uint startIdx = *runningIdx;
        ushort consumed = 0;
        uint index = 0U;
        // Parsing stops when the bytes consumed reach totalDataSize or when an entry's 16-bit
        // length field at its offset 8 is 0. That terminating entry is not added.
        while (*runningIdx - startIdx < totalDataSize && *(ushort*)(dataBuff + *runningIdx + 8) != 0)
        {
            *entryCount += 1U;
            entries = (IndexEntryType*)Module1.realloc(entries, *entryCount * 32U);
            if (entries != null)
            {
                // Each 32-byte output record holds the 8-byte file reference at 0, the entry
                // length at 8, the 16-bit field at 10, flags at 12, three bytes at 13, a file-name
                // pointer at 16 and an 8-byte value at 24.
                byte* entry = (byte*)entries + index * 32U;
                Module1.memset(entry, 0, 32U);
                *(long*)entry = *(long*)(dataBuff + *runningIdx);
                *runningIdx += 8U;
                *(ushort*)(entry + 8) = *(ushort*)(dataBuff + *runningIdx);
                *runningIdx += 2U;
                *(ushort*)(entry + 10) = *(ushort*)(dataBuff + *runningIdx);
                *runningIdx += 2U;
                entry[12] = dataBuff[*runningIdx];
                *runningIdx += 1U;
                for (int i = 0; i < 3; i++)
                {
                    entry[13 + i] = dataBuff[*runningIdx];
                    *runningIdx += 1U;
                }
                // A non-zero value at offset 10 means a file-name attribute follows, which
                // mapFileNameAttr parses. The index is then padded to the next multiple of 8,
                // counted from the start of the entries.
                if (*(ushort*)(entry + 10) != 0)
                {
                    *(void**)(entry + 16) = Module1.mapFileNameAttr(dataBuff, runningIdx, false);
                    while ((*runningIdx - startIdx) % 8U != 0U)
                    {
                        *runningIdx += 1U;
                    }
                }
                else
                {
                    *(void**)(entry + 16) = null;
                }
                // Flag bit 1 adds an 8-byte value after the name.
                if ((entry[12] & 1) != 0)
                {
                    *(long*)(entry + 24) = *(long*)(dataBuff + *runningIdx);
                    *runningIdx += 8U;
                }
                // The index is finally set from the declared entry lengths, so the next entry is
                // placed correctly even if an entry's fields used a different number of bytes. For
                // example, lengths 0x68 and 0x10 put the third entry at start + 120.
                consumed = (ushort)(consumed + *(ushort*)(entry + 8));
                if (*runningIdx - startIdx != consumed)
                {
                    *runningIdx = startIdx + consumed;
                }
            }
            index += 1U;
        }
        return entries;
    }

    internal static unsafe AttrDataEntryType* mapAttrDataEntry(byte* dataBuff, uint* runningIdx)
    {
        AttrDataEntryType* result = null;
        // Nothing is parsed when the buffer's first byte is 0. Otherwise a 160-byte record is
        // filled from 64 UTF-16 units, four 32-bit fields and two 64-bit fields, advancing the
        // index by 160 in total.
        if (dataBuff != null && runningIdx != null && *dataBuff != 0)
        {
            result = (AttrDataEntryType*)Module1.malloc(160U);
            if (result != null)
            {
                byte* entry = (byte*)result;
                Module1.memset(result, 0, 160U);
                for (uint i = 0U; i < 64U; i++)
                {
                    *(ushort*)(entry + i * 2U) = *(ushort*)(dataBuff + *runningIdx);
                    *runningIdx += 2U;
                }
                *(int*)(entry + 128) = *(int*)(dataBuff + *runningIdx);
                *runningIdx += 4U;
                *(int*)(entry + 132) = *(int*)(dataBuff + *runningIdx);
                *runningIdx += 4U;
                *(int*)(entry + 136) = *(int*)(dataBuff + *runningIdx);
                *runningIdx += 4U;
                *(int*)(entry + 140) = *(int*)(dataBuff + *runningIdx);
                *runningIdx += 4U;
                *(long*)(entry + 144) = *(long*)(dataBuff + *runningIdx);
                *runningIdx += 8U;
                *(long*)(entry + 152) = *(long*)(dataBuff + *runningIdx);
                *runningIdx += 8U;
            }
        }
        return result;
    }

    internal static unsafe RootDirDataType* mapRootDirData(byte* dataBuff, uint* runningIdx)
    {
        RootDirDataType* result = null;
        if (dataBuff != null && runningIdx != null)
        {
            // Fills a 16-byte record from two 32-bit and four 16-bit fields, advancing the index
            // by 16. The caller frees it.
            result = (RootDirDataType*)Module1.malloc(16U);
            if (result != null)
            {
                byte* entry = (byte*)result;
                Module1.memset(result, 0, 16U);
                *(int*)entry = *(int*)(dataBuff + *runningIdx);
                *runningIdx += 4U;
                *(int*)(entry + 4) = *(int*)(dataBuff + *runningIdx);
                *runningIdx += 4U;
                *(ushort*)(entry + 8) = *(ushort*)(dataBuff + *runningIdx);
                *runningIdx += 2U;
                *(ushort*)(entry + 10) = *(ushort*)(dataBuff + *runningIdx);
                *runningIdx += 2U;
                *(ushort*)(entry + 12) = *(ushort*)(dataBuff + *runningIdx);
                *runningIdx += 2U;
                *(ushort*)(entry + 14) = *(ushort*)(dataBuff + *runningIdx);
                *runningIdx += 2U;
            }
        }
        return result;
    }

    internal static unsafe void clearMFTDataRunData()
    {
        // The run list is dropped here, not freed, so whoever owns the runs must release them
        // before calling this.
        Module1.dataRuns = null;
        Module1.dataRunCount = 0U;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool filenameFitsRecyclerNamingConvention(char* filename, string* originalDrive, uint* deletionNo)
    {
        string fileName = null;
        string baseName = null;
        string driveLetter = null;
        string numberText = null;
        bool result = false;
        if (filename != null && originalDrive != null && deletionNo != null)
        {
            // Accepts names made of a D, a letter and a decimal number, with any extension; for
            // example, Dc12.txt gives drive c and number 12. Only an upper-case D is accepted
            // first, and a base name of two characters or fewer fails.
            fileName = new string(filename);
            if (fileName.StartsWith("D"))
            {
                try
                {
                    baseName = Path.GetFileNameWithoutExtension(fileName);
                    if (baseName.Length > 2)
                    {
                        driveLetter = baseName.Substring(1, 1);
                        if ((driveLetter.CompareTo("A") >= 0 && driveLetter.CompareTo("Z") <= 0) || (driveLetter.CompareTo("a") >= 0 && driveLetter.CompareTo("z") <= 0))
                        {
                            numberText = baseName.Substring(2);
                            int deletionNumber;
                            if (int.TryParse(numberText, out deletionNumber))
                            {
                                result = true;
                                *originalDrive = driveLetter;
                                *deletionNo = (uint)deletionNumber;
                            }
                        }
                    }
                }
                catch (ArgumentException)
                {
                    // GetFileNameWithoutExtension can throw ArgumentException for characters a
                    // path may not hold. Such names are treated as not fitting.
                    result = false;
                }
            }
        }
        return result;
    }

    internal static unsafe void deallocStdAttrHeader(StdAttrHeaderType* data)
    {
        if (data != null)
        {
            // The byte at offset 8 chooses which buffers the header owns. When it is non-zero, the
            // pointers at 72 and 64 are freed; otherwise the one at 24 is. The header itself is
            // freed last.
            if (*((byte*)data + 8L) != 0)
            {
                Module1.free((void*)(*(int*)((byte*)data + 72L)));
                Module1.free((void*)(*(int*)((byte*)data + 64L)));
            }
            else
            {
                Module1.free((void*)(*(int*)((byte*)data + 24L)));
            }
            Module1.free(data);
        }
    }

    /// <summary>
    /// Every attribute type here follows one pattern. Its first field points to a standard header,
    /// released by deallocStdAttrHeader, then its own buffers are freed, then the attribute itself.
    /// free ignores null pointers, so unset buffers cause no error, and a null attribute is
    /// skipped.
    /// </summary>
    internal static unsafe void deallocStdInformationAttr(StdInformationAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free(data);
        }
    }

    internal static unsafe void deallocAttrListAttr(AttrListAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free(data);
        }
    }

    internal static unsafe void deallocFileNameAttr(FileNameAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            // The file-name attribute also owns the name buffer pointed to at offset 76.
            Module1.free(*(void**)((byte*)data + 76L));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocObjectIDAttr(ObjectIDAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free(data);
        }
    }

    internal static unsafe void deallocSecDescAttr(SecDescAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            // Like the volume-name, data, bitmap and logged-stream attributes, this one owns a
            // single buffer at offset 4.
            Module1.free((void*)(*(int*)((byte*)data + 4L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocVolumeNameAttr(VolumeNameAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free((void*)(*(int*)((byte*)data + 4L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocVolumeInfoAttr(VolumeInfoAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free(data);
        }
    }

    internal static unsafe void deallocDataAttr(DataAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free((void*)(*(int*)((byte*)data + 4L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocIndexAllocAttr(IndexAllocAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free(data);
        }
    }

    internal static unsafe void deallocBitmapAttr(BitmapAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free((void*)(*(int*)((byte*)data + 4L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocReparsePointAttr(ReparsePointAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            // Owns two buffers, at offsets 12 and 24.
            Module1.free((void*)(*(int*)((byte*)data + 12L)));
            Module1.free((void*)(*(int*)((byte*)data + 24L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocEAInfoAttr(EAInfoAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free(data);
        }
    }

    internal static unsafe void deallocEAAttr(EAAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            // Owns two buffers, at offsets 12 and 16.
            Module1.free((void*)(*(int*)((byte*)data + 12L)));
            Module1.free((void*)(*(int*)((byte*)data + 16L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocLoggedUtilStreamAttr(LoggedUtilStreamAttrType* data)
    {
        if (data != null)
        {
            Module1.deallocStdAttrHeader(*(StdAttrHeaderType**)data);
            Module1.free((void*)(*(int*)((byte*)data + 4L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocMFTFileRecHeader(MFTFileRecHeaderType* data)
    {
        if (data != null)
        {
            // Besides the header record itself, only the buffer at offset 48 is owned.
            Module1.free((void*)(*(int*)((byte*)data + 48L)));
            Module1.free(data);
        }
    }

    internal static unsafe void deallocIndexBufferHeader(IndexBufferRecHeaderType* data)
    {
        if (data != null)
        {
            // The pointer at offset 44 is tested before it is freed, as are the three item buffers
            // below.
            if (*(int*)((byte*)data + 44L) != 0)
            {
                Module1.free((void*)(*(int*)((byte*)data + 44L)));
            }
            Module1.free(data);
        }
    }

    internal static unsafe void deallocIndexBufferItem(IndexBufferRecItemType* data)
    {
        if (data != null)
        {
            if (*(int*)((byte*)data + 84L) != 0)
            {
                Module1.free((void*)(*(int*)((byte*)data + 84L)));
            }
            if (*(int*)((byte*)data + 88L) != 0)
            {
                Module1.free((void*)(*(int*)((byte*)data + 88L)));
            }
            if (*(int*)((byte*)data + 92L) != 0)
            {
                Module1.free((void*)(*(int*)((byte*)data + 92L)));
            }
            Module1.free(data);
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool sentryIsOk(std.ap.sentry* sentry)
    {
        // The sentry's status is the byte at offset 4, and any non-zero value reads as usable.
        bool result = *((byte*)sentry + 4L) != 0;
        return result;
    }

    internal class Progress
    {
        /// <summary>
        /// __Cold is the zero default that every Progress.State field starts with, and the Reset
        /// methods restore it.
        /// </summary>
        internal enum State
        {
            @__Cold,
            @__Running,
            @__Done
        }
    }
}

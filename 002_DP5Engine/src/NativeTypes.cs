using System;
using System.Runtime.InteropServices;

// Native types that the code ported from C++ points at or reads by offset. Layouts follow the offsets the code reads.

namespace std
{
    internal struct locale { internal struct facet { } internal struct id { } }
    internal struct ac { }
    internal struct ag { }
    internal struct ap { internal struct sentry { } }
    internal struct aq { }
    internal struct ar { }
    internal struct ax { }
    internal struct dm { }
    internal struct yh { }
    internal struct exception { }
    internal struct bad_cast { }
    internal struct logic_error { }
    internal struct runtime_error { }
    internal struct ios_base { }
    internal struct _Container_base_aux { }
    internal struct _Fac_node { }
}

internal struct LanguageSupport { }
internal struct _bstr_t { internal struct Data_t { } }
internal struct _variant_t { }
internal struct HKEY__ { }
internal struct HWND__ { }
internal struct HINSTANCE__ { }
internal struct _iobuf { }
internal struct _OVERLAPPED { }
internal struct _SECURITY_ATTRIBUTES { }
internal struct _diskfree_t { }
internal struct localeinfo_struct { }
internal struct _s__ThrowInfo { }
internal struct tagSAFEARRAY { }

[StructLayout(LayoutKind.Sequential)]
internal struct tagVARIANT
{
    internal ushort vt;
    internal ushort wReserved1, wReserved2, wReserved3;
    internal long llVal;
    internal IntPtr pRecInfo;
}

[StructLayout(LayoutKind.Sequential)]
internal struct _LARGE_INTEGER
{
    internal long QuadPart;
}

[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
internal unsafe struct _SHFILEINFOW
{
    internal IntPtr hIcon;
    internal int iIcon;
    internal uint dwAttributes;
    internal fixed char szDisplayName[260];
    internal fixed char szTypeName[80];
}

// A partition record of the MBR, unpacked: boot flag, start head, start sector, start cylinder, system id,
// end head, end sector, end cylinder, relative sector, total sectors.
[StructLayout(LayoutKind.Explicit, Size = 20)]
internal struct FPartRecType
{
    [FieldOffset(0)] internal byte BootIndicator;
    [FieldOffset(1)] internal byte StartHead;
    [FieldOffset(2)] internal byte StartSector;
    [FieldOffset(4)] internal ushort StartCylinder;
    [FieldOffset(6)] internal byte SystemId;
    [FieldOffset(7)] internal byte EndHead;
    [FieldOffset(8)] internal byte EndSector;
    [FieldOffset(10)] internal ushort EndCylinder;
    [FieldOffset(12)] internal uint RelativeSector;
    [FieldOffset(16)] internal uint TotalSectors;
}

[StructLayout(LayoutKind.Sequential, Size = 32)] internal struct FATNormalDirRecord { }
[StructLayout(LayoutKind.Sequential, Size = 34)] internal struct FATExtendedDirRecord { }
[StructLayout(LayoutKind.Sequential, Size = 24)] internal struct DataRunUnpackedType { }
[StructLayout(LayoutKind.Sequential, Size = 32)] internal struct IndexEntryType { }
[StructLayout(LayoutKind.Sequential, Size = 160)] internal struct AttrDataEntryType { }
[StructLayout(LayoutKind.Sequential, Size = 16)] internal struct RootDirDataType { }
[StructLayout(LayoutKind.Sequential, Size = 16)] internal struct guidType { }
[StructLayout(LayoutKind.Sequential, Size = 96)] internal struct FileNameAttrType { }
internal struct StdAttrHeaderType { }
internal struct StdInformationAttrType { }
internal struct AttrListAttrType { }
internal struct ObjectIDAttrType { }
internal struct SecDescAttrType { }
internal struct VolumeNameAttrType { }
internal struct VolumeInfoAttrType { }
internal struct DataAttrType { }
internal struct IndexAllocAttrType { }
internal struct BitmapAttrType { }
internal struct ReparsePointAttrType { }
internal struct EAInfoAttrType { }
internal struct EAAttrType { }
internal struct LoggedUtilStreamAttrType { }
internal struct MFTFileRecHeaderType { }
internal struct IndexBufferRecHeaderType { }
internal struct IndexBufferRecItemType { }

internal enum TFileSystem
{
    FAT_UNKNOWN,
    FAS_FAT12,
    FAS_FAT16,
    FAS_FAT32
}

internal struct _GUID { }
internal struct IUnknown { }
internal struct _EXCEPTION_POINTERS { }

namespace DP5Engine
{
    public enum FileTypeCode
    {
        UNKNOWN = 0
    }
}
internal struct MFTFileRecGenericType { }

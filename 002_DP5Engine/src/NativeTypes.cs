using System;
using System.Runtime.InteropServices;

// Native types that the code ported from C++ points at or reads by offset. Layouts follow the offsets the code reads.

namespace std
{
    internal struct locale { internal struct facet { } internal struct id { } }
    internal struct basic_string { }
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

// A FAT short directory entry as Module1.mapNormalDirEntry copies it: the 32 bytes as on disk.
[StructLayout(LayoutKind.Explicit, Size = 32)]
internal unsafe struct FATNormalDirRecord
{
    [FieldOffset(0)] internal fixed byte Name[11];
    [FieldOffset(11)] internal byte Attr;
    [FieldOffset(12)] internal byte NTRes;
    [FieldOffset(13)] internal byte CrtTimeTenth;
    [FieldOffset(14)] internal ushort CrtTime;
    [FieldOffset(16)] internal ushort CrtDate;
    [FieldOffset(18)] internal ushort LstAccDate;
    [FieldOffset(20)] internal ushort FstClusHI;
    [FieldOffset(22)] internal ushort WrtTime;
    [FieldOffset(24)] internal ushort WrtDate;
    [FieldOffset(26)] internal ushort FstClusLO;
    [FieldOffset(28)] internal uint FileSize;
}
// A FAT long-name entry as Module1.mapLongDirEntry unpacks it: the name parts' characters aligned.
[StructLayout(LayoutKind.Explicit, Size = 34)]
internal unsafe struct FATExtendedDirRecord
{
    [FieldOffset(0)] internal byte Ord;
    [FieldOffset(2)] internal fixed char Name1[5];
    [FieldOffset(12)] internal byte Attr;
    [FieldOffset(13)] internal byte Type;
    [FieldOffset(14)] internal byte Chksum;
    [FieldOffset(16)] internal fixed char Name2[6];
    [FieldOffset(28)] internal ushort FstClusLO;
    [FieldOffset(30)] internal fixed char Name3[2];
}
[StructLayout(LayoutKind.Sequential, Size = 24)] internal struct DataRunUnpackedType { }
[StructLayout(LayoutKind.Sequential, Size = 32)] internal struct IndexEntryType { }
[StructLayout(LayoutKind.Sequential, Size = 160)] internal struct AttrDataEntryType { }
[StructLayout(LayoutKind.Sequential, Size = 16)] internal struct RootDirDataType { }
[StructLayout(LayoutKind.Sequential, Size = 16)] internal struct guidType { }
// A $FILE_NAME attribute as Module1.mapFileNameAttr unpacks it: the attribute header (none kept), the attribute's
// body as on disk (parent reference to namespace), the name (from Module1.malloc); deallocFileNameAttr frees both.
[StructLayout(LayoutKind.Explicit, Size = 96)]
internal unsafe struct FileNameAttrType
{
    [FieldOffset(0)] internal StdAttrHeaderType* Header;
    [FieldOffset(8)] internal ulong ParentRef;
    [FieldOffset(16)] internal ulong CreateTime;
    [FieldOffset(24)] internal ulong ModifyTime;
    [FieldOffset(32)] internal ulong MFTModifyTime;
    [FieldOffset(40)] internal ulong AccessTime;
    [FieldOffset(48)] internal ulong AllocatedSize;
    [FieldOffset(56)] internal ulong RealSize;
    [FieldOffset(64)] internal uint Flags;
    [FieldOffset(68)] internal uint ReparseValue;
    [FieldOffset(72)] internal byte NameLength;
    [FieldOffset(73)] internal byte NameSpace;
    [FieldOffset(76)] internal char* FileName;
}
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
// The header of an MFT FILE record, followed in memory by the rest of the record (Module1.mftRecFromFileRef).
[StructLayout(LayoutKind.Explicit)]
internal struct MFTFileRecGenericType
{
    [FieldOffset(20)] internal ushort AttrOffset;
    [FieldOffset(22)] internal ushort Flags;
    [FieldOffset(24)] internal uint BytesInUse;
}

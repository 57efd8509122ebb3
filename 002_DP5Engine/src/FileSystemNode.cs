/*
 * Holds the data recorded for one file-system entry. Each node can point to its parent node
 * through ParentDirectory, so nodes form a tree that is walked upward from child to root. Every
 * member is a plain get/set pair with no checks.
 */
using System;
using System.Runtime.InteropServices;


namespace DP5Engine
{
  [CLSCompliant(true)]
  public class FileSystemNode {

    /// <summary>
    /// Name and parent start null, so a new node has no name and counts as a root until
    /// ParentDirectory is set.
    /// </summary>
    public FileSystemNode() {
        name = null;
        parentDir = null;
    }
    private string name;
    private FileSystemNode parentDir;
    private uint cluster;
    private byte flags;
    private byte condition;
    private bool encrypted;
    private ulong mftEntry;

    public string Name {
        get => name;
        set => name = value;
    }
    public FileSystemNode ParentDirectory
    {
        get => parentDir;
        set => parentDir = value;
    }
    public uint Cluster
    {
        get => cluster;
        set => cluster = value;
    }
    public byte FileSystemBitmask
    {
        get => flags;
        set => flags = value;
    }
    public byte Condition
    {
        get => condition;
        set => condition = value;
    }
    public bool Encrypted
    {
        // The U1 marshalling makes the flag cross interop boundaries as a single byte.
        [return: MarshalAs(UnmanagedType.U1)]
        get => encrypted;
        [param: MarshalAs(UnmanagedType.U1)]
        set => encrypted = value;
    }
    public ulong MFTEntry
    {
        get => mftEntry;
        set => mftEntry = value;
    }
  }

}

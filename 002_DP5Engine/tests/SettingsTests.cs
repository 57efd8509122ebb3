using System;
using System.IO;
using System.Runtime.CompilerServices;
using DP5Engine;
using Xunit;

/// <summary>
/// The program's settings: the file types in settings.ir4.
/// </summary>
public class SettingsTests
{
    // The parameter file the program ships, found from this source file's place in the tree.
    private static string ShippedSettings([CallerFilePath] string here = "")
    {
        return Path.Combine(Path.GetDirectoryName(here), "..", "..", "001_DP5DemoForms", "src", "settings.ir4");
    }

    // The extension of the file type whose start signature the bytes match, or null; the signature found.
    private static unsafe string MatchStart(SupportedFileTypeSet types, byte[] bytes, ref FileSignature signature)
    {
        string extension = null;
        fixed (byte* data = bytes)
        {
            types.FindMatchingStart(data, 0, ref signature, ref extension);
        }
        return extension;
    }

    [Theory]
    [InlineData(false, 5, null)]
    [InlineData(true, 6, "bmp")]
    public void ShippedFileTypesLoad(bool enableAllTypes, int count, string bitmapMatch)
    {
        SupportedFileTypeSet types = new SupportedFileTypeSet(enableAllTypes);
        FileSignature signature = null;

        types.LoadFromFile(ShippedSettings());

        Assert.Equal(count, types.ItemCount);
        Assert.Equal("jpg", MatchStart(types, new byte[] { 0xFF, 0xD8, 0xFF, 0xE0, 0x00, 0x10 }, ref signature));
        Assert.Equal("FFD9", signature.EndToString(0));
        // the bitmap type's search is off: only the edit mode set holds it
        Assert.Equal(bitmapMatch, MatchStart(types, new byte[] { 0x42, 0x4D, 0x36, 0x30, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 }, ref signature));
    }

    [Theory]
    [InlineData(null, typeof(FileNotFoundException))]
    [InlineData("<FileTypes><FileType", typeof(InvalidDataException))]
    [InlineData("<Signatures />", typeof(InvalidDataException))]
    [InlineData("<FileTypes><FileType Extension=\"jpg\" AllowSearch=\"true\"><Signature Start=\"FFD8F\" /></FileType></FileTypes>", typeof(InvalidDataException))]
    public void MissingOrMalformedFileRaisesNamingIt(string content, Type expected)
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".ir4");
        if (content != null)
        {
            File.WriteAllText(path, content);
        }
        try
        {
            Exception ex = Assert.Throws(expected, () => new SupportedFileTypeSet().LoadFromFile(path));
            Assert.Contains(path, ex.Message);
        }
        finally
        {
            File.Delete(path);
        }
    }
}

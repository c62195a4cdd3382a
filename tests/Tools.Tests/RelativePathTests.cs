/*
 * Convert climbs from the folder to the shared base (C:\a\b\c up two levels to C:\a), then
 * descends to the file; paths with no shared base throw ArgumentException.
 */
using Xunit;

public class RelativePathTests
{
    [Fact]
    public void ConvertGivesPathRelativeToFolder()
    {
        Assert.Equal(@"..\..\d\f.txt", Tools.RelativePath.Convert(@"C:\a\b\c", @"C:\a\d\f.txt"));
    }

    [Fact]
    public void ConvertThrowsWithoutCommonBase()
    {
        Assert.Throws<System.ArgumentException>(() => Tools.RelativePath.Convert(@"C:\a", @"D:\a\f.txt"));
    }
}

/*
 * Checks ReadDLLResources and its Subset variant against the strings.dll fixture: strings by id,
 * id range or id list, and menu item strings, with missing ids or files giving empty results.
 */
using SybeVo.GetFileInfo;
using Xunit;
using Subset = SybeVo.GetFileInfo.Subset.ReadDLLResources;

public class ReadDLLResourcesTests
{
    [Fact]
    public void LoadStringById()
    {
        Assert.Equal("first", ReadDLLResources.LoadString("strings.dll", 256, 100));
        Assert.Equal("日本語の文字列", Subset.LoadString("strings.dll", 256, 200));
        // With 4 in place of 256, the text is cut to three characters; a missing file gives an
        // empty string.
        Assert.Equal("fir", ReadDLLResources.LoadString("strings.dll", 4, 100));
        Assert.Equal("", ReadDLLResources.LoadString("missing.dll", 256, 100));
    }

    [Fact]
    public void LoadStringByRangeEndsBeforeEndAndDropsMissingIds()
    {
        // The end is exclusive, so 100 to 103 asks for 100, 101 and 102. Id 102 does not exist and
        // is dropped, and 103 is "fourth".
        Assert.Equal(new[] { "first", "second" }, ReadDLLResources.LoadString("strings.dll", 256, 100u, 103u));
        Assert.Equal(new[] { "first", "second", "fourth" }, Subset.LoadString("strings.dll", 256, 100u, 104u));
    }

    [Fact]
    public void LoadStringByListDropsMissingIds()
    {
        // List order is kept: 103 gives "fourth", 102 is dropped, and 100 gives "first".
        Assert.Equal(new[] { "fourth", "first" }, ReadDLLResources.LoadString("strings.dll", 256, new uint[] { 103, 102, 100 }));
        Assert.Equal(new[] { "second" }, Subset.LoadString("strings.dll", 256, new uint[] { 999, 101 }));
    }

    [Fact]
    public void LoadMenuStringsGivesOneEntryPerParameter()
    {
        // A missing item (99) or missing menu (301) yields "", which keeps one result per
        // parameter.
        Assert.Equal(new[] { "Refresh", "Back", "", "" }, ReadDLLResources.LoadMenuStrings("strings.dll",
            new ReadDLLResources.LoadMenuStringsParameter(300, 11), new ReadDLLResources.LoadMenuStringsParameter(300, 12),
            new ReadDLLResources.LoadMenuStringsParameter(300, 99), new ReadDLLResources.LoadMenuStringsParameter(301, 11)));
        Assert.Equal(new[] { "Open" }, Subset.LoadMenuStrings("strings.dll", new Subset.LoadMenuStringsParameter(300, 10)));
        Assert.Equal("Back", Subset.LoadMenuString("strings.dll", 300, 12));
        Assert.Equal("", Subset.LoadMenuString("missing.dll", 300, 12));
    }
}

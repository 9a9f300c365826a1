/*
 * Checks that the dialogs' titles come from a Japanese language file beside the test assembly. The
 * culture is switched to ja-JP and the current folder is moved away. A file that lacks texts
 * leaves every text in English, and Dispose restores the culture and folder and removes the copied
 * file.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using SybeVo.Windows.Forms;
using OpenFileDialog = SybeVo.Windows.Forms.OpenFileDialog;
using SaveFileDialog = SybeVo.Windows.Forms.SaveFileDialog;
using Xunit;

/// <summary>The dialogs' texts: English, or all of them from the user's language file.</summary>
[Collection("device")]
public class TextsTests : IDisposable
{
    /// <summary>
    /// Both are saved here so Dispose can put them back after each test.
    /// </summary>
    private readonly CultureInfo culture = Thread.CurrentThread.CurrentCulture;
    private readonly string folder = Environment.CurrentDirectory;
    private static readonly string Here = AppDomain.CurrentDomain.BaseDirectory;
    private static readonly string Mui = Path.Combine(Here, "FileDialog.dll.0411.mui");

    /// <summary>The language file lies beside the assembly, as on the device, not in the current folder.</summary>
    public TextsTests()
    {
        Environment.CurrentDirectory = Path.GetTempPath();
        Thread.CurrentThread.CurrentCulture = new CultureInfo("ja-JP");
    }

    public void Dispose()
    {
        Thread.CurrentThread.CurrentCulture = culture;
        Environment.CurrentDirectory = folder;
        File.Delete(Mui);
    }

    [Theory]
    [InlineData(null, "Open", "Save As")]
    [InlineData("texts.dll", "開く", "名前を付けて保存")]
    [InlineData("texts-short.dll", "Open", "Save As")]
    public void TextsComeFromACompleteLanguageFile(string file, string open, string saveAs)
    {
        // A null file leaves no language file, so English is expected. texts-short.dll stands for
        // an incomplete file.
        if (file != null) File.Copy(Path.Combine(Here, file), Mui, true);
        Assert.Equal(open, new OpenFileDialog().Text);
        Assert.Equal(saveAs, new SaveFileDialog().Text);
    }
}

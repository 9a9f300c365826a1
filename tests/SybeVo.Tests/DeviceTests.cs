/*
 * Checks the device-facing calls against the environment. The platform and OEM text follow
 * COREDLL_PLATFORM and COREDLL_OEMINFO, and special folder numbers map to device paths.
 * WinAPIException adds the system text, and file icons come at the small-icon size and can be
 * inverted. The shared "device" collection keeps xUnit from running these tests alongside the
 * dialog tests, which set the same variables.
 */
using System;
using System.Drawing;
using OpenNETCF.Win32;
using SybeVo.GetFileInfo;
using SybeVo.GetFolderInfo;
using SybeVo.WMDevice.Subset;
using Xunit;

[Collection("device")]
public class DeviceTests
{
    [Fact]
    public void PlatformFollowsTheDevice()
    {
        try
        {
            // With the variable unset, the platform is PocketPC.
            Assert.Equal(PlatformInfo.Platform.PocketPC, PlatformInfo.GetPlatform());
            Environment.SetEnvironmentVariable("COREDLL_PLATFORM", "SmartPhone");
            Assert.Equal(PlatformInfo.Platform.Smartphone, PlatformInfo.GetPlatform());
            // A value other than SmartPhone, here Other, gives WindowsCE.
            Environment.SetEnvironmentVariable("COREDLL_PLATFORM", "Other");
            Assert.Equal(PlatformInfo.Platform.WindowsCE, PlatformInfo.GetPlatform());
            Environment.SetEnvironmentVariable("COREDLL_OEMINFO", "Test Phone");
            Assert.Equal("Test Phone", PlatformInfo.GetOEMInfo().TrimEnd('\0'));
        }
        finally
        {
            // Cleared in finally so that a failed assertion does not leave these variables set for
            // later tests.
            Environment.SetEnvironmentVariable("COREDLL_PLATFORM", null);
            Environment.SetEnvironmentVariable("COREDLL_OEMINFO", null);
        }
        Assert.Equal(PlatformInfo.OSEdition.Unknown, PlatformInfo.GetPlatformEdition(PlatformInfo.Platform.PocketPC));
    }

    [Fact]
    public void SpecialFolderPath()
    {
        Assert.Equal("\\My Documents", SHFolderInfo.GetSpecialFolderPath(5));
        Assert.Equal("\\Program Files", SHFolderInfo.GetSpecialFolderPath(SHFolderInfo.SpecialFolderType.ProgramFiles));
        Assert.Throws<ArgumentException>(() => SHFolderInfo.GetSpecialFolderPath(0x99));
    }

    [Fact]
    public void WinAPIExceptionCarriesTheSystemText()
    {
        WinAPIException known = new WinAPIException("Open", 2);
        Assert.Equal("Open " + new System.ComponentModel.Win32Exception(2).Message, known.Message);
        Assert.Equal(2, known.Win32Error);
        // A code with no system text gets "Error" followed by the number in decimal and hex:
        // 123456 is 0x1E240.
        Assert.Equal("Open Error 123456 (0x1E240)", new WinAPIException("Open", 123456).Message);
    }

    [Fact]
    public void FileIconsAreSmallIconsAndCanBeInverted()
    {
        SHFileInfo.SHGFI flags = SHFileInfo.SHGFI.SmallIcon | SHFileInfo.SHGFI.UseFileAttributes;
        Icon icon = SHFileIcon.GetFileIcon("any.txt", SHFileInfo.FILEATT.Unknown, flags, false, false);
        Assert.Equal(new Size(SHFileIcon.GetSystemMetrics(49), SHFileIcon.GetSystemMetrics(50)), icon.Size);
        Icon negative = SHFileIcon.GetFileIcon("any.txt", SHFileInfo.FILEATT.Unknown, flags, false, true);
        // The plain icon's corner pixel is opaque white, so inverting gives 255 - 255 = 0 in each
        // colour channel, with alpha kept at 255.
        Assert.Equal(Color.FromArgb(255, 255, 255, 255), icon.ToBitmap().GetPixel(0, 0));
        Assert.Equal(Color.FromArgb(255, 0, 0, 0), negative.ToBitmap().GetPixel(0, 0));
        // Without UseFileAttributes the shell looks for the file itself. The lookup fails, so
        // GetFileIcon throws.
        Assert.Throws<WinAPIException>(() => SHFileIcon.GetFileIcon("missing.txt", SHFileInfo.FILEATT.Unknown, SHFileInfo.SHGFI.SmallIcon, false, false));
    }
}

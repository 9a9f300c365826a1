// The libraries' public calls from the command line:
//   Example.exe open | save | folder
//   Example.exe strings DLL ID...
//   Example.exe folder-path N
using System;
using DialogResult = System.Windows.Forms.DialogResult;
using SybeVo.GetFileInfo;
using SybeVo.GetFolderInfo;
using SybeVo.Windows.Forms;
using SybeVo.WMDevice.Subset;

static class Example
{
    [STAThread]
    static int Main(string[] args)
    {
        // With no argument the switch gets "", which matches no case, so the usage text is printed
        // and the exit code is 2.
        switch (args.Length > 0 ? args[0] : "")
        {
            case "open":
                return Show(FileDialogFactory.MakeOpenFileDialog());
            case "save":
                return Show(FileDialogFactory.MakeSaveFileDialog());
            case "folder":
                // A Smartphone gets the base dialog and any other platform gets the PPC subclass;
                // both are used through the base type.
                FolderBrowserDialog folder = PlatformInfo.GetPlatform() == PlatformInfo.Platform.Smartphone
                    ? new FolderBrowserDialog() : new FolderBrowserDialogPPC();
                DialogResult result = folder.ShowDialog();
                Console.WriteLine(result == DialogResult.OK ? folder.SelectedPath : "cancelled");
                folder.Dispose();
                return 0;
            case "strings":
                // args[1] is the DLL name. Each later argument is an ID parsed as uint, so an
                // argument that is not a number throws.
                for (int i = 2; i < args.Length; i++)
                    Console.WriteLine(args[i] + ": " + ReadDLLResources.LoadString(args[1], 2048, uint.Parse(args[i])));
                return 0;
            case "folder-path":
                // Needs args[1]; its number is passed to GetSpecialFolderPath as it is.
                Console.WriteLine(SHFolderInfo.GetSpecialFolderPath(int.Parse(args[1])));
                return 0;
        }
        Console.Error.WriteLine("usage: Example.exe open|save|folder | strings DLL ID... | folder-path N");
        return 2;
    }

    /// <summary>
    /// The save dialog is passed here too, so it is usable as an OpenFileDialog. The exit code is 0
    /// whether a file was chosen or the dialog was cancelled.
    /// </summary>
    static int Show(OpenFileDialog dialog)
    {
        DialogResult result = dialog.ShowDialog();
        Console.WriteLine(result == DialogResult.OK ? dialog.FileName : "cancelled");
        dialog.Dispose();
        return 0;
    }
}

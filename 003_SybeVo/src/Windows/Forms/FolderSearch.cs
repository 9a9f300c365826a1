/*
 * Lists the contents of one folder as a sortable ArrayList of Entry objects, and offers static
 * path helpers that keep browsing inside an optional root. Location is the current folder. Setting
 * it resolves the full path, checks that the path lies inside RootFolderPath when a root is set,
 * and requires the folder to exist. GetFolder and GetFile append folder and file entries that
 * match semicolon-separated patterns, then sort the list with one shared EntryComparer whose key
 * and direction are changed through SortKey and Sorting. Reset empties the list between listings.
 * File type names are read from registry class keys and cached per extension in ExtTypeTable.
 */
#region Using

using System;
using System.IO;
using System.Collections;
using System.Text.RegularExpressions;
using OpenNETCF.Win32;
using SybeVo.WMDevice.Subset;

#endregion

namespace SybeVo.Windows.Forms
{
    #region Enums

    /// <summary>
    /// RootFolder's Type
    /// NotRoot : The path is not root path
    /// RootWithOutVolume : The path is not show volume name, example : \
    /// RootWithVolume : the path is show volume name, example : C:\
    /// UNCRoot : the path is shared folder in network, example : \\ip\foldername
    /// </summary>
    enum RootFolderType
    {
        NotRoot,
        RootWithOutVolume, 
        RootWithVolume,
        UNCRoot 
    };

    #endregion

	/// <summary>
	/// Summary description for FolderSearch.
	/// </summary>
    internal class FolderSearch: System.Collections.ArrayList
    {

        #region Fields

        /// <summary>
        /// Localized strings for the current platform. They supply the type names that GetExtString
        /// returns and ExtTypeTable stores.
        /// </summary>
        internal LoadString ls;

        #endregion

        #region Constructor and Destructor Methods

        /// <summary>
        /// Constructor
        /// </summary>
        public FolderSearch()
        {
            // Field initializers such as ExtTypeTable and Compare have already run, so the body
            // can fill the table and set up the comparer. Location is assigned last, while
            // RootFolderPath is still empty, so the root check is skipped and "." is resolved to a
            // full path.
            ls = new LoadString(PlatformInfo.GetPlatform(),
                PlatformInfo.GetPlatformEdition(PlatformInfo.GetPlatform()));

 			// .exe and .lnk are seeded so their names come from the localized strings rather than
 			// the registry; GetExtString finds them in the cache before any registry lookup.
 			this.ExtTypeTable[".exe"] = this.ls.FileType_Application;
            this.ExtTypeTable[".lnk"] = this.ls.FileType_Shortcut;
            this.Compare.WhichComparison = SortKeyType.Name;
            this.Compare.WhichSorting = SortingType.Ascending;

            this.Location = ".";
        }

        #endregion

        #region Methods

        /// <summary>
        /// Use path is include rootPath ?
        /// </summary>
        /// <param name="rootPath"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public static bool IsIncludePath(string rootPath, string path)
        {
            // The root must end there or be followed by a separator, so \Temp2 is not inside \Temp.
            return Regex.IsMatch(path, String.Format("^{0}((?<={1})|{1}|$)", Regex.Escape(rootPath), Regex.Escape(Path.DirectorySeparatorChar.ToString())), RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Test path is a root folder?
        /// Root folder :
        /// \ or
        /// C:\ or
        /// \\ip\foldername.
        /// Not Root : path\to\file or path\to\folder
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static RootFolderType IsRootFolderType(string path)
        {
            // The checks run from the simplest to the most specific. Doubling the separator inside
            // the patterns turns a backslash into an escaped backslash for the regex.
            if (!Path.IsPathRooted(path))
                return RootFolderType.NotRoot;

            if (path.Equals(Path.DirectorySeparatorChar.ToString()))
                return RootFolderType.RootWithOutVolume;

            // \w+ allows a volume name of several letters before the volume separator. "C:\"
            // matches, but "C:\Temp" does not, because the pattern ends right after the separator.
            if (Regex.IsMatch(path, String.Format(@"^\w+{0}{1}{1}$", Path.VolumeSeparatorChar, Path.DirectorySeparatorChar), RegexOptions.IgnoreCase))
                return RootFolderType.RootWithVolume;

            // The built pattern is ^\\\\[^\\]+\\\w+$: two separators, a host name with no
            // separator, one separator, then a share name made only of word characters.
            // "\\server\docs" matches; "\\server\docs\a" and "\\server\my share" do not.
            if (Regex.IsMatch(path, String.Format(@"^{0}{0}{0}{0}[^{0}{0}]+{0}{0}\w+$", Path.DirectorySeparatorChar), RegexOptions.IgnoreCase))
                return RootFolderType.UNCRoot;
            else
                return RootFolderType.NotRoot;
        }

        /// <summary>
        /// Test path is a root folder?
        /// Root folder :
        /// \ or
        /// C:\ or
        /// \\ip\foldername.
        /// Not Root : path\to\file or path\to\folder
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static bool IsRootFolder(string path)
        {
            // Same tests in the same order as IsRootFolderType, reduced to true or false. A
            // pattern changed in one method needs the same change in the other to keep them in
            // step.
            if (!Path.IsPathRooted(path))
                return false;

            if (path.Equals(Path.DirectorySeparatorChar.ToString()))
                return true;          

            if (Regex.IsMatch(path, String.Format(@"^\w+{0}{1}{1}$", Path.VolumeSeparatorChar, Path.DirectorySeparatorChar), RegexOptions.IgnoreCase))
                return true;

            if (Regex.IsMatch(path, String.Format(@"^{0}{0}{0}{0}[^{0}{0}]+{0}{0}\w+$", Path.DirectorySeparatorChar), RegexOptions.IgnoreCase))
                return true;
            
           return false;
        }

        /// <summary>
        /// Test this folder is root folder?
        /// </summary>
        /// <returns></returns>
        public bool IsNowRootFolder()
        {
            // With no root set, the file-system roots stop upward navigation; with a root set,
            // only that exact folder does. The comparison is on text, so RootFolderPath must be
            // spelled the way Location stores its full path.
            if (this.RootFolderPath.Length < 1)
                return IsRootFolder(this.Location);
            else
                return IsNowRootFolder(this.RootFolderPath, this.Location);
        }

        /// <summary>
        /// Test this folder is root folder?
        /// </summary>
        /// <param name="rootPath"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public bool IsNowRootFolder(string rootPath, string path)
        {
            // Case-insensitive match of the whole escaped root: "\Temp" equals "\temp" but not
            // "\Temp\Sub".
            return Regex.IsMatch(path, String.Format("^{0}$", Regex.Escape(rootPath)), RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Remove last slash or back slash
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string RemoveLastDirectorySeparatorChar(string path)
        {
            // Empty input stays empty instead of being turned into a lone separator below.
            if (path.Equals(String.Empty))
                return string.Empty;

            // Strips any run of trailing separators unless it directly follows a drive prefix such
            // as "C:". So "\Temp\\" becomes "\Temp" while "C:\" is kept whole.
            Regex r = new Regex(String.Format(@"(?<!\w:){0}+$", Regex.Escape(Path.DirectorySeparatorChar.ToString())));
            path = r.Replace(path, String.Empty);
            // A path made only of separators, such as "\" or "\\", is stripped to nothing and
            // restored as a single separator.
            if (path.Length < 1)
                path = Path.DirectorySeparatorChar.ToString();
            return path;
        }

        public bool UpFolder()
        {
            // Returns false at the root and changes nothing. Otherwise the parent path goes
            // through the Location setter, whose checks can throw.
            if (IsNowRootFolder())
                return false;
            this.Location = Path.GetDirectoryName(this.Location);
            return true;
        }

        /// <summary>
        /// Reset
        /// </summary>
        public void Reset()
        {
            // The counts are zeroed along with the list, so FolderCount and FileCount describe
            // only what the next GetFolder and GetFile calls add.
            folderCount = 0;
            fileCount = 0;
            this.Clear();
            return;
        }

        
        /// <summary>
        /// Unit names, each 1024 times the one before. ByteToUnit walks them in order, and ByteToKB
        /// uses index 1.
        /// </summary>
        public static string[] SizeUnit = new string[] { "B", "KB", "MB", "GB" };
        
        /// <summary>
        /// convert char size to string size
        /// </summary>
        /// <param name="paramBytes"></param>
        /// <returns></returns>
        public static string ByteToUnit(long paramBytes)
        {
            if (paramBytes < 0)
                throw new System.ArgumentException();

            double size = paramBytes;
            for (int i = 0; i < SizeUnit.Length; ++i)
            {
                // Divides by 1024 until the value is below 1024 or the last unit is reached,
                // rounding to two decimals at each step. 1023 gives "1023 B", 1536 gives "1.5 KB",
                // and 5 TB (5497558138880) stops at "5120 GB".
                if (size < 1024 || i == SizeUnit.Length - 1)
                    return String.Format("{0} {1}", size.ToString(), SizeUnit[i]);
                else
                    size = System.Math.Round(size / 1024, 2);
            }
            return size.ToString();
        }

        /// <summary>
        /// convert char size to KB
        /// </summary>
        /// <param name="paramBytes"></param>
        /// <returns></returns>
        public static string ByteToKB(long paramBytes)
        {
            if (paramBytes < 0)
                throw new System.ArgumentException();

            // The result is always in KB, rounded to two decimals: 100 bytes is 0.0977, shown as
            // "0.1 KB"; 1536 gives "1.5 KB"; 0 gives "0 KB".
            double size = System.Math.Round(paramBytes / 1024.0, 2);
            return String.Format("{0} {1}", size.ToString(), SizeUnit[1]);
        }

        public int GetFolder()
        {
            string s = FolderSearchPattern;
            // Patterns are split on FilterSeparator, so "*.txt;*.doc" makes two passes. Matches
            // are appended to what the list already holds, so Reset comes first for a fresh
            // listing.
            string[] d = s.Split(this.FilterSeparator);
            folderCount = 0;
            for (int i = 0; i < d.Length; ++i)           
            {
                foreach (string name in Directory.GetDirectories(this.Location, d[i]))
                {
                    this.Add(new Entry(new DirectoryInfo(name)));
                    ++folderCount;
                }        
            }

            // For the Size and Ext keys the folders are sorted by name. The key is then put back,
            // so the later file sort still uses it.
            if (this.SortKey == SortKeyType.Size)
            {
                this.SortKey = SortKeyType.Name;
                Sort(this.Compare);
                this.SortKey = SortKeyType.Size;
            }
            else if (this.SortKey == SortKeyType.Ext)
            {
                this.SortKey = SortKeyType.Name;
                Sort(this.Compare);
                this.SortKey = SortKeyType.Ext;
            }
            else
                Sort(this.Compare);
            return this.FolderCount;
        }

        public int GetFile()
        {
            fileCount = 0;
            string s = FileSearchPattern;
            string[] d = s.Split(this.FilterSeparator);
            for (int i = 0; i < d.Length; ++i)                       
            {
                foreach (string name in Directory.GetFiles(this.Location, d[i]))
                {
                    Entry entry = new Entry(new FileInfo(name));
                    // The type name is resolved per file through GetExtString, which goes to the
                    // registry only for an extension it has not cached yet.
                    entry.ExtType = GetExtString(entry.Extension);
                    this.Add(entry);                
                    ++fileCount;
                }
            }
            
            // Sorts the whole list, including folders appended earlier, by the current key. Unlike
            // GetFolder, there is no fallback to name here.
            this.Sort(this.Compare);

            // Size strings are written for every entry in the list, not only the files just added.
            for (int i = 0; i < this.Count; ++i)
            {
                (this[i] as Entry).SizeString = ByteToKB((this[i] as Entry).Size);
            }
            return this.FileCount;
        }
        
        /// <summary>
        /// 傳入的名稱可能會因重複而產生改變，所以傳回一新的Directory '需要一個值接收'
        /// </summary>
        /// <param name="newFolderName"></param>
        /// <returns></returns>
        public DirectoryInfo GetNewFolderName(String newFolderName)
        {
            // Looks for a free name inside the current Location.
            return GetNewFolderName(this.Location, newFolderName);
        }

        /// <summary>
        /// 傳入的名稱可能會因重複而產生改變，所以傳回一新的Directory '需要一個值接收'
        /// </summary>
        /// <param name="newFolderPath"></param>
        /// <param name="newFolderName"></param>
        /// <returns></returns>
        public DirectoryInfo GetNewFolderName(String newFolderPath, String newFolderName)
        {
            // Numbering starts at 2, so the candidates are "New Folder", "New Folder (2)", "New
            // Folder (3)" and so on, until one does not exist. Nothing is created here; only the
            // free path is returned.
            int i = 1;
            // When the parent is a lone separator it becomes empty, so Path.Combine returns the
            // bare folder name instead of one prefixed by the separator.
            if (newFolderPath.Equals(Path.DirectorySeparatorChar.ToString()))
                newFolderPath = String.Empty;
            DirectoryInfo fileInfo = new DirectoryInfo(Path.Combine(newFolderPath, newFolderName));
            while(fileInfo.Exists)
            {
                // 傳入的File存在
                ++i;
                fileInfo = new DirectoryInfo(Path.Combine(newFolderPath, String.Format("{0} ({1})", newFolderName, i)));
            }

            return fileInfo;
        }      
        
        public String GetExtString(String sourceExt)
        {
            // A null or empty extension is reported as unknown before any lookup.
            if (sourceExt == string.Empty || sourceExt == null)
                return this.ls.FileType_UnknownType;

            // FastSearch skips both the cache and the registry and gives every file the generic
            // file type name.
            if (!this.FastSearch)
            {                
                // Keys are lower case, so ".TXT" and ".txt" share one cache entry. ext keeps the
                // key because the ref calls below overwrite sourceExt.
                sourceExt = sourceExt.ToLower();
                string ext = sourceExt;

                if (this.ExtTypeTable.Contains(ext))
                    return (string)this.ExtTypeTable[ext];
                else
                {
                    // Two registry hops: the extension key's default value names a class, and that
                    // class key's default value is the display name. If either step is missing,
                    // the result is unknown.
                    if (GetExtType(ref sourceExt) && GetFileType(ref sourceExt))
                    {
                        this.ExtTypeTable[ext] = sourceExt;
                        return sourceExt;
                    }
                    else
                    {
                        // Failures are cached as well, so an unregistered extension is looked up
                        // only once per FolderSearch.
                        this.ExtTypeTable[ext] = ls.FileType_UnknownType;
                        return ls.FileType_UnknownType;
                    }
                }
            }
            return ls.FileType_File;
        }

        /// <summary>
        /// 找出副檔名的種類代號
        /// </summary>
        /// <param name="paramExt"></param>
        /// <returns></returns>
        public bool GetExtType(ref String paramExt)
        {
            // Reads the default value of HKEY_CLASSES_ROOT\<paramExt>. paramExt is replaced only
            // when both the key and the value exist; otherwise it is left as passed in and false
            // is returned.
            RegistryKey testKey = Registry.ClassesRoot.OpenSubKey(paramExt);
			if(testKey == null)
			{
				
				return false;
			}

			string result = (string)testKey.GetValue("");
			testKey.Close();
			if(result == null)
			{				
				return false;
			}
			paramExt = result;			
			return true;
        }

        /// <summary>
        /// 找出副檔名種類代號的程式類型
        /// </summary>
        /// <param name="paramExtType"></param>
        /// <returns></returns>
        public bool GetFileType(ref String paramExtType)
        {
            // Same lookup as GetExtType, one level further: the class name is replaced by its
            // key's default value.
            RegistryKey testKey = Registry.ClassesRoot.OpenSubKey(paramExtType);
            if(testKey == null)
            {				
                return false;
            }

            string result = (string)testKey.GetValue("");
            testKey.Close();
            if(result == null)
            {				
                return false;
            }
            paramExtType = result;			
            return true;
        }

        #endregion

        #region Properties
        public Char FilterSeparator
        {
            get
            {
                // Separates patterns inside FolderSearchPattern and FileSearchPattern, as in
                // "*.txt;*.doc".
                return ';';
            }
        }

        /// <summary>
        /// 識別Folder路徑
        /// </summary>
        public string Location
        {
            get
            {
                return this.location;
            }
            set
            {
                // The full path, with any ".." resolved, is what must lie inside the root.
                string fullPath = new DirectoryInfo(value).FullName;
                // Both sides are full paths before IsIncludePath runs. With root "\Storage", the
                // value "\Storage\..\Windows" resolves to "\Windows" and is rejected.
                if (RootFolderPath.Length > 0 && !IsIncludePath(new DirectoryInfo(RootFolderPath).FullName, fullPath))
                    throw new System.ArgumentException();
                else
                {
                    // The new path is stored before the existence check, so when
                    // DirectoryNotFoundException is thrown, Location already names the missing
                    // folder.
                    this.location = fullPath;

                    if (!new DirectoryInfo(Location).Exists)
                        throw new System.IO.DirectoryNotFoundException();
                }
            }
        }

        /// <summary>
        /// 識別根目錄的路徑
        /// </summary>
        public string RootFolderPath
        {
            get
            {
                return this.rootFolderPath;
            }
            set
            {
                // Null becomes empty, which means no root: IsNowRootFolder falls back to
                // IsRootFolder and the Location setter skips its check. Setting a root does not
                // re-check the current Location.
                if (value == null)
                    value = String.Empty;

                // Trailing separators are trimmed, so "\Temp\" is stored as "\Temp" and lines up
                // with IsNowRootFolder's exact match against a full path.
                value = RemoveLastDirectorySeparatorChar(value);
                
                this.rootFolderPath = value;
            }
        }

        /// <summary>
        /// 代表表示搜尋Folder時有無識別副檔名
        /// </summary>
        public Boolean FastSearch
        {
            get
            {
                return this.fastSearch;
            }

            set
            {
                this.fastSearch = value;
            }
        }

        /// <summary>
        /// One comparer shared by GetFolder, GetFile, SortKey and Sorting. Changing either property
        /// affects the next Sort call.
        /// </summary>
        private EntryComparer Compare = Entry.GetComparer();

        /// <summary>
        /// 當前檔案名稱
        /// </summary>
        public String Name
        {
            get 
            {
                // The last segment of Location; for a root such as "\" it is empty.
                return Path.GetFileName(Location);
            }
        }

        /// <summary>
        /// 當前
        /// </summary>
        public int FolderCount 
        {
            get
            {
                return folderCount;
            }
        }

        public int FileCount 
        {
            get
            {
                return fileCount;
            }
        }

        /// <summary>
        /// Cache from a lower-case extension, dot included, to its display type name. It stays
        /// filled across Reset and changes of Location.
        /// </summary>
        public Hashtable ExtTypeTable = new Hashtable();

        public String FolderSearchPattern = "*.*";
        private System.String location = System.String.Empty;
        private System.String rootFolderPath = System.String.Empty;
        private System.Boolean fastSearch = false;
        
        public String FileSearchPattern = "*.*";

        private int folderCount = 0;
        private int fileCount = 0;

        public SortKeyType SortKey
        {
            get
            {               
                return Compare.WhichComparison;
            }
            set
            {
                Compare.WhichComparison = value;
            }
        }

        public SortingType Sorting
        {
            get
            {
                return this.Compare.WhichSorting;
            }
            set
            {
                this.Compare.WhichSorting = value;
            }
        }
        #endregion

    }
}

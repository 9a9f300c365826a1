/*
 * Supplies the captions and messages of a file dialog. Every field starts with an English default,
 * and the constructor replaces defaults with localized text read from resource DLLs through
 * ReadDLLResources. It first tries a satellite .mui file named after the executing assembly and
 * current culture. If that file yields every string, the device DLLs are not read; otherwise the
 * four SetString_ methods run in turn, each acting only for its own platform and edition pair.
 * Most lookup groups overwrite their fields only when all their IDs resolved, so a failed group
 * leaves its earlier values in place.
 */
using System;
using System.IO;
using System.Reflection;
using System.Globalization;

using SybeVo.GetFileInfo.Subset;
using Platform = SybeVo.WMDevice.Subset.PlatformInfo.Platform;
using OSEdition = SybeVo.WMDevice.Subset.PlatformInfo.OSEdition;

namespace SybeVo.Windows.Forms
{
	internal class LoadString
	{
        //OpenFileDialog internal DEFINITION
        public string Cancel = "Cancel";
        /// <summary>
        /// English defaults that stay in effect whenever no resource lookup replaces them.
        /// </summary>
        public string Select = "Select";
        public string DeviceName = "My Device";
        public string View = "View";
        public string LargeIcons = "Large Icons";
        public string SmallIcons = "Small Icons";
        public string Details = "Details";
        public string Menu = "Menu";
        public string Refresh = "Refresh";

        public string FileType_File = "File";
        public string FileType_Folder = "Folder";
        public string FileType_SystemFolder = "System Folder";
        public string FileType_Application = "Application";
        public string FileType_Shortcut = "Shortcut";
        public string FileType_UnknownType = "Unknown Type";

        public string ColHeader_Name = "Name";
        public string ColHeader_Modified = "Modified";
        public string ColHeader_Size = "Size";
        public string ColHeader_Type = "Type";

        /// <summary>
        /// Filter in description|pattern form; localized versions rebuild this by appending "|*.*"
        /// to the resource text.
        /// </summary>
        public string Ext_AllFiles = "All Files (*.*)|*.*";

        public string Back = "Back";
        public string Open = "Open";
        public string NewFolder = "New Folder";
        public string Rename = "Rename";
        public string Delete = "Delete";
        public string SaveAs = "Save As";

        public string Message_ConfirmDelete = "Are you sure you want to delete it?";
        public string Message_ConfirmOverwrite = "A file with this name already exists. Do you want to replace it?";
        public string Message_WarningFileDeleteError = "Error Deleting File";
        public string Message_WarningFolderDeleteError = "Error Deleting Folder";
        public string Message_WarningFileRenameError = "Error Renaming File";
        /// <summary>
        /// {0} receives the path; localized text has its %s placeholder converted to {0} so both
        /// forms format the same way.
        /// </summary>
        public string Message_WarningPathNotFound = "'{0}' could not be found.  Make sure that the correct path and file name are given.";
        public string Message_WarningFolderMakeError = "Problem creating folder '{0}'.";
        

		/// <summary>
		/// The four setters test distinct platform and edition pairs, so at most one of them
		/// changes anything; other pairs, including Unknown editions, keep the English defaults.
		/// </summary>
		internal LoadString(Platform platform, OSEdition edition)
		{
            // MUI text wins outright: when every MUI string loads, the device DLLs are not
            // consulted at all.
            if (!SetString_MUI())
            {
                SetString_PPC2003SE(platform, edition);
                SetString_PPC2005(platform, edition);
                SetString_SP2003SE(platform, edition);
                SetString_SP2005(platform, edition);
            }
        }


        private bool SetString_MUI()
        {
            // The name is the assembly's file name, the culture LCID as four lowercase hex digits,
            // and ".mui"; for App.exe under LCID 1033 it is "App.exe.0409.mui".
            string dllname = Path.GetFileName(Assembly.GetExecutingAssembly().GetName().CodeBase) + "." + CultureInfo.CurrentCulture.LCID.ToString("x4") + ".mui";
            int buffersize = 2048;
            // 33 IDs listed in field order: entry n of the result feeds the nth assignment below.
            uint[] id = new uint[]{
        		1000,

        		1001,
        		1002,
        		1100,
        		1101,
        		1102,
        		1103,
        		1104,
        		1105,

        		1200,
        		1201,
        		1202,
        		1203,
        		1204,
        		1205,

        		1300,
        		1301,
        		1302,
        		1303,

        		1400,
        		
        		1500,
        		1501,
        		1502,
        		1503,
        		1504,
        		1505,
        		
        		2000,
        		2001,

        		2100,
        		2101,
        		2102,
        		2103,
        		2104};

            string[] res = ReadDLLResources.LoadString(dllname, buffersize, id);
            // LoadString drops IDs it cannot find, so a length above 32 means all 33 resolved and
            // the indices still match the fields; a shorter array would shift them, so nothing is
            // copied.
            if (res.Length > 32)
            {
                Cancel = res[0];
                Select = res[1];
                DeviceName = res[2];
                View = res[3];
                LargeIcons = res[4];
                SmallIcons = res[5];
                Details = res[6];
                Menu = res[7];
                Refresh = res[8];
                FileType_File = res[9];
                FileType_Folder = res[10];
                FileType_SystemFolder = res[11];
                FileType_Application = res[12];
                FileType_Shortcut = res[13];
                FileType_UnknownType = res[14];
                ColHeader_Name = res[15];
                ColHeader_Modified = res[16];
                ColHeader_Size = res[17];
                ColHeader_Type = res[18];
                Ext_AllFiles = res[19];
                Back = res[20];
                Open = res[21];
                NewFolder = res[22];
                Rename = res[23];
                Delete = res[24];
                SaveAs = res[25];
                Message_ConfirmDelete = res[26];
                Message_ConfirmOverwrite = res[27];
                Message_WarningFileDeleteError = res[28];
                Message_WarningFolderDeleteError = res[29];
                Message_WarningFileRenameError = res[30];
                Message_WarningPathNotFound = res[31];
                Message_WarningFolderMakeError = res[32];
                return true;
            }
            return false;
        }

		
		/// <summary>
		/// PPC2003SEのとき、文字列をロードする
		/// </summary>
		/// <param name="platform"></param>
		/// <param name="edition"></param>
		private void SetString_PPC2003SE(Platform platform , OSEdition edition )
		{
			// Only Pocket PC on the 2003 SE edition; every other combination returns without
			// changes.
			if(platform == Platform.PocketPC && edition == OSEdition.PPC2003SE)
			{
				string dllname = "Browsres.dll";
				int buffersize = 2048;
				uint[] id = new uint[]{4131,6179,6175,4126,6153};

				string[] res = ReadDLLResources.LoadString(dllname, buffersize, id);
				// Requires all five IDs; one miss would shift later strings onto the wrong fields,
				// so the whole group is skipped.
				if(res.Length > 4)
				{
					DeviceName = res[0];
					Delete = res[1];
					Back = res[2];
					Message_ConfirmOverwrite = res[3];
					Cancel = res[4];
				}

				dllname = "officeres.dll";
				buffersize = 2048;
				// 12820 is requested twice, so three entries come back only when both IDs resolve;
				// just the first two are read.
				id = new uint[]{7188,12820,12820};

				res = ReadDLLResources.LoadString(dllname, buffersize, id);
				// The resource supplies only the filter description, so "|*.*" is appended to
				// restore the description|pattern form.
				if(res.Length > 2)
				{
					//Ext_AllFiles
					Ext_AllFiles = res[0] + "|*.*";
					Select = res[1];
				}

				dllname = "Shellresapps.dll";
				buffersize = 2048;
				// Same pattern as above: the repeated 13462 makes three entries, of which only the
				// first two are used.
				id = new uint[]{13505,13462,13462};

				res = ReadDLLResources.LoadString(dllname, buffersize, id);
				if(res.Length > 2)
				{
					//SaveAs
					//Message_WarningFolderDeleteError
					SaveAs = res[0];
					Message_WarningFolderDeleteError = res[1];

				}

				// A menu string lookup replaces Refresh only when it returns non-empty text.
				string strMenu = ReadDLLResources.LoadMenuString("shellres.dll", 8915, 28006);
				if(strMenu.Length > 0)
				{
					Refresh = strMenu;
				}

				dllname = "Shellres.dll";
				buffersize = 2048;
				// 23 IDs; 14816 supplies Menu here, which the other editions' lists omit, so this
				// check needs more than 22 entries.
				id = new uint[]{8457,8660,8661,8662,14816,
								8528,8529,8530,8531,8534,8535,
								8451,8452,8453,8454,8610,8611,8657,
								8481,
								8722,8723,8730,8766
								};

				res = ReadDLLResources.LoadString(dllname, buffersize, id);
				if(res.Length > 22)
				{
					View = res[0];
					LargeIcons = res[1];
					SmallIcons = res[2];
					Details = res[3];
					Menu = res[4];

					FileType_SystemFolder = res[5];
					FileType_Folder = res[6];
					FileType_Application = res[7];
					FileType_Shortcut = res[8];
					FileType_File = res[9];
					FileType_UnknownType = res[10];

					ColHeader_Name = res[11];
					ColHeader_Modified = res[12];
					ColHeader_Size = res[13];
					ColHeader_Type = res[14];

					NewFolder = res[15];
					Open = res[16];
					Rename = res[17];

					Message_ConfirmDelete = res[18];
					Message_WarningFileDeleteError = res[19];
					Message_WarningFileRenameError = res[20];
					// Resource text uses %s as its placeholder, and Replace turns it into {0} for
					// String.Format; "Cannot create %s" becomes "Cannot create {0}".
					Message_WarningFolderMakeError = res[21].Replace("%s","{0}");
					Message_WarningPathNotFound = res[22].Replace("%s","{0}");
				}
			}
		}

		
		/// <summary>
		/// PPC2005のとき、文字列をロードする
		/// </summary>
		/// <param name="platform"></param>
		/// <param name="edition"></param>
		private void SetString_PPC2005(Platform platform , OSEdition edition)
		{
			// Only Pocket PC on the WM2005 edition.
			if(platform == Platform.PocketPC && edition == OSEdition.WM2005)
			{
				//DeviceName	Browsres.dll
				string dllname = "Browsres.dll";
				int buffersize = 2048;
				// Here the second ID fills Menu, and Back comes from the menu lookup below instead
				// of this list.
				uint[] id = new uint[]{4131, 4189,6179,4126,6153};

				string[] res = ReadDLLResources.LoadString(dllname, buffersize, id);
				if(res.Length > 4)
				{
					DeviceName = res[0];
					Menu = res[1];
					Delete = res[2];
					Message_ConfirmOverwrite = res[3];
					Cancel = res[4];
				}

				dllname = "Browsres.dll";
				// One menu string is requested per parameter; the two results fill Back and
				// Refresh in that order.
				ReadDLLResources.LoadMenuStringsParameter[] param =
					new ReadDLLResources.LoadMenuStringsParameter[]{
																	   new ReadDLLResources.LoadMenuStringsParameter(4184,200),
																	   new ReadDLLResources.LoadMenuStringsParameter(4184,21004)
																   };
				// LoadMenuStrings adds one entry per parameter, empty when the item is missing, so
				// an empty entry keeps the English default.
				res = ReadDLLResources.LoadMenuStrings(dllname, param);
				if(res.Length > 1)
				{
					if(res[0].Length > 0) Back = res[0];
					if(res[1].Length > 0) Refresh = res[1];
				}

				dllname = "officeres.dll";
				buffersize = 2048;
				id = new uint[]{7188,12820,12820};

				res = ReadDLLResources.LoadString(dllname, buffersize, id);
				if(res.Length > 2)
				{
					//Ext_AllFiles
					Ext_AllFiles = res[0] + "|*.*";
					Select = res[1];
				}

				dllname = "Shellresapps.dll";
				buffersize = 2048;
				id = new uint[]{13505,13462,13462};

				res = ReadDLLResources.LoadString(dllname, buffersize, id);
				if(res.Length > 2)
				{
					//SaveAs
					//Message_WarningFolderDeleteError
					SaveAs = res[0];
					Message_WarningFolderDeleteError = res[1];

				}
				
				dllname = "Shellres.dll";
				buffersize = 2048;
				// This is the 2003 SE list without 14816, so every index from
				// FileType_SystemFolder on is one lower than in that method.
				id = new uint[]{8457,8660,8661,8662,
								8528,8529,8530,8531,8534,8535,
								8451,8452,8453,8454,8610,8611,8657,
								8481,
								8722,8723,8730,8766
								};

				res = ReadDLLResources.LoadString(dllname, buffersize, id);
				// All 22 IDs must resolve, or the shifted positions would misassign fields.
				if(res.Length > 21)
				{
					View = res[0];
					LargeIcons = res[1];
					SmallIcons = res[2];
					Details = res[3];

					FileType_SystemFolder = res[4];
					FileType_Folder = res[5];
					FileType_Application = res[6];
					FileType_Shortcut = res[7];
					FileType_File = res[8];
					FileType_UnknownType = res[9];

					ColHeader_Name = res[10];
					ColHeader_Modified = res[11];
					ColHeader_Size = res[12];
					ColHeader_Type = res[13];

					NewFolder = res[14];
					Open = res[15];
					Rename = res[16];

					Message_ConfirmDelete = res[17];
					Message_WarningFileDeleteError = res[18];
					Message_WarningFileRenameError = res[19];
					Message_WarningFolderMakeError = res[20].Replace("%s","{0}");
					Message_WarningPathNotFound = res[21].Replace("%s","{0}");
				}
			}
		}

		
		/// <summary>
		/// SP2003SEのとき、文字列をロードする
		/// </summary>
		/// <param name="platform"></param>
		/// <param name="edition"></param>
		private void SetString_SP2003SE(Platform platform , OSEdition edition)
		{
			// Smartphone reports its 2003 SE edition through the same OSEdition.PPC2003SE value
			// used for Pocket PC.
			if(platform == Platform.Smartphone && edition == OSEdition.PPC2003SE)
			{
				//DeviceName	wmploc.dll	1049
				string res = ReadDLLResources.LoadString("wmploc.dll", 2048, 1049);
				if(res.Length > 0)
				{
					DeviceName = res;
				}
				
				//Menu,Selected(OK),Delete,Back,Message_ConfirmOverwrite,Cancel	browsres.dll
				string dllname = "Browsres.dll";
				int buffersize = 2048;
				uint[] id = new uint[]{4112, 4117,6179,6175,4177,6153};
				string[] results = ReadDLLResources.LoadString(dllname, buffersize, id);
				// Six entries come back only when every ID resolved, which keeps positions aligned
				// with the fields.
				if(results.Length > 5)
				{
					Menu = results[0];
					Select = results[1];
					Delete = results[2];
					Back = results[3];
					Message_ConfirmOverwrite = results[4];
					Cancel = results[5];
				}
								
				//Refresh	tapres.dll	28267
				res = ReadDLLResources.LoadString("tapres.dll", 2048, 28267);
				// Same rule as DeviceName: only non-empty text replaces the default.
				if(res.Length > 0)
				{
					Refresh = res;
				}

				//SaveAs,Message_WarningFolderDeleteError	Shellresapps.dll				
				string dllname_shellresapps = "Shellresapps.dll";
				int buffersize_shellresapps = 2048;
				uint[] id_shellresapps = new uint[]{13505,13462,13462};
				string[] results_shellresapps = ReadDLLResources.LoadString(dllname_shellresapps, buffersize_shellresapps, id_shellresapps);
				if(results_shellresapps.Length > 2)
				{
					SaveAs = results_shellresapps[0];
					Message_WarningFolderDeleteError = results_shellresapps[1];
				}
				

				string dllname1 = "Shellres.dll";
				int buffersize1 = 2048;
				// Same 22-ID list and index mapping as the Pocket PC WM2005 path.
				uint[] id1 = new uint[]{8457,8660,8661,8662,
									   8528,8529,8530,8531,8534,8535,
									   8451,8452,8453,8454,8610,8611,8657,
									   8481,
									   8722,8723,8730,8766
									   };

				string[] res1 = ReadDLLResources.LoadString(dllname1, buffersize1, id1);
				if(res1.Length > 21)
				{
					View = res1[0];
					LargeIcons = res1[1];
					SmallIcons = res1[2];
					Details = res1[3];

					FileType_SystemFolder = res1[4];
					FileType_Folder = res1[5];
					FileType_Application = res1[6];
					FileType_Shortcut = res1[7];
					FileType_File = res1[8];
					FileType_UnknownType = res1[9];

					ColHeader_Name = res1[10];
					ColHeader_Modified = res1[11];
					ColHeader_Size = res1[12];
					ColHeader_Type = res1[13];

					NewFolder = res1[14];
					Open = res1[15];
					Rename = res1[16];

					Message_ConfirmDelete = res1[17];
					Message_WarningFileDeleteError = res1[18];
					Message_WarningFileRenameError = res1[19];
					Message_WarningFolderMakeError = res1[20].Replace("%s","{0}");
					Message_WarningPathNotFound = res1[21].Replace("%s","{0}");
				}
			}
		}


	
		/// <summary>
		/// SP2005のとき、文字列をロードする
		/// </summary>
		/// <param name="platform"></param>
		/// <param name="edition"></param>
		private void SetString_SP2005(Platform platform , OSEdition edition)
		{
			// Only Smartphone on the WM2005 edition.
			if(platform == Platform.Smartphone && edition == OSEdition.WM2005)
			{
				//DeviceName,Menu,Selected(OK),Refresh,Delete,Back,Message_ConfirmOverwrite,Cancel	browsres.dll	
				string dllname = "Browsres.dll";
				int buffersize = 2048;
				// Eight IDs cover DeviceName, Menu, Select, Refresh, Delete, Back,
				// Message_ConfirmOverwrite and Cancel, so this edition needs no separate
				// device-name or menu lookups.
				uint[] id = new uint[]{4331, 4343, 4117,4132,6179,6175,4099,6153};
				string[] results = ReadDLLResources.LoadString(dllname, buffersize, id);
				// More than 7 entries means all eight IDs were found in order.
				if(results.Length > 7)
				{
					DeviceName = results[0];
					Menu = results[1];
					Select = results[2];
					Refresh = results[3];
					Delete = results[4];
					Back = results[5];
					Message_ConfirmOverwrite = results[6];
					Cancel = results[7];
				}


				//SaveAs,Message_WarningFolderDeleteError	Shellresapps.dll	13505	13462	13462
				string dllname_shellresapps = "Shellresapps.dll";
				int buffersize_shellresapps = 2048;
				uint[] id_shellresapps = new uint[]{13505,13462,13462};
				string[] results_shellresapps = ReadDLLResources.LoadString(dllname_shellresapps, buffersize_shellresapps, id_shellresapps);
				if(results_shellresapps.Length > 2)
				{
					SaveAs = results_shellresapps[0];
					Message_WarningFolderDeleteError = results_shellresapps[1];
				}


				string dllname1 = "Shellres.dll";
				int buffersize1 = 2048;
				uint[] id1 = new uint[]{8457,8660,8661,8662,
									   8528,8529,8530,8531,8534,8535,
									   8451,8452,8453,8454,8610,8611,8657,
									   8481,
									   8722,8723,8730,8766
									   };

				string[] res1 = ReadDLLResources.LoadString(dllname1, buffersize1, id1);
				// All 22 Shellres IDs must resolve before any field is replaced.
				if(res1.Length > 21)
				{
					View = res1[0];
					LargeIcons = res1[1];
					SmallIcons = res1[2];
					Details = res1[3];

					FileType_SystemFolder = res1[4];
					FileType_Folder = res1[5];
					FileType_Application = res1[6];
					FileType_Shortcut = res1[7];
					FileType_File = res1[8];
					FileType_UnknownType = res1[9];

					ColHeader_Name = res1[10];
					ColHeader_Modified = res1[11];
					ColHeader_Size = res1[12];
					ColHeader_Type = res1[13];

					NewFolder = res1[14];
					Open = res1[15];
					Rename = res1[16];

					Message_ConfirmDelete = res1[17];
					Message_WarningFileDeleteError = res1[18];
					Message_WarningFileRenameError = res1[19];
					Message_WarningFolderMakeError = res1[20].Replace("%s","{0}");
					Message_WarningPathNotFound = res1[21].Replace("%s","{0}");
				}

			}
		}
	}
}

/*
 * Identifies the device platform and OS edition. GetPlatform asks SystemParametersInfo for the
 * platform type string and maps it to Platform. GetPlatformEdition turns the running OS version
 * into an OSEdition, using the Platform only to split version 3. GetOEMInfo reads the OEM
 * description as UTF-16 text. The methods are static and keep no state between calls.
 */
using System;
using System.Text;

using System.Runtime.InteropServices;

namespace SybeVo.WMDevice.Subset
{
    /// <summary>
    /// デバイスのプラットフォームを取得する機能を提供します。
    /// </summary>
    public sealed class PlatformInfo
    {
        /// <summary>
        /// プラットフォーム情報を取得するときにWinCEに送る決まり事です。
        /// </summary>
        private const uint SPI_GETPLATFORMTYPE = 257;
        private const uint SPI_GETOEMINFO = 258;//0x0102

        public enum Platform : int
        {
            WindowsCE  =0,
            PocketPC =1,
            Smartphone =2
        }
        public enum OSEdition : int 
        {
            Unknown =0,
            PPC2000 =1,
            PPC2002 =2,
            PPC2003 =3,
            PPC2003SE =4,
			WM2005 = 5,
        }


		[DllImport("CoreDll.dll")]
		internal extern static bool SystemParametersInfo(
			uint uiAction,//動作ID,
			uint uiParam, //データサイズ
			byte[] pvParam,	//情報を受け取るバッファへのポインタ
			uint fWinIni //起動情報
			);

		[DllImport("CoreDll.dll")]
		internal extern static bool SystemParametersInfo(
			uint uiAction, //動作ID,
			uint uiParam, //データサイズ
			System.Text.StringBuilder  pvParam,	//情報を受け取るバッファへのポインタ
			uint fWinIni //起動情報
			);


        /// <summary>
        /// 稼動しているプラットフォームの情報を取得します。
        /// </summary>
        /// <returns></returns>
        public static Platform GetPlatform()
        {
            Platform retPlatform = Platform.WindowsCE;
            StringBuilder buff = new StringBuilder(200);
          
            //プラットフォーム情報を取得する。
            SystemParametersInfo( SPI_GETPLATFORMTYPE ,200 ,buff ,0 ); 

            string platformType = buff.ToString();
            // The match is exact and case-sensitive, so only "PocketPC" and "SmartPhone" change
            // the result; any other text, including an empty buffer, leaves WindowsCE.
            switch( platformType )
            {
			case "PocketPC":
				retPlatform = Platform.PocketPC;
				break;
			case "SmartPhone":
				retPlatform = Platform.Smartphone;
				break;
            }

            return retPlatform;
        }


        public static OSEdition GetPlatformEdition(Platform plat)
        {
            if(System.Environment.OSVersion.Version.Major == 3)
            {
				if(plat == Platform.PocketPC || plat == Platform.Smartphone)
				{
					return OSEdition.PPC2002;
				}
				else
				{
					return OSEdition.PPC2000;
				}
			}
            else if(System.Environment.OSVersion.Version.Major == 4)
            {
                // A minor version above 20 counts as SE: 4.21 gives PPC2003SE, while 4.20 gives
                // PPC2003.
                if( System.Environment.OSVersion.Version.Minor > 20)        // for SE MGR
                {
                    return OSEdition.PPC2003SE;
                }
                else
                {
                    return OSEdition.PPC2003;
                }

            }
            else if(System.Environment.OSVersion.Version.Major == 5)
            {
                return OSEdition.WM2005;
            }
            return OSEdition.Unknown;
        }
		public static string GetOEMInfo()
		{
			Byte[] bytearr = new Byte[128];
			int size = bytearr.Length;
			// The first four bytes of the buffer are set to its size, 128, before the call.
			BitConverter.GetBytes(size).CopyTo(bytearr,0);
			try
			{
                SystemParametersInfo( SPI_GETOEMINFO, (uint)size ,bytearr, 0 );
			}
			catch
			{
				return "";
			}
			// All 128 bytes are decoded, so the returned string is 64 UTF-16 units long and keeps
			// any zero padding that follows the text.
			return Encoding.Unicode.GetString(bytearr, 0, size);
		}
    }
}

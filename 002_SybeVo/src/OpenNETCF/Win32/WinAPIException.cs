using System;


namespace OpenNETCF.Win32
{
	/// <summary>
	/// Represents Win32 API exceptions thrown by Win32 functions called from managed code.
	/// </summary>
	public class WinAPIException : Exception
	{
		private int win32Error;
	
		/// <summary>
		/// Constructor
		/// </summary>
		/// <remarks>
		///  Retrieves the error number from Win32 by calling marshal.GetLastWin32Error.
		/// You need to declare the "SetLastWin32Error" attribute in the declaration if
		/// you intend to use this method to retrieve the description.
		/// </remarks>
		/// <param name="Message">A description of the exception arising from the function call.</param>
		public WinAPIException(string Message):base(Message
			   + " " + GetErrorMessage(OpenNETCF.Runtime.InteropServices.MarshalEx.GetLastWin32Error())) 
		{
			// Reads the last error again after the base message was built; nothing runs in between
			// that is meant to change it.
			win32Error = OpenNETCF.Runtime.InteropServices.MarshalEx.GetLastWin32Error();
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="ex">The exception thrown by us.</param>
		public WinAPIException(Exception ex):base(ex.Message) 
		{			
			// Zero marks an exception raised by managed code rather than by a native call.
			win32Error = 0;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="Message">A description of the exception arising from the function call.</param>
		/// <param name="ErrorCode">The error returned by Win32</param>
		public WinAPIException(string Message, int ErrorCode):base(Message + " " + GetErrorMessage(ErrorCode)) 
		{
			win32Error = ErrorCode;
		}

		/// <summary>
		/// Retreives a Win32 error code. 
		/// </summary>
		public int Win32Error
		{
			get{return win32Error;}
		}


        internal static string GetErrorMessage(int ErrNo)
        {
            // Return Value: Pointer to array holding pointer to buffer containing character data
            IntPtr message;
            // The system allocates the text buffer itself, and the return value is the number of
            // characters written, with zero meaning failure.
            int error = Core.FormatMessage(
                Core.FormatMessageFlags.AllocateBuffer
                | Core.FormatMessageFlags.FromSystem,
                0, // lpSource
                ErrNo,
                0, // LANID dwLanguageId,
                out message,
                0,
                null);
            if (error == 0)
                return String.Format("Error {0} (0x{0:X})", ErrNo);

            String returnValue = OpenNETCF.Runtime.InteropServices.MarshalEx.PtrToStringUni(message, 0, error);
            // The buffer allocated by FormatMessage is released only after its text has been
            // copied out.
            OpenNETCF.Runtime.InteropServices.MarshalEx.FreeHGlobal(message);
            return returnValue;
        }
	}

}

/*
 * Checks a license string against an embedded secondary key. Whenever validation returns anything
 * other than 0, it shows a fixed evaluation notice in a Windows Forms message box. It neither
 * throws nor returns a result.
 */
using System;
using System.Windows.Forms;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal class EvaluationNotice
		: LicenseCodec
	{
		private const string SecondaryKey = "KEY-PLACEHOLDER1";

		/// <summary>
		/// Copies the first 16 characters of the constant into key, leaving the 17th byte zero. A
		/// nonzero mix then adds 30 + 40 = 70 to each of those 16 bytes, wrapping at 256.
		/// </summary>
		private static void FillSecondaryKey(byte[] key,int mix)
		{
			int i=0;
			for (; i < 16; i++)
			{
				key[i]=(byte)SecondaryKey[i];
			}
			if(mix!=0) MixKeyDigits(key,(byte)'N',(byte)'X');
		}
	
		private static void LoadSecondaryKey(byte[] key)
		{
			FillSecondaryKey(key,1);
		}

		internal static void ValidateLicenseText(String text)
		{
			CheckExpiryDate(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(text+"\0")));
		}
		
		/// <summary>
		/// This hides the base CheckExpiryDate by name, but calls made inside LicenseCodec, such as
		/// the one in ValidateRegistration, still bind to the base version.
		/// </summary>
		internal static new void CheckExpiryDate(byte[] license)
		{
			// Starting at 18 makes a null license count as a failure, so the notice is shown.
			int result = 18;
						
			if (license != null)
			{
				byte[] key = new byte[17];
				EvaluationNotice.LoadSecondaryKey(key);
				int version = 0;
				result = ValidateRegistration(license, key, version);
			}
			
			if (result != 0)
			{			
				String message;

                message = "This application uses an evaluation version of IP*Works!. ";
                message += "You may test it for a period of 30 days as specified in the Licensing ";
                message += "Agreement.  Further use requires a license.  For more information, ";
                message += "please visit www.vendor.example.";

				System.Windows.Forms.MessageBox.Show(message);
				
			}
		}

	}
	
}

/*
 * Base for components: it holds shared constants and ready-made line-ending buffers, built once by
 * the static constructor. Each instance owns a MimeHeaderCodec that is set to its default mode
 * when constructed, and the virtual charset get/set pair reads and writes that mode. Dispose
 * forwards to the overridable Dispose2 with true, and the base version of Dispose2 does nothing.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal class ComponentBase  
		: IDisposable
	{
		public const int KindOne=1;
		public const int KindTwo=2;
		public const int KindThree=3;
		public const int KindZero=0;
		public const int LevelOne=1;
		public const int LevelTwo=2;
		public const int LevelThree=3;
		public const int LevelZero=0;
		public static byte[] EmptyBytes;
		public static char[] EmptyChars;
		public static StringValue EmptyBuffer;
		public static StringValue CarriageReturn;
		public static StringValue LineFeed;
		public static StringValue NewLine;		
		public static byte[] CrByte;
		public static byte[] LfByte;
		public static byte[] CrLfPattern;
		public static byte[] CrLfCrLfBytes;		
		public static String NewLineText;
		public static byte[] CrLfBytes;
		public static StringValue EmptyText;
		public static StringValue WildcardBuffer;
		public static StringValue KeyStoreAlgorithm;

		public bool IsDisposed;
		protected internal MimeHeaderCodec HeaderCodec = new MimeHeaderCodec();
		
		public ComponentBase()
		{
			HeaderCodec.SetMode(MimeHeaderCodec.ModeDefault);
		}

		/// <summary>
		/// The static constructor runs before first use of the type, so every shared array exists
		/// and is filled before any instance or static member reads it. Each array is allocated
		/// with its size first and its bytes written afterwards. CrLfCrLfBytes holds CR LF CR LF,
		/// the blank line that ends a header block.
		/// </summary>
		static ComponentBase()
		{
			EmptyBytes = new byte[0];
			EmptyChars = new char[0];
			EmptyBuffer = StringValue.FromText("");
			CarriageReturn = StringValue.FromText("\r");
			LineFeed = StringValue.FromText("\n");
			NewLine = StringValue.Concat(CarriageReturn, LineFeed);
			CrByte = new byte[1];
			LfByte = new byte[1];
			CrLfPattern = new byte[2];
			CrLfCrLfBytes = new byte[4];
			NewLineText = "\r\n";
			CrLfBytes = new byte[2];
			EmptyText= StringValue.FromText("");
			WildcardBuffer= StringValue.FromText("*");
			KeyStoreAlgorithm= StringValue.FromText("SunX509*SunX509");


			CrByte[0] = (byte)'\r';
			LfByte[0] = (byte)'\n';
			CrLfPattern[0] = (byte)'\r';
			CrLfPattern[1] = (byte)'\n';
			CrLfCrLfBytes[0] = (byte)'\r';
			CrLfCrLfBytes[1] = (byte)'\n';
			CrLfCrLfBytes[2] = (byte)'\r';
			CrLfCrLfBytes[3] = (byte)'\n';
			CrLfBytes[0] = (byte)'\r';
			CrLfBytes[1] = (byte)'\n';
		}
		
		
		/// <summary>
		/// There is no finalizer here, so subclasses that hold resources free them by overriding
		/// Dispose2; they run only when Dispose is called.
		/// </summary>
		public void Dispose()
		{
			this.Dispose2(true);
		}
		


		protected virtual void Dispose2(bool fullfinalize)
		{
		}

		public virtual void ResetState(bool d)
		{
		}


		/// <summary>
		/// HeaderCodec must be assigned first; if it is null, both accessors throw
		/// NullReferenceException.
		/// </summary>
		public virtual void SetCharsetMode(int value)
		{
			this.HeaderCodec.SetMode(value);
		}

		public virtual int GetCharsetMode()
		{
			return this.HeaderCodec.GetMode();
		}

	}
}

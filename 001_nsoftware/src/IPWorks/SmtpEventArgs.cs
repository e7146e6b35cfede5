/*
 * Holds the data for four SMTP events: errors, address expansion, PITrail and transfer progress.
 * Each class exposes read-only properties over internal fields, so only code in this assembly can
 * fill them and handlers can only read them.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

using System.Security.Cryptography.X509Certificates;
using nsoftware.core;
using nsoftware.core.Interop;

#pragma warning disable 1591
namespace nsoftware.IPWorks {
public class SmtpErrorEventArgs : System.EventArgs {
  public int ErrorCode { 
    get {
      return _ErrorCode;
    }
  }
  
  public string Description { 
    get {
      return _Description;
    }
  }
  
	#region Private Members
	internal int _ErrorCode;
	internal string _Description;
	#endregion
}

public class SmtpExpandEventArgs : System.EventArgs {
  public string Address { 
    get {
      return _Address;
    }
  }
  

  
	#region Private Members
	internal string _Address;
	#endregion
}

public class SmtpPITrailEventArgs : System.EventArgs {
  public int Direction { 
    get {
      return _Direction;
    }
  }
  
  public string Message { 
    get {
      return _Message;
    }
  }
  
	#region Private Members
	/// <summary>
	/// Direction is a plain int with no enum here, so handlers compare it against raw codes.
	/// </summary>
	internal int _Direction;
	internal string _Message;
	#endregion
}

public class SmtpTransferEventArgs : System.EventArgs {
  public int BytesTransferred { 
    get {
      return _BytesTransferred;
    }
  }
  

  
	#region Private Members
	/// <summary>
	/// Held as an int, so a reported count cannot exceed int.MaxValue.
	/// </summary>
	internal int _BytesTransferred;
	#endregion
}
}

/*
 * Fetches the time from a time server over UDP. Run sends a short datagram and blocks until
 * OnReceive has turned the four-byte reply into UTC and local time text. mode is set under
 * LockObject and allows only one request at a time. GetTime, GetAndSetTime and SetAction all lead
 * to Run; both request modes take the same path here, and ModeNone stops instead of requesting.
 */
using System;
using System.Globalization;
namespace nsoftware
{
namespace core
{
class TimeClient : UdpSocket {
    private const int TimePort = 37;
    private static long EpochOffsetLocal = 2208970800000l;
    private static long ZoneOffset = 18000000;
    private static long EpochOffset = EpochOffsetLocal + ZoneOffset;
    private static Interop.StringValue DefaultServer = Interop.StringValue.FromText("clock.psu.edu");
    private const int ModeNone = 0;
    private const int ModeSingle = 1;
    private const int ModeContinuous = 2;
    private long startTime;
    private Interop.StringValue utcText = Interop.StringValue.FromText("");
    private Interop.StringValue localText = Interop.StringValue.FromText("");
    private IErrorListener errorListener;
    private int mode = ModeNone;
    
    public TimeClient(object owner, object context) : base(owner, context)
    {
        if ((owner is IErrorListener))
        {
            // The owner receives errors only when it implements IErrorListener.
            this.errorListener = (IErrorListener) (owner);
        }
        try
        {
            // Errors while setting the default port and server are swallowed here.
            SetRemotePort(TimePort);
            SetRemoteHost(Interop.StringValue.ToNativeString(DefaultServer));
        }
        catch (CoreException e)
        {
        }
    }
    
    public void GetAndSetTime()
    {
        SetAction(ModeContinuous);
    }
    
    public void GetTime()
    {
        SetAction(ModeSingle);
    }
    
    public int GetAction()
    {
        return mode;
    }
    
    private void ClearResults()
    {
        utcText = localText = Interop.StringValue.FromText("");
        // A new request starts with no error left over from an earlier one (such as the lookup
        // of the default server in the constructor).
        PendingError = null;
        // 0 when Timeout is 0; otherwise the request's start time, passed to ReportElapsedTime
        // while waiting.
        startTime = Timeout == 0 ? 0 : Interop.SystemHelper.CurrentTimeMillis();
    }
    
    private void Stop()
    {
        try
        {
            SetOpen(false);
        }
        catch (CoreException e)
        {
        }
         Interop.ThreadLockHelper.AcquireLock(LockObject); try { {
            utcText = localText = Interop.StringValue.FromText("");
            Interop.ThreadLockHelper.Pause(LockObject);
        } } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
    }
    
    public void SetAction(int value)
    {
        Run(value);
    }
    
    private void Run(int value)
    {
        if (value == ModeNone)
        {
            Stop();
            return ;
        }
         Interop.ThreadLockHelper.AcquireLock(LockObject); try { {
            // A request already running makes a second one throw; mode returns to ModeNone only in
            // the finally below.
            if (mode != ModeNone)
            {
                throw new CoreException(174);
            }
            ClearResults();
            mode = value;
        } } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
        try
        {
            SetOpen(true);
            base.SendAll(MimeHeaderCodec.ToDefaultBytes(Interop.StringValue.FromText("time?")));
            Interop.ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // Loops until OnReceive sets utcText, calling ReportElapsedTime with the request's
                // start time on each pass.
                while (utcText.Length() == 0)
                {
                    ReportElapsedTime(startTime);
                }
            } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
        }
        finally
        {
            // Runs on success and on failure, so the socket is closed and the next request is
            // accepted.
            mode = ModeNone;
            SetOpen(false);
        }
    }
    
    public Interop.StringValue GetLocalText()
    {
        return localText;
    }
    
    public Interop.StringValue GetUtcText()
    {
        return utcText;
    }
    
    public int GetTimePort()
    {
        return GetRemotePort();
    }
    
    public void SetTimePort(int value)
    {
        SetRemotePort(value);
    }
    
    public Interop.StringValue GetHost()
    {
        return Interop.StringValue.FromText(GetRemoteHost());
    }
    
    public void SetHost(Interop.StringValue host)
    {
        SetRemoteHost(Interop.StringValue.ToNativeString(host));
    }
    
    public override void OnError(CoreException error) {
        if (errorListener != null)
        {
            errorListener.OnError(error.GetCode(), error.GetDescription());
        }
    }
    
    public override void OnReceive(byte[] packet, Interop.StringValue source, int port)
    {
        try
        {
            // The socket is closed as soon as a reply arrives, since only one reply is expected.
            SetOpen(false);
        }
        catch (CoreException e)
        {
        }
        // Reads the first four bytes as a big-endian unsigned count of seconds; the masks keep a
        // high top byte from going negative, so 128,0,0,0 gives 2147483648.
        long seconds = (((packet[0] << 24)) & 4278190080) + (((packet[1] << 16)) & 16711680) + (((packet[2] << 8)) & 65280) + (packet[3] & 255);
        System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("en-US", false);
        System.Globalization.Calendar calendar = culture.Calendar;
        System.DateTime time = new System.DateTime(1900, 1, 1, 0, 0, 0, 0, culture.Calendar);
        // Seconds are counted from the start of 1900, so 60 gives 1900-01-01 00:01:00.
        time = time.AddMilliseconds(seconds * 1000);
        this.utcText = Interop.StringValue.FromText(time.ToString() + " GMT");
        // The DateTime has unspecified kind, which ToLocalTime treats as UTC before converting it
        // to local time.
        this.localText = Interop.StringValue.FromText(time.ToLocalTime().ToString());
    }
}
}
}

/*
 * Sends a DNS query for MX records over UDP and parses the reply. SendQuery builds the packet and
 * sends it. When Timeout is positive, it then waits under LockObject until pendingId is cleared,
 * either by OnResult on a reply with the same ID or by OnError. OnReceive decodes the response,
 * reports error codes or each MX record through OnResult to the IDnsListener owner, and keeps the
 * host with the lowest preference in mailHost. pendingId is nonzero only while a query is in
 * flight; a second SendQuery during that time throws.
 */
namespace nsoftware
{
namespace core
{
class MxLookup : UdpSocket {
    private const int MaxPreference = 65535;
    private const int DnsPort = 53;
    private Interop.StringValue status = Interop.StringValue.FromText("");
    private Interop.StringValue mailHost = Interop.StringValue.FromText("");
    private Interop.StringValue queryName = Interop.StringValue.FromText("");
    /// <summary>
    /// Kept in 1..32767; a query is sent with the current value, and SendQuery then increments it.
    /// </summary>
    private int transactionId = 1;
    private int pendingId = 0;
    internal IDnsListener listener = null;
    
    public MxLookup(object owner, object context) : base(owner, context)
    {
        if ((owner is IDnsListener))
        {
            // The owner receives results only when it implements IDnsListener.
            this.listener = (IDnsListener) (owner);
        }
        try
        {
            // Port 53 is the DNS port; a failure here is ignored.
            SetDnsPort(DnsPort);
        }
        catch (CoreException e)
        {
        }
    }
    
    public void Lookup(Interop.StringValue domain)
    {
        SendQuery(domain);
    }
    
    public int GetDnsPort()
    {
        return GetRemotePort();
    }
    
    public void SetDnsPort(int value)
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
    
    public Interop.StringValue GetQueryName()
    {
        return queryName;
    }
    
    public Interop.StringValue GetMailHost()
    {
        return mailHost;
    }
    
    public int GetTransactionId()
    {
         Interop.ThreadLockHelper.AcquireLock(LockObject); try { {
            return transactionId;
        } } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
    }
    
    public void SetTransactionId(int value)
    {
         Interop.ThreadLockHelper.AcquireLock(LockObject); try { {
            // Masked to 15 bits, so 40000 becomes 7232; zero or a negative value becomes 1, which
            // keeps 0 from ever being used as an ID.
            transactionId = value > 0 ? value & 32767 : 1;
        } } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
    }
    
    public Interop.StringValue GetStatus()
    {
        return status;
    }
    
    /// <summary>
    /// Decodes a possibly compressed DNS name into name and returns the offset just past it where
    /// it started: after the pointer bytes if a pointer was followed, otherwise after the
    /// terminating zero. Bytes 3 w w w 0 at offset 12 give www and 17. On truncated data it returns
    /// packet.Length, so the callers' bounds checks stop parsing.
    /// </summary>
    private int ReadName(byte[] packet, int offset, Interop.ByteBuilder name)
    {
        int pointerEnd;
        int result;
        if (offset >= packet.Length)
        {
            result = 0;
        }
        else
        {
            pointerEnd = 0;
            int jumps = 0;
            while (offset < packet.Length && packet[offset] != 0)
            {
                // Either of the top two bits set marks a compression pointer; its low 14 bits are
                // an absolute offset into the packet.
                if ((packet[offset] & 192) > 0)
                {
                    // jumps caps the number of pointer hops, so a pointer loop ends once the count
                    // passes the packet length.
                    if (offset + 1 >= packet.Length || ++jumps > packet.Length)
                    {
                        return packet.Length;
                    }
                    pointerEnd = offset + 2;
                    offset = ((packet[offset] & 63) << 8) +
                         packet[offset + 1];
                }
                else
                {
                    // A label that would run past the end of the packet stops decoding.
                    if (offset + 1 + packet[offset] > packet.Length)
                    {
                        return packet.Length;
                    }
                    if (name.Length() > 0)
                    {
                        name.Append('.');
                    }
                    name.Append(Interop.StringValue.ToNativeString(MimeHeaderCodec.ToAsciiStringRange(packet, offset + 1, packet[offset])));
                    offset += packet[offset] + 1;
                }
            }
            if (offset >= packet.Length)
            {
                return packet.Length;
            }
            result = pointerEnd > 0 ? pointerEnd : offset + 1;
        }
        return result;
    }
    
    public override void OnReceive(byte[] packet, Interop.StringValue source, int port)
    {
        Interop.ByteBuilder question = new Interop.ByteBuilder();
        // Replies shorter than the 12-byte DNS header are dropped without any OnResult or status
        // change.
        if (packet.Length < 12)
        {
            return ;
        }
        int id = ((packet[0] & 255) << 8) +
             (packet[1] & 255);
        // The response code is the low four bits of the fourth header byte; 0 means no error.
        int code = packet[3] & 15;
        int offset = 12;
        if (code != 0)
        {
            switch (code)
            {
            									case 1:
                this.status = Interop.StringValue.FromText("Format error");
                break;
            									case 2:
                this.status = Interop.StringValue.FromText("Server failure");
                break;
            									case 3:
                this.status = Interop.StringValue.FromText("Name error");
                break;
            									case 4:
                this.status = Interop.StringValue.FromText("Not implemented");
                break;
            									case 5:
                this.status = Interop.StringValue.FromText("Refused");
                break;
            									default:
                this.status = Interop.StringValue.FromText("Unknown Error");
                break;
            							}
            // Only the question name is decoded, so the error can be reported together with the
            // domain it concerns.
            ReadName(packet, offset, question);
            OnResult(id, question.ToByteString(), Interop.StringValue.FromText(""), 0, 0, code, this.status);
            return ;
        }
        int questionCount = ((packet[4] & 255) << 8) +
             (packet[5] & 255);
        int answerCount = ((packet[6] & 255) << 8) +
             (packet[7] & 255);
        int authorityCount = ((packet[8] & 255) << 8) +
             (packet[9] & 255);
        int additionalCount = ((packet[10] & 255) << 8) +
             (packet[11] & 255);
        if (answerCount == 0)
        {
            this.status = Interop.StringValue.FromText("No mail servers were found.");
            ReadName(packet, offset, question);
            // A reply with no answers is reported through the same OnResult path, with code 100
            // and the message above.
            OnResult(id, question.ToByteString(), Interop.StringValue.FromText(""), 0, 0, 100, this.status);
            return ;
        }
        for (int index = 0; index < questionCount; index++)
        {
            // Each question is a name followed by 4 bytes of type and class, which are skipped
            // here.
            offset = ReadName(packet, offset, question) + 4;
        }
        Interop.StringValue bestHost = Interop.StringValue.FromText("");
        int bestPreference = MaxPreference;
        for (int answer = 0; answer < answerCount; answer++)
        {
            Interop.ByteBuilder record = new Interop.ByteBuilder();
            offset = ReadName(packet, offset, record);
            // Each answer needs 10 fixed bytes after its name (type, class, TTL, data length); a
            // packet too short for them ends the loop.
            if (offset + 10 > packet.Length)
            {
                break;
            }
            int type = ((packet[offset] & 255) << 8) +
                 (packet[offset + 1] & 255);
            offset += 2;
            int recordClass = ((packet[offset] & 255) << 8) +
                 (packet[offset + 1] & 255);
            offset += 2;
            int ttl = ((packet[offset] & 255) << 24) +
                 ((packet[offset + 1] & 255) << 16) +
                 ((packet[offset + 2] & 255) << 8) +
                 (packet[offset + 3] & 255);
            offset += 4;
            int dataLength = ((packet[offset] & 255) << 8) +
                 (packet[offset + 1] & 255);
            offset += 2;
            if (offset + dataLength > packet.Length)
            {
                break;
            }
            // Type 15 in class 1 is an MX record in class IN; its data is a 2-byte preference
            // followed by the mail host name.
            if (type == 15 && recordClass == 1 && dataLength >= 2)
            {
                int preference = ((packet[offset] & 255) << 8) +
                     (packet[offset + 1] & 255);
                record = new Interop.ByteBuilder();
                ReadName(packet, offset + 2, record);
                // The lower preference wins, and the strict comparison keeps the first of several
                // equal preferences.
                if (preference < bestPreference)
                {
                    bestPreference = preference;
                    bestHost = record.ToByteString();
                }
                // Every MX record is reported, not only the best one; the first call carrying the
                // pending ID also ends the wait in SendQuery.
                OnResult(id, question.ToByteString(), record.ToByteString(), preference, ttl, code, Interop.StringValue.FromText("OK"));
            }
            offset = offset + dataLength;
        }
        this.mailHost = bestHost;
        this.status = Interop.StringValue.FromText("Ok");
    }
    
    public void SendQuery(Interop.StringValue domain)
    {
         Interop.ThreadLockHelper.AcquireLock(LockObject); try { {
            // A null or empty domain cancels instead of querying: it clears the results and the
            // pending ID and closes the socket.
            if (domain == null || domain.Length() == 0)
            {
                this.mailHost = Interop.StringValue.FromText("");
                this.status = Interop.StringValue.FromText("");
                pendingId = 0;
                try
                {
                    SetOpen(false);
                }
                catch (CoreException e)
                {
                }
                return ;
            }
            if (pendingId != 0)
            {
                throw new CoreException(530);
            }

            // Without a timeout, pendingId stays 0, so SendQuery returns right after sending and
            // results arrive only through the listener.
            if (Timeout > 0)
                pendingId = this.transactionId;
        } } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
        this.mailHost = Interop.StringValue.FromText("");
        this.status = Interop.StringValue.FromText("");
        this.queryName = domain;
        byte[] nameBytes = MimeHeaderCodec.ToDefaultBytes(domain);
        // Only the part after the last '@' is queried, so an email address yields its domain; with
        // no '@', start is 0.
        int start = domain.LastIndexOfChar('@') + 1;
        // Sized as the 12-byte header, plus the encoded name (its characters plus 2), plus 4 bytes
        // of type and class; example.com gives 12 + 13 + 4 = 29.
        byte[] packet = new byte[13 + domain.Length() - start + 5];
        int position = 0;
        packet[position++] = (byte) (transactionId >> 8);
        packet[position++] = (byte) (transactionId & 255);
        // A 1 in byte 2 is the recursion-desired flag; bytes 4-5 declare one question, and the
        // other counts stay 0.
        packet[position++] = 1; 
        packet[position++] = 0; 
        packet[position++] = 0; 
        packet[position++] = 1; 
        packet[position++] = 0; 
        packet[position++] = 0; 
        packet[position++] = 0; 
        packet[position++] = 0; 
        packet[position++] = 0; 
        packet[position++] = 0; 
        int labelLength;
        int dot;
        do
        {
            // Each dot-separated label is written as a length byte followed by its bytes, copied
            // from nameBytes at the same indices as its characters.
            dot = domain.IndexOfCharFrom('.', start);
            if (dot ==  - 1)
            {
                labelLength = domain.Length() - start;
            }
            else
            {
                labelLength = dot - start;
            }
            packet[position++] = (byte) labelLength;
            System.Array.Copy(nameBytes, start, packet, position, labelLength);
            position += labelLength;
            start = dot + 1;
        }
        while (dot != - 1);
        // The zero byte ends the name, followed by type 15 (MX) and class 1 (IN) as two-byte
        // values.
        packet[position++] = 0;
        packet[position++] = 0;
        packet[position++] = 15;
        packet[position++] = 0;
        packet[position++] = 1;
        // Advanced for the next query, wrapping within 15 bits and skipping 0.
        transactionId++;
        transactionId &= 32767;
        if (transactionId == 0)
        {
            transactionId++;
        }
        try
        {
            long startTime = Interop.SystemHelper.CurrentTimeMillis();
            if (!(IsOpen()))
            {
                SetOpen(true);
            }
            base.SendAll(packet);
            Interop.ThreadLockHelper.AcquireLock(LockObject);
            try
            {
            					// Waits until a matching reply clears pendingId or the socket
            					// closes; the milliseconds left go to ReportProgress, and running
            					// out throws a timeout.
            					while (IsOpen() && pendingId != 0)
            					{
            					    int remaining = (int) ((startTime + Timeout * 1000) - Interop.SystemHelper.CurrentTimeMillis());
            					    if (remaining <= 0)
            						throw new CoreException(301, Interop.StringValue.FromText("Timed out."));
            					    ReportProgress(remaining);
            					}
            } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
        }
        finally
        {
            Interop.ThreadLockHelper.AcquireLock(LockObject); try { {
                // Cleared in every case, so a timeout or send failure does not block the next
                // query.
                pendingId = 0;
            } } finally { Interop.ThreadLockHelper.ReleaseLock(LockObject);}
        }
    }
    
    public virtual void OnResult(int id, Interop.StringValue domain, Interop.StringValue host, int preference, int ttl, int code, Interop.StringValue description)
    {
        // A match means this is the awaited reply, and clearing pendingId ends the wait in
        // SendQuery; an override that skips this leaves SendQuery waiting until it times out.
        if (id == pendingId)
        {
            pendingId = 0;
            Interop.ThreadLockHelper.Pause(LockObject);
        }
        if (listener != null)
        {
            listener.OnResponse(id, domain, host, preference, ttl, code, description);
        }
    }
    
    public override void OnError(CoreException error)  {
        // Any error ends the current wait.
        pendingId = 0;
        if (listener != null)
        {
            listener.OnError(error.GetCode(), error.GetDescription());
        }
    }
}
}
}

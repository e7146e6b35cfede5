/*
 * Encodes and decodes BER datagrams over UDP in TapPagerCodec, and runs a line-based text paging
 * dialogue over a connection in SnppClient. TapPagerCodec keeps up to 64 field entries, each an
 * identifier, a type tag and value bytes, which callers fill through 1-based indexes. RunOperation
 * packs those entries with header integers into a tagged body, puts a version and scope in front,
 * raises OnData and sends the result. OnReceive parses incoming datagrams back into the same
 * arrays and then raises a callback chosen by the body tag. SnppClient stores a pager number,
 * message text, callback number and pending command, and PerformAction runs one action at a time
 * while SendCommand blocks until the server's reply code accepts or rejects each command. Both
 * classes mark a busy operation under LockObject and report events and errors to an optional
 * listener taken from the owner.
 */
using System;
using nsoftware.core.Interop;
namespace nsoftware.core {

/// <summary>
/// The field arrays are shared between sending and receiving, so a received datagram overwrites any
/// entries a caller had set, along with lineCount.
/// </summary>
internal class TapPagerCodec : UdpSocket
{
    internal const int FunctionOne = 1;
    internal const int FunctionTwo = 2;
    internal const int FunctionThree = 3;
    internal const int FunctionFour = 4;
    internal const int FunctionFive = 5;
    internal const int FunctionTen = 10;
    internal const int FunctionSix = 6;
    internal const int FlagSixteen = 16;
    internal const int FlagSeventeen = 17;
    internal const int ModeNone = 0;
    internal const int FlagSixtyFour = 64;
    internal const int FlagOneTwentyEight = 128;
    internal const int FlagsCombined = 192;
    internal const int StatusNone = 0;
    internal const int StatusThirtyTwo = 32;
    internal const int StatusOneTwentyEight = 128;
    internal const int StatusMask = 31;
    internal const int StatusHigh = 128;
    internal const int KindNone = 0;
    internal const int KindOne2 = 1;
    /// <summary>
    /// These are the body tags RunOperation writes; OnReceive matches the same numbers as literals
    /// when it picks a layout and a callback.
    /// </summary>
    internal const int CodeOneSixty = 160;
    internal const int CodeOneSixtyOne = 161;
    internal const int CodeOneSixtyTwo = 162;
    internal const int CodeOneSixtyThree = 163;
    internal const int CodeOneSixtyFour = 164;
    internal const int CodeOneSixtyFive = 165;
    internal const int CodeOneSixtySix = 166;
    internal const int CodeOneSixtySeven = 167;
    /// <summary>
    /// These are the value tags 64 to 71. BuildFieldList and ReadPacket special-case 64, 65, 66,
    /// 67, 70 and 71 by literal, while 68 and 69 take the default raw-bytes path.
    /// </summary>
    internal const int TypeSixtyFour = 64;
    internal const int TypeSixtyFive = 65;
    internal const int TypeSixtySix = 66;
    internal const int TypeSixtySeven = 67;
    internal const int TypeSixtyEight = 68;
    internal const int TypeSixtyNine = 69;
    internal const int TypeSeventy = 70;
    internal const int TypeSeventyOne = 71;

    /// <summary>
    /// AgentPort is bound as the local port in the constructor and used as the default remote port
    /// for operations 1 to 4, 6 and 7. TrapPort is the default remote port only for operation 5.
    /// </summary>
    private const int AgentPort = 161;
    private const int TrapPort = 162;

    /// <summary>
    /// This is nonzero while RunOperation is encoding or sending. A second call in that time fails
    /// with code 307.
    /// </summary>
    private int currentOperation = 0;
    /// <summary>
    /// The scope is written as an octet string in every outgoing packet, and Reset leaves it
    /// unchanged.
    /// </summary>
    private StringValue scope = StringValue.FromText("public");
    private int messageNumber = 0;
    private int sequenceNumber = 0;
    /// <summary>
    /// The counter is written as the first body integer and then post-incremented by every
    /// operation except operation 5 at protocol level 0.
    /// </summary>
    private int counter = 0;
    /// <summary>
    /// This is the number of active entries. SetLineCount sets it, and ReadPacket overwrites it
    /// with the count of entries it decoded.
    /// </summary>
    private int lineCount = 0;
    /// <summary>
    /// These are parallel arrays: slot i holds public index i+1, and BuildFieldList reads only
    /// slots 0 to lineCount-1.
    /// </summary>
    private StringValue[] fieldValues = new StringValue[64];
    private int[] fieldTypes = new int[64];
    private byte[][] fieldBytes = new byte[64][];
    private StringValue senderName = StringValue.FromText("");
    private StringValue recipientName = StringValue.FromText("");
    /// <summary>
    /// The reserved values are written only by operation 5 at protocol level 0, and Reset clears
    /// them to 0.
    /// </summary>
    private int reservedA = 0;
    private int reservedB = 0;
    private int reservedC = 0;
    /// <summary>
    /// Holds 0 or 1. It is written as the first packet integer and chooses the operation 5 body
    /// layout.
    /// </summary>
    private int protocolLevel = 0;
    /// <summary>
    /// statusValue and indexValue are the second and third body integers of operation 6.
    /// </summary>
    private int statusValue = 0;
    private int indexValue = 0;
    internal IPagerListener listener = null;

    public TapPagerCodec(object owner, object context) : base(owner, context)
    {
        // Callbacks go nowhere unless the owner implements IPagerListener or a subclass overrides
        // the virtual On methods.
        if (owner is IPagerListener) {
            listener = (IPagerListener)owner;
        }

        // A failure to bind the local port is swallowed, so construction succeeds with the port
        // left as the base class set it.
        try {
            SetLocalPort(AgentPort);
        }
        catch (CoreException) {}

        // Every slot starts as an empty identifier with the octet-string type and no bytes,
        // matching what SetLineCount restores.
        for (int j = 0; j < 64; j++)
        {
            fieldValues[j] = StringValue.FromText("");
            fieldTypes[j] = BerBuffer.TagOctetString;
            fieldBytes[j] = new byte[0];
        }
    }

    /// <summary>
    /// Operation 0 clears lineCount and all slots, the sequence and message numbers, both names and
    /// the reserved values. It keeps scope, counter, protocolLevel, statusValue and indexValue.
    /// </summary>
    public void Reset()
    {
        Execute(0);
    }

    /// <summary>
    /// Operation 6 writes counter, statusValue and indexValue in place of the sequence and message
    /// numbers, and uses body tag 165.
    /// </summary>
    public void RequestBulkValues()
    {
        Execute(6);
    }

    public void RequestNextValues()
    {
        Execute(2);
    }

    public void RequestValues()
    {
        Execute(1);
    }

    public void Flush()
    {
        Execute(4);
    }

    public void SendInformRequest()
    {
        Execute(7);
    }

    public void Prepare()
    {
        Execute(3);
    }

    public void SendNotification()
    {
        Execute(5);
    }

    /// <summary>
    /// Returns the stored level plus one, so callers see 1 or 2 while the packet carries 0 or 1.
    /// </summary>
    public int ProtocolLevel()
    {
        return protocolLevel + 1;
    }

    /// <summary>
    /// Clamps to the range 1 to 2 before storing. For example, 5 becomes 2 and is stored as 1, and
    /// 0 becomes 1 and is stored as 0.
    /// </summary>
    public void SetPriority(int value)
    {
        if (value > 2) {
            value = 2;
        }
        if (value < 1) {
            value = 1;
        }
        protocolLevel = value - 1;
    }

    /// <summary>
    /// Returns indexValue, the third integer of the operation 6 body.
    /// </summary>
    public int GetPriority()
    {
        return indexValue;
    }

    public void SetAckFlags(int value)
    {
        // Negative input is stored as 0; for example, -3 becomes 0.
        indexValue = value > 0 ? value : 0;
    }

    /// <summary>
    /// Returns statusValue, which SetErrorFlags stores without any range check.
    /// </summary>
    public int AckFlags()
    {
        return statusValue;
    }

    public void SetErrorFlags(int value)
    {
        statusValue = value;
    }

    public int CurrentOperation()
    {
        return currentOperation;
    }

    /// <summary>
    /// Operation numbers 0 to 7 are handled. Any other number sets the busy flag, throws 6304 and
    /// has the flag cleared again in RunOperation's finally block.
    /// </summary>
    public void Execute(int operation)
    {
        RunOperation(operation);
    }

    /// <summary>
    /// Claims the operation under the lock, then builds and sends outside the lock, and finally
    /// clears the flag under the lock again. Property setters can therefore run mid-send, but
    /// another operation cannot.
    /// </summary>
    private void RunOperation(int operation)
    {
        ThreadLockHelper.AcquireLock(LockObject);
        BerBuffer packet, body;
        int pduType;
        bool portChanged;
        int lv_i;
        try {
            // The check comes before the assignment, so a rejected call leaves the running
            // operation's flag untouched.
            if (currentOperation != 0) {
                throw new CoreException(307);
            }

            currentOperation = operation;

            // Operation 0 finishes entirely under the lock. Because currentOperation was just set
            // to 0, it returns without needing the cleanup below.
            if (operation == 0) {
                SetLineCount(0);
                sequenceNumber = 0;
                messageNumber = 0;
                senderName = StringValue.FromText("");
                recipientName = StringValue.FromText("");
                reservedB = 0;
                reservedA = 0;
                reservedC = 0;
                return;
            }
        }
        finally {
            ThreadLockHelper.ReleaseLock(LockObject);
        }

        packet = new BerBuffer();
        body = new BerBuffer();
        pduType = 0;
        portChanged = false;

        try {
            bool standardHeader = false;
            switch (operation) {
                case 1:
                    // Every active entry's type is replaced with TagNull, so values go out empty
                    // and the types a caller set are lost after this operation.
                    for (lv_i = 0; lv_i < lineCount; lv_i++) {
                        fieldTypes[lv_i] = BerBuffer.TagNull;
                    }
                    standardHeader = true;
                    break;
                case 2:
                case 3:
                case 4:
                case 7:
                    standardHeader = true;
                    break;
                case 5:
                    // The default port is applied only when none is set, and portChanged makes the
                    // finally block reset it to 0 afterwards.
                    if (GetRemotePort() == 0) {
                        SetRemotePort(TrapPort);
                        portChanged = true;
                    }
                    // At level 0 the body carries recipientName as an object id, senderName with
                    // tag 64, reservedA, reservedB and reservedC with tag 67. The counter is not
                    // used or advanced.
                    if (protocolLevel == 0) {
                        body.WriteObjectId(recipientName);
                        body.WriteOidTagged(senderName, 64);
                        body.WriteInteger(reservedA);
                        body.WriteInteger(reservedB);
                        body.WriteIntegerTagged(reservedC, 67);
                    }
                    else {
                        // Post-increment writes the current value and then advances it. For
                        // example, with counter at 5 the body gets 5 and counter becomes 6.
                        body.WriteInteger(counter++);
                        body.WriteInteger(sequenceNumber);
                        body.WriteInteger(messageNumber);
                    }
                    break;
                case 6:
                    if (GetRemotePort() == 0) {
                        SetRemotePort(AgentPort);
                        portChanged = true;
                    }
                    body.WriteInteger(counter++);
                    body.WriteInteger(statusValue);
                    body.WriteInteger(indexValue);
                    break;
                default:
                    throw new CoreException(6304);
            }

            // Operations 1, 2, 3, 4 and 7 share this header: counter, sequenceNumber,
            // messageNumber.
            if (standardHeader) {
                if (GetRemotePort() == 0) {
                    SetRemotePort(AgentPort);
                    portChanged = true;
                }
                body.WriteInteger(counter++);
                body.WriteInteger(sequenceNumber);
                body.WriteInteger(messageNumber);
            }

            // The encoded field list always follows the header, even when lineCount is 0.
            body.WriteRaw(BuildFieldList().GetEncoded());
            // The packet starts with protocolLevel (0 or 1) and then the scope as default-encoding
            // bytes.
            packet.WriteInteger(protocolLevel);
            packet.WriteOctetString(MimeHeaderCodec.ToDefaultBytes(scope));

            // Operation 1 maps to tag 160, 2 to 161, 3 to 163, 4 to 162, 5 to 164 at level 0 or
            // 167 otherwise, 6 to 165 and 7 to 166.
            switch (operation) {
                case 1:
                    pduType = CodeOneSixty;
                    break;
                case 2:
                    pduType = CodeOneSixtyOne;
                    break;
                case 3:
                    pduType = CodeOneSixtyThree;
                    break;
                case 4:
                    pduType = CodeOneSixtyTwo;
                    break;
                case 5:
                    pduType = protocolLevel == 0 ? CodeOneSixtyFour : CodeOneSixtySeven;
                    break;
                case 6:
                    pduType = CodeOneSixtyFive;
                    break;
                case 7:
                    pduType = CodeOneSixtySix;
                    break;
            }

            // The body goes in as a single element tagged with pduType, after version and scope.
            // WriteSequence is called only after all three are written.
            packet.WriteBytesTagged(body.GetEncoded(), pduType);
            packet.WriteSequence();
            // The socket is opened on demand, so callers need not open it before the first send.
            if (!IsOpen()) {
                base.SetOpen(true);
            }
            // The outgoing bytes are reported to OnData with the local host as source before
            // SendAll, so a listener sees the packet even if sending then fails.
            OnData(packet.GetEncoded(), StringValue.FromText(GetLocalHost()));
            base.SendAll(packet.GetEncoded());
        }
        finally {
            // Restoring the port swallows its own errors so that clearing the busy flag below
            // still runs.
            if (portChanged) {
                try {
                    SetRemotePort(0);
                }
                catch (CoreException) {}
            }

            ThreadLockHelper.AcquireLock(LockObject);
            try {
                currentOperation = 0;
            }
            finally {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
    }

    public StringValue Scope()
    {
        return scope;
    }

    public void SetScope(StringValue value)
    {
        // A null value is replaced with the shared empty buffer; the name, command and field
        // setters below do the same.
        scope = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public int MessageNumber()
    {
        return messageNumber;
    }

    public void SetMessageNumber(int value)
    {
        messageNumber = value;
    }

    public int SequenceNumber()
    {
        return sequenceNumber;
    }

    public void SetSequenceNumber(int value)
    {
        sequenceNumber = value;
    }

    public int LineCount()
    {
        return lineCount;
    }

    /// <summary>
    /// Values above 64 throw 6302. Slots from value up to 63 are reset, so shrinking discards
    /// entries: with lineCount 5, SetLineCount(2) blanks indexes 3 to 5, and they come back empty
    /// if the count is raised again.
    /// </summary>
    public void SetLineCount(int value)
    {
        if (value > 64) {
            throw new CoreException(6302);
        }

        lineCount = value;

        for (int lv_i = value; lv_i < 64; lv_i++) {
            fieldValues[lv_i] = StringValue.FromText("");
            fieldTypes[lv_i] = BerBuffer.TagOctetString;
            fieldBytes[lv_i] = new byte[0];
        }
    }

    private bool IsValidIndex(int index)
    {
        // True only for indexes 1 to lineCount. For example, with lineCount 3, index 3 reads slot
        // 2, while indexes 0 and 4 are rejected.
        return index > 0 && !(index > lineCount);
    }

    private void CheckIndex(int index)
    {
        // Setters are strict and throw 6301 out of range, while the getters above quietly return
        // empty defaults.
        if (index > lineCount || index < 1) {
            throw new CoreException(6301);
        }
    }

    public StringValue FieldValue(int index)
    {
        // Out-of-range reads return the shared empty buffer instead of throwing.
        return IsValidIndex(index) ?
            fieldValues[index - 1] :
            ComponentBase.EmptyBuffer;
    }

    public void SetFieldValue(int index, StringValue value)
    {
        CheckIndex(index);
        fieldValues[index - 1] = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public int FieldType(int index)
    {
        // Out-of-range reads return 0.
        return IsValidIndex(index) ?
            fieldTypes[index - 1] :
            0;
    }

    public void SetFieldType(int index, int value)
    {
        CheckIndex(index);
        fieldTypes[index - 1] = value;
    }

    public byte[] FieldBytes(int index)
    {
        // Out-of-range reads return the shared empty byte array.
        return IsValidIndex(index) ?
            fieldBytes[index - 1] :
            ComponentBase.EmptyBytes;
    }

    public void SetFieldBytes(int index, byte[] value)
    {
        CheckIndex(index);

        // A non-null array is copied, so later changes to the caller's array do not affect the
        // stored value; null stores the shared empty array.
        if (value == null) {
            fieldBytes[index - 1] = ComponentBase.EmptyBytes;
        }
        else {
            fieldBytes[index - 1] = new byte[value.Length];
            SystemHelper.CopyArray(value, 0,
                fieldBytes[index - 1], 0, value.Length);
        }
    }

    public void SetFieldBytesRange(int index, byte[] data, int offset, int count)
    {
        CheckIndex(index);

        // Null data stores the shared empty array and ignores offset and count.
        if (data == null) {
            fieldBytes[index - 1] = ComponentBase.EmptyBytes;
        }
        else {
            // Copies count bytes starting at offset offset of the source.
            fieldBytes[index - 1] = new byte[count];
            SystemHelper.CopyArray(data, offset,
                fieldBytes[index - 1], 0, count);
        }
    }

    public int Counter()
    {
        return counter;
    }

    /// <summary>
    /// The next operation that uses the counter writes this value. For example, SetCounter(100)
    /// makes the next request carry 100 and leaves counter at 101.
    /// </summary>
    public void SetCounter(int value)
    {
        counter = value;
    }

    public StringValue SenderName()
    {
        return senderName;
    }

    public void SetSenderName(StringValue value)
    {
        senderName = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue RecipientName()
    {
        return recipientName;
    }

    public void SetRecipientName(StringValue value)
    {
        recipientName = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public int ReservedA()
    {
        return reservedA;
    }

    public void SetReservedA(int value)
    {
        reservedA = value;
    }

    public int ReservedB()
    {
        return reservedB;
    }

    public void SetReservedB(int value)
    {
        reservedB = value;
    }

    public int ReservedC()
    {
        return reservedC;
    }

    public void SetReservedC(int value)
    {
        reservedC = value;
    }

    /// <summary>
    /// Parses version, scope and a tagged body, decodes the body layout chosen by its tag, loads
    /// the field list into the shared arrays, then raises one callback. Any CoreException goes to
    /// OnError instead of propagating.
    /// </summary>
    public override void OnReceive(byte[] data, StringValue address, int port)
    {
        BerBuffer lv_i = new BerBuffer(data);
        BerBuffer lv_c, lv_d;
        int lv_aw;
        int lv_e = 0;
        int lv_av = 0;
        int lv_w = 0;
        StringValue lv_r = StringValue.FromText("");
        StringValue lv_s = StringValue.FromText("");
        StringValue lv_t = StringValue.FromText("");
        int lv_u = 0;
        int lv_v = 0;
        int lv_x = 0;
        int lv_y = 0;
        int lv_by = 0;

        // Raised before any parsing, so the listener sees malformed datagrams as well.
        OnData(data, address);

        try {
            lv_i.TrimToContent();
            // Versions other than 0 and 1 are rejected with 305. The value is kept in lv_bz
            // because tags 164 and 167 decode differently by version.
            lv_i.ReadInt32(0);
            if (lv_i.intValue != 0 && lv_i.intValue != 1) {
                throw new CoreException(305);
            }
            int lv_bz = lv_i.intValue;
            lv_i.ReadValueBytes(1);
            // The scope bytes are decoded as UTF-8 and passed to every callback.
            lv_r = MimeHeaderCodec.ToUtf8String(lv_i.valueBytes);
            // Element 2 is the tagged body, and its tag selects both the layout and the callback.
            lv_i.ReadTagged(2);

            lv_c = lv_i.contentBuffer;
            lv_aw = lv_c.tag;

            switch (lv_aw) {
                // These tags share a layout: three integers followed by the field list at element
                // 3.
                case 160:
                case 161:
                case 162:
                case 163:
                case 166:
                    lv_c.ReadInt32(0);
                    lv_e = lv_c.intValue;
                    lv_c.ReadInt32(1);
                    lv_av = lv_c.intValue;
                    lv_c.ReadInt32(2);
                    lv_w = lv_c.intValue;
                    lv_c.ReadTagged(3);
                    lv_d = lv_c.contentBuffer;
                    break;
                // Same shape, but the second and third integers go to lv_x and lv_y and reach
                // OnRecordA.
                case 165:
                    lv_c.ReadInt32(0);
                    lv_e = lv_c.intValue;
                    lv_c.ReadInt32(1);
                    lv_x = lv_c.intValue;
                    lv_c.ReadInt32(2);
                    lv_y = lv_c.intValue;
                    lv_c.ReadTagged(3);
                    lv_d = lv_c.contentBuffer;
                    break;
                case 164:
                case 167:
                    // Version 0 uses a six-element layout of object id, IP address, three integers
                    // and the field list at element 5. Version 1 uses the common three-integer
                    // layout.
                    if (lv_bz == 0) {
                        lv_c.ReadOidString(0);
                        lv_s = lv_c.oidString;
                        lv_c.ReadIpAddress(1);
                        lv_t = lv_c.ipAddress;
                        lv_c.ReadInt32(2);
                        lv_u = lv_c.intValue;
                        lv_c.ReadInt32(3);
                        lv_v = lv_c.intValue;
                        lv_c.ReadInt32(4);
                        lv_by = lv_c.intValue;
                        lv_c.ReadTagged(5);
                        lv_d = lv_c.contentBuffer;
                    }
                    else {
                        lv_c.ReadInt32(0);
                        lv_e = lv_c.intValue;
                        lv_c.ReadInt32(1);
                        lv_av = lv_c.intValue;
                        lv_c.ReadInt32(2);
                        lv_w = lv_c.intValue;
                        lv_c.ReadTagged(3);
                        lv_d = lv_c.contentBuffer;
                    }
                    break;

                default:
                    // An unknown body tag raises 306 before the field arrays are touched.
                    throw new CoreException(306);
            }

            // The fields are loaded before the callback, so handlers can read them through
            // FieldValue, FieldType and FieldBytes.
            ReadPacket(lv_d);

            // Tag 160 goes to OnRecordD, 161 to OnRecordC, 162 to OnRecordE, 166 to OnRecordB, 163
            // to OnRecordF and 165 to OnRecordA. Tags 164 and 167 go to OnPageRecord.
            switch (lv_aw) {
                case 160:
                    OnRecordD(lv_e, lv_r, address, port);
                    break;
                case 161:
                    OnRecordC(lv_e, lv_r, address, port);
                    break;
                case 162:
                    OnRecordE(lv_e, lv_r, lv_av, lv_w, address, port);
                    break;
                case 166:
                    OnRecordB(lv_e, lv_r, lv_av, lv_w, address, port);
                    break;
                case 163:
                    OnRecordF(lv_e, lv_r, address, port);
                    break;
                case 165:
                    OnRecordA(lv_e, lv_r, lv_x, lv_y, address, port);
                    break;
                case 164:
                case 167:
                    if (lv_bz == 0) {
                        OnPageRecord(lv_r, lv_s, lv_t, lv_u, lv_v, lv_by, address, port);
                    }
                    else {
                        // At version 1 there is no identifier or address, so empty strings are
                        // passed, the second and third integers stand in as reservedA and
                        // reservedB, and reservedC is 0.
                        OnPageRecord(lv_r, StringValue.FromText(""),
                            StringValue.FromText(""), lv_av,
                            lv_w, 0, address, port);
                    }
                    break;
            }
        }
        catch (CoreException nse) {
            OnError(nse);
        }
    }

    /// <summary>
    /// Renders the number as decimal text in default-encoding bytes; for example, 4294967295
    /// becomes the ten characters "4294967295".
    /// </summary>
    private static byte[] FormatNumber(ulong value)
    {
        return MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(value.ToString()));
    }

    private static byte[] FormatNumber(long value)
    {
        return MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(value.ToString()));
    }

    private static long ParseNumber(byte[] text)
    {
        try {
            return long.Parse(StringValue.ToNativeString(MimeHeaderCodec.ToUtf8String(text)));
        }
        catch (System.FormatException nfe) {
            throw new CoreException(nfe);
        }
    }

    /// <summary>
    /// Turns each active entry into a pair of object id and typed value, converting the text bytes
    /// back to numbers where the type tag needs it. This mirrors the conversions ReadPacket
    /// performs.
    /// </summary>
    private BerBuffer BuildFieldList()
    {
        BerBuffer ret = new BerBuffer();
        int lv_av;
        BerBuffer lv_i;
        int lv_aw;
        byte[] lv_r;

        for (lv_av = 0; lv_av < lineCount; lv_av++) {
            lv_i = new BerBuffer();
            lv_i.WriteObjectId(fieldValues[lv_av]);
            lv_aw = fieldTypes[lv_av];
            lv_r = fieldBytes[lv_av];

            switch (lv_aw) {
                case BerBuffer.TagInteger:
                    // The parsed long is narrowed to int before it is written with the integer
                    // tag.
                    lv_i.WriteIntegerTagged((int)ParseNumber(lv_r), lv_aw);
                    break;
                case 65:
                case 66:
                case 67:
                case 71:
                    // Tags 65, 66, 67 and 71 are written through WriteIntTagged from the same
                    // narrowed value.
                    lv_i.WriteIntTagged((int)ParseNumber(lv_r), lv_aw);
                    break;
                case 70:
                    // Tag 70 keeps the full parsed long.
                    lv_i.WriteLongTagged(ParseNumber(lv_r), lv_aw);
                    break;
                case 64:
                    // Tag 64 text is written through WriteOidTagged, the same call RunOperation
                    // uses for senderName.
                    lv_i.WriteOidTagged(MimeHeaderCodec.ToUtf8String(lv_r), lv_aw);
                    break;
                case BerBuffer.TagNull:
                    // A null entry writes only its tag, whatever bytes are stored.
                    lv_i.WriteEmptyTagged(lv_aw);
                    break;
                case BerBuffer.TagOctetString:
                    lv_i.WriteTaggedBytes(lv_r, lv_aw);
                    break;
                case BerBuffer.TagOid:
                    lv_i.WriteOidValueTagged(MimeHeaderCodec.ToUtf8String(lv_r), lv_aw);
                    break;
                default:
                    // Unknown tags send the stored bytes unchanged under their own tag.
                    lv_i.WriteBytesTagged(lv_r, lv_aw);
                    break;
            }

            // Each entry is closed as its own sequence and appended; the outer WriteSequence runs
            // once after the loop, so lineCount 0 still yields an empty list.
            lv_i.WriteSequence();
            ret.WriteRaw(lv_i.GetEncoded());
        }
        ret.WriteSequence();

        return ret;
    }

    /// <summary>
    /// lineCount is the loop variable, so afterwards it equals the number of entries decoded. At
    /// most 64 are read, and slots past the new count keep old data that the index checks hide.
    /// </summary>
    internal void ReadPacket(BerBuffer fieldList)
    {
        for (lineCount = 0; lineCount < 64; lineCount++) {
            BerBuffer lv_i;
            try {
                fieldList.ReadTagged(lineCount);
                lv_i = fieldList.contentBuffer;
            }
            catch (CoreException nse) {
                // Code 447 from ReadTagged ends the list normally. Any other code propagates to
                // OnReceive's handler.
                if (nse.GetCode() == 447) {
                    break;
                }
                throw;
            }

            lv_i.ReadOidString(0);
            fieldValues[lineCount] = lv_i.oidString;

            lv_i.ReadValueBytes(1);
            // The received tag becomes the entry type, so resending the entries encodes them the
            // same way.
            fieldTypes[lineCount] = lv_i.tag;

            switch (lv_i.tag) {
                case BerBuffer.TagInteger:
                    // Numbers are stored as decimal text; for example, an integer -7 is stored as
                    // the bytes "-7".
                    lv_i.ReadInt32(1);
                    fieldBytes[lineCount] = FormatNumber((long)lv_i.intValue);
                    break;
                case 65:
                case 66:
                case 67:
                case 71:
                    // These tags are read unsigned and stored through the ulong overload.
                    lv_i.ReadUInt32(1);
                    fieldBytes[lineCount] = FormatNumber(lv_i.unsignedValue);
                    break;
                case 70:
                    lv_i.ReadInt64(1);
                    fieldBytes[lineCount] = FormatNumber(lv_i.longValue);
                    break;
                case BerBuffer.TagNull:
                    fieldBytes[lineCount] = new byte[0];
                    break;
                case BerBuffer.TagOid:
                    lv_i.ReadOidString(1);
                    fieldBytes[lineCount] = MimeHeaderCodec.ToDefaultBytes(lv_i.oidString);
                    break;
                case 64:
                    // An address value must be exactly 4 bytes long, otherwise 6303 is raised. It
                    // is stored as the text form of the address.
                    if (lv_i.length != 4) {
                        throw new CoreException(6303);
                    }
                    lv_i.ReadIpAddress(1);
                    fieldBytes[lineCount] = MimeHeaderCodec.ToDefaultBytes(lv_i.ipAddress);
                    break;
                default:
                    // Unrecognised tags keep their raw value bytes as read.
                    fieldBytes[lineCount] = lv_i.valueBytes;
                    break;
            }
        }
    }

    /// <summary>
    /// Each On method forwards only when a listener exists. They are virtual, so a subclass can
    /// handle events without a listener.
    /// </summary>
    public virtual void OnData(byte[] data, StringValue source)
    {
        if (this.listener != null) {
            listener.OnData(data, source);
        }
    }

    public virtual void OnRecordB(int receivedCounter, StringValue receivedScope, int receivedSequence, int receivedMessageNumber,
        StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnRecordB(receivedCounter, receivedScope, receivedSequence, receivedMessageNumber, address, port);
        }
    }

    public virtual void OnRecordA(int receivedCounter, StringValue receivedScope, int receivedStatus, int receivedIndex,
        StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnRecordA(receivedCounter, receivedScope, receivedStatus, receivedIndex, address, port);
        }
    }

    public virtual void OnRecordC(int receivedCounter, StringValue receivedScope, StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnRecordC(receivedCounter, receivedScope, address, port);
        }
    }

    public virtual void OnRecordD(int receivedCounter, StringValue receivedScope, StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnRecordD(receivedCounter, receivedScope, address, port);
        }
    }

    public virtual void OnRecordE(int receivedCounter, StringValue receivedScope, int receivedSequence, int receivedMessageNumber,
        StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnRecordE(receivedCounter, receivedScope, receivedSequence, receivedMessageNumber, address, port);
        }
    }

    public virtual void OnComplete()
    {
        if (this.listener != null) {
            listener.OnComplete();
        }
    }

    public virtual void OnRecordF(int receivedCounter, StringValue receivedScope, StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnRecordF(receivedCounter, receivedScope, address, port);
        }
    }

    public virtual void OnPageRecord(StringValue receivedScope, StringValue receivedRecipient, StringValue receivedSender, int receivedReservedA, int receivedReservedB, int receivedReservedC, StringValue address, int port)
    {
        if (this.listener != null) {
            listener.OnPageRecord(receivedScope, receivedRecipient, receivedSender, receivedReservedA, receivedReservedB, receivedReservedC, address, port);
        }
    }

    public override void OnError(CoreException error)
    {
        if (this.listener != null) {
            // Only the error code and message reach the listener.
            listener.OnError(error.GetCode(), error.GetMessage());
        }
    }
}

/// <summary>
/// Runs each action synchronously on the caller's thread. The connection and response handling come
/// from ConnectionBase, and receivedData holds the latest server reply line.
/// </summary>
internal class SnppClient : ConnectionBase
{
    internal const int StateIdle = 0;
    internal const int StateConnect = 1;
    internal const int StateSend = 2;
    internal const int StateDisconnect = 3;
    internal const int StateReset = 4;
    internal const int StateSendPending = 5;
    internal const int ModeNone = 0;
    internal const int ModeOne = 1;
    internal const int ModeTwo = 2;

    /// <summary>
    /// Applied in the constructor; SetServerPort can override it.
    /// </summary>
    private const int DefaultPort = 444;

    /// <summary>
    /// Holds raw command text that SetCommand sends through action 5.
    /// </summary>
    private StringValue pendingData;
    private StringValue callbackNumber;
    private StringValue messageText;
    private StringValue pagerNumber;
    /// <summary>
    /// Nonzero while PerformAction runs an action; other callers then fail with 323.
    /// </summary>
    private int currentAction = StateIdle;
    private ISnppListener listener = null;

    public SnppClient(object owner, object context) : base(owner, context)
    {
        if (owner is ISnppListener) {
            listener = (ISnppListener)owner;
        }

        // Server replies are split into lines on carriage return and line feed.
        this.SetLineTerminator(ComponentBase.CrLfPattern);

        try {
            SetDestinationPort(DefaultPort);
        }
        catch (CoreException) {}

        // Every stored field starts empty, so SendPage fails with 324 until a pager number is set.
        this.ClearFields();
    }

    public void Connect()
    {
        this.Run(StateConnect);
    }

    public void Disconnect()
    {
        // Action 2 is handled by ForceDisconnect, and action 3 in SendPage is handled by
        // connecting and sending the page commands.
        this.Run(2);
    }

    public void Reset()
    {
        this.Run(StateReset);
    }

    public void SendPage()
    {
        this.Run(3);
    }

    internal void SendCommand(StringValue command)
    {
        // A null command raises no outgoing status. EnsureConnected uses this to read the server
        // greeting without reporting a command.
        if (command != null) {
            this.OnStatus(0, command);
        }
        this.SendPrefixed(command, ComponentBase.NewLine);

        bool failed = false;
        // Every reply line is reported with direction 1 and then judged by its first character.
        // Codes starting with 1 and the 214 lines wait for another line, while other 2 codes and
        // codes starting with 3, 8 or 9 end the call successfully.
        for (;;) {
            this.OnStatus(1, receivedData);
            if (receivedData.Length() > 0) {
                switch (receivedData.CharAt(0)) {
                    case '1':
                        break;
                    case '2':
                        if (receivedData.StartsWithText("214")) {
                            break;
                        }
                        return;
                    case '3':
                    case '8':
                    case '9':
                        return;
                    // Any other leading character, or an empty reply, throws 321 carrying the
                    // reply text. For example, "550 invalid" fails while "250 ok" returns.
                    default:
                        failed = true;
                        break;
                }
            }
            else {
                failed = true;
            }

            if (failed) {
                throw new CoreException(321, receivedData);
            }
            // Blocks for the next reply line, then loops to judge it.
            this.WaitForResponse();
        }
    }

    private void SendPageCommands()
    {
        // An empty pager number is rejected with 324 before anything is sent.
        if (this.pagerNumber.Length() == 0) {
            throw new CoreException(324);
        }
        // Each command must be accepted before the next is sent, because SendCommand blocks on its
        // reply.
        this.SendCommand(StringValue.Concat(StringValue.FromText("PAGE "), this.pagerNumber));
        this.SendCommand(StringValue.FromText("DATA"));
        // The message text is followed by a line holding only ".", and SendPrefixed then adds the
        // final line terminator.
        this.SendCommand(StringValue.Concat(this.messageText, StringValue.FromText("\r\n.")));
        this.SendCommand(StringValue.FromText("SEND"));
    }

    private void ClearFields()
    {
        // Clears only the four stored texts; the server host and port stay as set.
        pendingData = callbackNumber = this.messageText = this.pagerNumber = StringValue.FromText("");
    }

    /// <summary>
    /// Connects only when not already connected. On failure it drops the connection and rethrows
    /// the original error.
    /// </summary>
    private void EnsureConnected()
    {
        if (!this.IsConnected()) {
            this.OnStatus(2, StringValue.FromText("Connecting to SNPP server."));
            // After the receive loop starts, the null command waits for the greeting; a CALL
            // command is sent only when a callback number is set.
            this.RunReceiveLoop();
            try {
                this.SendCommand((StringValue)null);
                if (callbackNumber.Length() > 0) {
                    this.SendCommand(StringValue.Concat(StringValue.FromText("CALL "), callbackNumber));
                }
            }
            catch (CoreException) {
                try {
                    // Errors raised while dropping the connection are ignored so that the original
                    // failure is the one rethrown.
                    this.ForceDisconnect();
                }
                catch (CoreException) {}
                throw;
            }
        }
    }

    /// <summary>
    /// Sends QUIT and then closes. The finally block closes the connection even when QUIT is
    /// rejected or fails.
    /// </summary>
    private void ForceDisconnect()
    {
        if (this.IsConnected()) {
            try {
                this.OnStatus(2, StringValue.FromText("Forcing disconnection from SNPP server."));
                this.SendCommand(StringValue.FromText("QUIT"));
            }
            finally {
                this.OpenOrClose(false);
            }
        }
    }

    public void Run(int action)
    {
        this.PerformAction(action);
    }

    /// <summary>
    /// Action 0 cancels without claiming the busy flag, so it can interrupt a running action. Any
    /// other action is claimed under the lock, runs outside it and is released in the finally
    /// block.
    /// </summary>
    private void PerformAction(int action)
    {
        if (action == StateIdle) {
            this.CancelOperation();
        }
        else {
            ThreadLockHelper.AcquireLock(LockObject);
            try {
                if (currentAction != StateIdle) {
                    throw new CoreException(323);
                }
                // The tick count is reset before each claimed action.
                this.ResetTicks();
                currentAction = action;
            }
            finally {
                ThreadLockHelper.ReleaseLock(LockObject);
            }

            try {
                try {
                    switch (action) {
                        case 3:
                            this.EnsureConnected();
                            this.SendPageCommands();
                            break;
                        case StateConnect:
                            this.EnsureConnected();
                            break;
                        case 2:
                            this.ForceDisconnect();
                            break;
                        case StateReset:
                            this.ClearFields();
                            break;
                        case StateSendPending:
                            if (pendingData.Length() > 0) {
                                // Nothing is sent when the pending command is empty.
                                this.SendCommand(pendingData);
                            }
                            break;
                    }
                }
                catch (CoreException nse) {
                    // Only the first error is kept, so an error stored earlier in PendingError is
                    // not replaced.
                    if ((object)PendingError == null) {
                        PendingError = nse;
                    }
                }
            }
            finally {
                ThreadLockHelper.AcquireLock(LockObject);
                try {
                    // The busy flag is cleared before any error is thrown, so the next action can
                    // start.
                    currentAction = StateIdle;
                    if ((object)PendingError != null) {
                        // Error code 201 triggers StartConnection(false, 0L), whose own errors are
                        // ignored, before PendingError is thrown.
                        if (PendingError.GetCode() == 201) {
                            try {
                                this.StartConnection(false, 0L);
                            }
                            catch (CoreException) {}
                        }
                        throw PendingError;
                    }
                }
                finally {
                    ThreadLockHelper.ReleaseLock(LockObject);
                }
            }
        }
    }

    public int OperationState()
    {
        return currentAction;
    }

    public StringValue ServerHost()
    {
        return this.GetDestinationHost();
    }

    public void SetServerName(StringValue value)
    {
        this.SetDestinationHost(value);
    }

    public int GetServerPort()
    {
        return this.GetDestinationPort();
    }

    public void SetServerPort(int value)
    {
        SetDestinationPort(value);
    }

    public StringValue PagerNumber()
    {
        return this.pagerNumber;
    }

    public void SetPagerNumber(StringValue value)
    {
        this.pagerNumber = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue MessageText()
    {
        return this.messageText;
    }

    public void SetMessageText(StringValue value)
    {
        this.messageText = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue CallbackNumber()
    {
        return callbackNumber;
    }

    public void SetCallbackNumber(StringValue value)
    {
        callbackNumber = value != null ? value : ComponentBase.EmptyBuffer;
    }

    /// <summary>
    /// Stores the command and sends it at once through action 5, so it fails with 323 while another
    /// action is running.
    /// </summary>
    public void SetCommand(StringValue value)
    {
        pendingData = value != null ? value : ComponentBase.EmptyBuffer;
        this.PerformAction(StateSendPending);
    }

    public override void NotifyConnectResult(CoreException error)
    {
        // The base class runs first. A failed connect is then reported as error 322 rather than
        // the original error.
        base.NotifyConnectResult(error);
        if ((object)error == null) {
            this.OnStatus(2, StringValue.FromText("Connected."));
        }
        else {
            this.NotifyError(new CoreException(322));
        }
    }

    public override void NotifyDisconnect(CoreException error)
    {
        // The base class runs first. A disconnect with an error is then reported as 322.
        base.NotifyDisconnect(error);
        if ((object)error == null) {
            this.OnStatus(2, StringValue.FromText("Disconnected."));
        }
        else {
            this.NotifyError(new CoreException(322));
        }
    }

    /// <summary>
    /// Direction 0 carries an outgoing command, 1 a server reply and 2 an informational message.
    /// </summary>
    public virtual void OnStatus(int direction, StringValue message)
    {
        if (this.listener != null) {
            listener.OnStatus(direction, message);
        }
    }

    public override void NotifyError(CoreException error)
    {
        // Only the error code and message reach the listener; with no listener the error is
        // dropped.
        if (this.listener != null) {
            listener.OnError(error.GetCode(), error.GetMessage());
        }
    }
}
}

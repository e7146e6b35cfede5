/*
 * Declares the internal callback contracts that an implementing object must provide to receive
 * notifications as method calls. Most interfaces pair data or status callbacks with an error
 * callback of the same (int code, StringValue description) shape, so shared error handling can be
 * written against that one signature. Raw payloads come as byte arrays and names or text as
 * StringValue, and several members add an end-of-line flag or a direction code. Because these are
 * interfaces, adding or changing a member breaks every implementer.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.core {
	/// <summary>
	/// The element callbacks come as a start/end pair that share namespace, local name, qualified
	/// name and an isEmpty flag. Character data is the only member given as raw bytes rather than
	/// StringValue, so any text decoding is left to the implementer.
	/// </summary>
	internal interface IXmlEventSink {
		void OnCharacters(byte[] text);
		void OnComment(StringValue text);
		void OnEndElement(StringValue nameSpace, StringValue element, StringValue QName, bool isEmpty);
		void OnEndPrefixMapping(StringValue prefix);
		void OnError(int errorCode, StringValue description);
		/// <summary>
		/// The value parameter is an array, so an implementer can place a replacement value in its
		/// elements, and whoever holds the same array sees it after the call returns.
		/// </summary>
		void OnEvalEntity(StringValue entity, StringValue[] value);
		void OnIgnorableWhitespace(StringValue text);
		void OnMeta(StringValue text);
		void OnPI(StringValue text);
		void OnSpecialSection(StringValue sectionId, StringValue text);
		void OnStartElement(StringValue nameSpace, StringValue element, StringValue QName, bool isEmpty);
		void OnStartPrefixMapping(StringValue prefix, StringValue URI);
	}
	/// <summary>
	/// Besides connection and data callbacks, it reports negotiation through four option-code
	/// callbacks (Do, Dont, Will, Wont) plus raw sub-option bytes, and leaves the meaning of each
	/// code to the implementer.
	/// </summary>
	internal interface IDecoderListener {
		void OnCommand(int commandCode);
		void OnConnected(int statusCode, StringValue description);
		void OnDataIn(byte[] text);
		void OnDisconnected(int statusCode, StringValue description);
		void OnDo(int optionCode);
		void OnDont(int optionCode);
		void OnError(int errorCode, StringValue description);
		void OnReadyToSend();
		void OnSubOption(byte[] subOption);
		void OnWill(int optionCode);
		void OnWont(int optionCode);
	}
	/// <summary>
	/// It has the same connection, header and cookie callbacks as IHttpListener and IFormListener,
	/// but its transfer events carry no direction and it adds a percentage progress callback. The
	/// three are distinct types, so one implementation satisfies another only if it declares each
	/// of them.
	/// </summary>
	internal interface IUploadEventSink {
		void OnConnected(int statusCode, StringValue description);
		void OnDisconnected(int statusCode, StringValue description);
		void OnEndTransfer();
		void OnError(int errorCode, StringValue description);
		void OnHeader(StringValue field, StringValue value);
		void OnSetCookie(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure);
		void OnStartTransfer();
		void OnTransfer(int bytesTransferred, byte[] text);
		void OnUploadProgress(int percentDone);
	}
	/// <summary>
	/// OnOverviewEntry delivers a whole row as separate arguments, with numeric fields as ints.
	/// OnArticleData passes body bytes together with an EOL flag.
	/// </summary>
	internal interface INntpEvents {
		void OnEnd();
		void OnError(int errorCode, StringValue description);
		void OnGroup(StringValue group, int firstArticle, int lastArticle, bool canPost);
		void OnOverviewEntry(int articleNumber, StringValue subject, StringValue from, StringValue articleDate, StringValue messageId, StringValue references, int articleSize, int articleLines, StringValue otherHeaders);
		void OnResponse(int articleNumber, StringValue header);
		void OnHeader(StringValue field, StringValue value);
		void OnStatus(int direction, StringValue message);
		void OnBegin();
		void OnArticleData(int bytesTransferred, byte[] text, bool EOL);
	}
	/// <summary>
	/// Unlike IHttpListener, OnTransfer here reports only a byte count, with no data and no
	/// direction.
	/// </summary>
	internal interface ISoapListener {
		void OnConnected(int  statusCode, StringValue description);
		void OnDisconnected(int  statusCode, StringValue description);
		void OnEndTransfer();
		void OnError(int  errorCode, StringValue description);
		void OnHeader(StringValue field, StringValue  value);
		void OnSetCookie(StringValue name, StringValue  value, StringValue  expires, StringValue domain, StringValue  path, bool   secure);
		void OnStartTransfer();
		void OnTransfer(int  bytesTransferred);
	}
	/// <summary>
	/// The start, end and transfer callbacks take an int direction, so one implementation can
	/// handle both sending and receiving. OnTransfer passes the chunk bytes alongside the count.
	/// </summary>
	internal interface IHttpListener {
		void OnConnected(int statusCode, StringValue description);
		void OnDisconnected(int statusCode, StringValue description);
		void OnEndTransfer(int direction);
		void OnError(int errorCode, StringValue description);
		void OnHeader(StringValue field, StringValue value);
		void OnSetCookie(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure);
		void OnStartTransfer(int direction);
		void OnTransfer(int direction, int bytesTransferred, byte[] text);
	}
	/// <summary>
	/// It uses the Fire prefix rather than On and hands transfer text over as StringValue instead
	/// of bytes, so code written against the On-style sinks does not carry over unchanged.
	/// </summary>
	internal interface IImapEvents {
		void FireEndTransfer();
		void FireError(int errorCode, StringValue description);
		void FireMailboxList(StringValue mailbox, StringValue separator, StringValue flags);
		void FireMessageInfo(StringValue messageId, StringValue subject, StringValue messageDate, StringValue from, StringValue flags, int size);
		void FireMessagePart(StringValue partId, int size, StringValue contentType, StringValue filename, StringValue contentEncoding, StringValue parameters, StringValue multipartMode);
		void FirePITrail(int direction, StringValue message);
		void FireStartTransfer();
		void FireTransfer(int bytesTransferred, StringValue text);
	}
	internal interface IProtocolEvents {
		void FireEndTransfer();
		void FireError(int errorCode, StringValue description);
		void FireResponse(StringValue address);
		void FireTrail(int direction, StringValue message);
		void FireStartTransfer();
		void FireTransfer(int bytesTransferred);
	}
	internal interface IFtpEventSink {
		void OnDirList( StringValue dirEntry, StringValue fileName, bool isDir, int fileSize, StringValue fileTime );
		void OnEndTransfer();
		void OnError( int errorCode, StringValue description );
		void OnPITrail( int direction, StringValue message );
		void OnStartTransfer();
		void OnTransfer( int bytesTransferred, byte[] text );
	}
	/// <summary>
	/// It has the same five-member shape as IMailerEvents under different names (DataStart,
	/// DataEnd, Progress, Packet). Neither interface extends the other.
	/// </summary>
	internal interface ClientContext {
		void FireDataEnd();
		void FireError(int errorCode, StringValue description);
		void FireProgress(int direction, StringValue message);
		void FireDataStart();
		void FirePacket(int bytesTransferred);
	}
	/// <summary>
	/// OnTransfer here adds an EOL flag to each chunk, which the FTP sink's OnTransfer does not
	/// have.
	/// </summary>
	internal interface IPop3Events {
		void OnEndTransfer();
		void OnError(int errorCode, StringValue description);
		void OnHeader(StringValue field, StringValue value);
		void OnPITrail(int direction, StringValue message);
		void OnStartTransfer();
		void OnTransfer(int bytesTransferred, byte[] text, bool EOL);
	}
	/// <summary>
	/// IRshellEvents and IRexecEvents declare identical members yet are separate types. A class
	/// serving both must list both, and a reference of one type cannot be passed where the other is
	/// expected.
	/// </summary>
	internal interface IRshellEvents {
		void OnConnected(int statusCode, StringValue description);
		void OnDisconnected(int statusCode, StringValue description);
		void OnError(int errorCode, StringValue description);
		void OnStderr(byte[] text, bool EOL);
		void OnStdout(byte[] text, bool EOL);
	}
	internal interface IRexecEvents {
		void OnConnected(int statusCode, StringValue description);
		void OnDisconnected(int statusCode, StringValue description);
		void OnError(int errorCode, StringValue description);
		void OnStderr(byte[] text, bool EOL);
		void OnStdout(byte[] text, bool EOL);
	}
	internal interface IIpportEvents {
		void OnConnected(int statusCode, StringValue description);
		void OnDataIn(byte[] text, bool EOL);
		void OnDisconnected(int statusCode, StringValue description);
		void OnError(int errorCode, StringValue description);
		void OnReadyToSend();
	}
	internal interface ITftpEventSink {
		void OnEndTransfer();
		void OnError(int errorCode, StringValue description);
		void OnStartTransfer();
		void OnTransfer(int bytesTransferred, byte[] text);
	}
	/// <summary>
	/// It has the members of IProtocolEvents without FireResponse, with FirePITrail in place of
	/// FireTrail.
	/// </summary>
	internal interface IMailerEvents {
		void FireEndTransfer();
		void FireError(int errorCode, StringValue description);
		void FirePITrail(int direction, StringValue message);
		void FireStartTransfer();
		void FireTransfer(int bytesTransferred);
	}
	internal interface ILdapEvents {
		void OnError(int errorCode, StringValue description);
		void OnResult(int messageId, StringValue DN, int resultCode, StringValue description);
		void OnSearchComplete(int messageId, StringValue DN, int resultCode, StringValue description);
		void OnSearchResult(int messageId, StringValue DN);
	}
	internal interface IRcpEvents {
		void OnConnected(int statusCode, StringValue description);
		void OnDisconnected(int statusCode, StringValue description);
		void OnError(int errorCode, StringValue description);
		void OnProgress(int percentDone);
	}
	/// <summary>
	/// Unlike IMcastEvents, its members drop the On prefix and report errors through Message, so
	/// one error-handler name cannot serve both interfaces.
	/// </summary>
	internal interface IUdpEvents {
		void DatagramIn(byte[] datagram, StringValue sourceAddress, int sourcePort);
		void Message(int errorCode, StringValue description);
		void FireReadyToSend();
	}
	internal interface IMcastEvents {
		void OnDataIn(byte[] datagram, StringValue sourceAddress, int sourcePort);
		void OnError(int errorCode, StringValue description);
		void OnReadyToSend();
	}
	/// <summary>
	/// OnDataIn passes message type, subtype, payload, checksum and source address as separate
	/// arguments rather than as one packet.
	/// </summary>
	internal interface DatagramCallbacks {
		void OnDataIn(int messageType, int messageSubType, byte[] messageData, int checksum, StringValue sourceAddress);
		void OnError(int errorCode, StringValue description);
		void OnReadyToSend();
	}
	/// <summary>
	/// FireHop and FireHopResolved both take a hop number, so an implementer can pair a resolved
	/// host name with its hop by that number.
	/// </summary>
	internal interface ITracerouteEvents {
		void FireError(int errorCode, StringValue description);
		void FireHop(int hopNumber, StringValue hostAddress, int duration);
		void FireHopResolved(int hopNumber, int statusCode, StringValue hopHostName);
	}
	internal interface ISnppListener {
		void OnError(int errorCode, StringValue description);
		void OnStatus(int direction, StringValue message);
	}
	internal interface IDnsListener {
		void OnError(int errorCode, StringValue description);
		void OnResponse(int requestId, StringValue domain, StringValue mailServer, int precedence, int timeToLive, int statusCode, StringValue description);
	}
	internal interface ConnectionListener2 {
		void OnLookupError(int errorCode, StringValue description);
		void OnLookupResult(int requestId, int statusCode, StringValue description);
	}
	/// <summary>
	/// ProgressSink and ProgressHandler have identical members but are not interchangeable types. A
	/// class that must be handed to both has to declare both.
	/// </summary>
	internal interface ProgressSink {
		void OnProgress(int percentDone);
	}
	internal interface ProgressHandler {
		void OnProgress(int percentDone);
	}
	internal interface IPingEvents {
		void OnError(int errorCode, StringValue description);
	}
	internal interface IErrorListener {
		void OnError(int errorCode, StringValue description);
	}
	internal interface ClientHost {
		void FireError(int errorCode, StringValue description);
	}
	internal interface IWaitListener {
		void OnWait(int value);
	}
	internal interface IFormListener {
		void OnConnected(int statusCode, StringValue description);
		void OnDisconnected(int statusCode, StringValue description);
		void OnError(int errorCode, StringValue description);
		void OnHeader(StringValue field, StringValue value);
		void OnSetCookie(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure);
		void OnStartTransfer();
		void OnTransfer(int bytesTransferred, byte[] text);
		void OnEndTransfer();
	}
	/// <summary>
	/// The record callbacks use positional names a0 onward, and three shapes repeat: A, B and E
	/// share one, and C, D and F share another, so a helper written for one member of a shape fits
	/// the others.
	/// </summary>
	internal interface IPagerListener {
		void OnData(byte[] data, StringValue text);
		void OnRecordA(int a0, StringValue a1, int a2, int a3, StringValue a4, int a5);
		void OnRecordB(int a0, StringValue a1, int a2, int a3, StringValue a4, int a5);
		void OnRecordC(int a0, StringValue a1, StringValue a2, int a3);
		void OnRecordD(int a0, StringValue a1, StringValue a2, int a3);
		void OnRecordE(int a0, StringValue a1, int a2, int a3, StringValue a4, int a5);
		void OnRecordF(int a0, StringValue a1, StringValue a2, int a3);
		void OnPageRecord(StringValue a0, StringValue a1, StringValue a2, int a3, int a4, int a5, StringValue a6, int a7);
		void OnComplete();
		void OnError(int errorCode, StringValue description);
	}
	/// <summary>
	/// Every per-connection callback takes an index first, so one implementer can serve many
	/// connections. OnError alone carries no index.
	/// </summary>
	internal interface ListenerCallbacks {
		/// <summary>
		/// The bool array lets the implementer answer through its elements, and the answer stays
		/// visible to the caller holding the same array.
		/// </summary>
		void OnConnectionRequest(bool[] accept);
		void OnConnected(int index, int statusCode, StringValue description);
		void OnDataIn(int index, byte[] data, bool flag);
		void OnDisconnected(int index, int statusCode, StringValue description);
		void OnReadyToSend(int index);
		void OnError(int errorCode, StringValue description);
	}
	/// <summary>Marks an owner whose connections use the secure default port.</summary>
	internal interface MessageSource {
	}
}

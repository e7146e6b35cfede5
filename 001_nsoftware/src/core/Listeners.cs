using System;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal interface IXmlEventSink {
		void a(byte[] text);
		void a(StringValue text);
		void a(StringValue nameSpace, StringValue element, StringValue QName, bool isEmpty);
		void b(StringValue prefix);
		void a(int errorCode, StringValue description);
		void a(StringValue entity, StringValue[] value);
		void c(StringValue text);
		void d(StringValue text);
		void e(StringValue text);
		void a(StringValue sectionId, StringValue text);
		void b(StringValue nameSpace, StringValue element, StringValue QName, bool isEmpty);
		void b(StringValue prefix, StringValue URI);
	}
	internal interface IDecoderListener {
		void a(int commandCode);
		void a(int statusCode, StringValue description);
		void a(byte[] text);
		void b(int statusCode, StringValue description);
		void b(int optionCode);
		void c(int optionCode);
		void c(int errorCode, StringValue description);
		void a();
		void b(byte[] subOption);
		void d(int optionCode);
		void e(int optionCode);
	}
	internal interface IUploadEventSink {
		void a(int statusCode, StringValue description);
		void b(int statusCode, StringValue description);
		void a();
		void c(int errorCode, StringValue description);
		void a(StringValue field, StringValue value);
		void a(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure);
		void b();
		void a(int bytesTransferred, byte[] text);
		void a(int percentDone);
	}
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
	internal interface ISoapListener {
		void a(int  statusCode, StringValue description);
		void b(int  statusCode, StringValue description);
		void a();
		void c(int  errorCode, StringValue description);
		void a(StringValue field, StringValue  value);
		void a(StringValue name, StringValue  value, StringValue  expires, StringValue domain, StringValue  path, bool   secure);
		void b();
		void a(int  bytesTransferred);
	}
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
		void a( StringValue dirEntry, StringValue fileName, bool isDir, int fileSize, StringValue fileTime );
		void a();
		void a( int errorCode, StringValue description );
		void b( int direction, StringValue message );
		void b();
		void a( int bytesTransferred, byte[] text );
	}
	internal interface ClientContext {
		void FireDataEnd();
		void FireError(int errorCode, StringValue description);
		void FireProgress(int direction, StringValue message);
		void FireDataStart();
		void FirePacket(int bytesTransferred);
	}
	internal interface ac {
		void a();
		void a(int errorCode, StringValue description);
		void a(StringValue field, StringValue value);
		void b(int direction, StringValue message);
		void b();
		void a(int bytesTransferred, byte[] text, bool EOL);
	}
	internal interface IRshellEvents {
		void a(int statusCode, StringValue description);
		void b(int statusCode, StringValue description);
		void c(int errorCode, StringValue description);
		void a(byte[] text, bool EOL);
		void b(byte[] text, bool EOL);
	}
	internal interface IRexecEvents {
		void a(int statusCode, StringValue description);
		void b(int statusCode, StringValue description);
		void c(int errorCode, StringValue description);
		void a(byte[] text, bool EOL);
		void b(byte[] text, bool EOL);
	}
	internal interface IIpportEvents {
		void a(int statusCode, StringValue description);
		void a(byte[] text, bool EOL);
		void b(int statusCode, StringValue description);
		void c(int errorCode, StringValue description);
		void a();
	}
	internal interface ITftpEventSink {
		void OnEndTransfer();
		void OnError(int errorCode, StringValue description);
		void OnStartTransfer();
		void OnTransfer(int bytesTransferred, byte[] text);
	}
	internal interface IMailerEvents {
		void FireEndTransfer();
		void FireError(int errorCode, StringValue description);
		void FirePITrail(int direction, StringValue message);
		void FireStartTransfer();
		void FireTransfer(int bytesTransferred);
	}
	internal interface ILdapEvents {
		void a(int errorCode, StringValue description);
		void a(int messageId, StringValue DN, int resultCode, StringValue description);
		void b(int messageId, StringValue DN, int resultCode, StringValue description);
		void b(int messageId, StringValue DN);
	}
	internal interface a {
		void a(int statusCode, StringValue description);
		void b(int statusCode, StringValue description);
		void c(int errorCode, StringValue description);
		void a(int percentDone);
	}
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
	internal interface DatagramCallbacks {
		void a(int messageType, int messageSubType, byte[] messageData, int checksum, StringValue sourceAddress);
		void a(int errorCode, StringValue description);
		void a();
	}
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
		void a(int errorCode, StringValue description);
		void a(int requestId, StringValue domain, StringValue mailServer, int precedence, int timeToLive, int statusCode, StringValue description);
	}
	internal interface ConnectionListener2 {
		void OnLookupError(int errorCode, StringValue description);
		void OnLookupResult(int requestId, int statusCode, StringValue description);
	}
	internal interface ProgressSink {
		void OnProgress(int percentDone);
	}
	internal interface ProgressHandler {
		void a(int percentDone);
	}
	internal interface IPingEvents {
		void OnError(int errorCode, StringValue description);
	}
	internal interface IErrorListener {
		void a(int errorCode, StringValue description);
	}
	internal interface ClientHost {
		void FireError(int errorCode, StringValue description);
	}
	internal interface bp {
		void a(int value);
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
	internal interface ListenerCallbacks {
		void a(bool[] accept);
		void a(int index, int statusCode, StringValue description);
		void a(int index, byte[] data, bool flag);
		void b(int index, int statusCode, StringValue description);
		void a(int index);
		void a(int errorCode, StringValue description);
	}
	/// <summary>Marks an owner whose connections use the secure default port.</summary>
	internal interface MessageSource {
	}
}

/*
 * Collects form fields as parallel name and value lists and sends them through the inherited
 * request methods in one of three shapes. These are a URL-encoded POST body, a multipart POST body
 * assembled with MimeMessage, or a query string added to the URL of a GET. RunMethod admits one
 * operation at a time by checking and setting formMethod under LockObject. Once past that check,
 * it keeps the first CoreException in PendingError, returns to idle on the way out and rethrows
 * that error. Base-class callbacks reach the owner only when it implements IFormListener, and
 * transfer callbacks stop once an error is pending.
 */
namespace nsoftware.core {
    using System;
    using nsoftware.core.Interop;
    internal class HttpFormRequest : HttpRequestControl {
        /// <summary>
        /// Values of formMethod; ContentIdle passed to BeginMethod means cancel rather than a
        /// request.
        /// </summary>
        private const int ContentIdle = 0;
        internal const int ContentSending = 1;
        private const int ContentResetting = 2;
        /// <summary>
        /// Values of formEncoding, chosen through SetContentType(int).
        /// </summary>
        internal const int EncodingUrl = 0;
        internal const int EncodingMultipart = 1;
        internal const int EncodingRaw = 2;
        private IFormListener formListener;
        private int formMethod = ContentIdle;
        private int formEncoding = EncodingUrl;
        /// <summary>
        /// A name and a value at the same index form one field; the public accessors are 1-based,
        /// while these lists are 0-based.
        /// </summary>
        private ObjectList fieldNames = new ObjectList();
        private ObjectList fieldValues = new ObjectList();
        private MimeMessage formMessage;
        /// <summary>
        /// When owner does not implement IFormListener, formListener stays null and every Notify
        /// override does nothing.
        /// </summary>
        public HttpFormRequest(object owner, object context) : base(owner, context) {
                if (owner is IFormListener) {
                    this.formListener = (IFormListener) owner;
                }

                this.formMessage = new MimeMessage(null, context);
            }

        public void AddField(StringValue name, StringValue value) {
                this.fieldNames.Add(name);
                this.fieldValues.Add(value);
            }

        public void Cancel() {
                this.BeginMethod(ContentIdle);
            }

        public void Finish() {
                this.BeginMethod(ContentResetting);
            }

        public void Send() {
                this.BeginMethod(ContentSending);
            }

        /// <summary>
        /// For EncodingRaw, the fields are added as a query to this url.
        /// </summary>
        public void ExtractBody(StringValue url) {
                this.SetRawUrl(url);
                this.BeginMethod(ContentSending);
            }

        /// <summary>
        /// Joins name=value pairs with '&amp;' between them, so two fields give n1=v1&amp;n2=v2,
        /// each side passed through UrlEncoder.UrlEncode; with no fields the result is empty.
        /// </summary>
        private StringValue BuildQuery() {
                ByteBuilder query = new ByteBuilder();
                for (int index = 0; index < this.fieldNames.Count(); index++) {
                    query.Append(UrlEncoder.UrlEncode(StringValue.ToNativeString(this.GetFieldName(index + 1))));
                    query.Append('=');
                    query.Append(UrlEncoder.UrlEncode(StringValue.ToNativeString(this.GetFieldValue(index + 1))));
                    if (index < this.fieldNames.Count() - 1) {
                        query.Append('&');
                    }
                }

                return query.ToByteString();
            }

        public void BeginMethod(int method) {
                this.RunMethod(method);
            }

        private void RunMethod(int method) {
                // Cancel skips the lock and the busy check, so it is not refused while another
                // operation is active.
                if (method == ContentIdle) {
                    this.CancelOperation();
                    return;
                }

                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    // A second caller fails with 154 here, before the try below, so the running
                    // operation's state is left alone.
                    if (this.formMethod != ContentIdle) {
                        throw new CoreException(154);
                    }

                    this.ResetTicks();
                    this.formMethod = method;
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }

                try {
                    if (method == ContentResetting) {
                        // Puts the fields and the encoding back to their starting values before
                        // the base reset.
                        this.RemoveField(0);
                        this.SetContentType(EncodingUrl);
                        base.BeginMethod(MethodReset);
                        // just wipe
                        return;
                    }

                    // An encoding outside the three known values matches no case, so nothing is
                    // sent and the finally block just returns to idle.
                    switch (this.formEncoding) {
                    // switch kind of request
                    case EncodingUrl:
                        // x-www-form-urlencoded
                        base.SetBody(MimeHeaderCodec.ToDefaultBytes(this.BuildQuery()));
                        base.BeginMethod(MethodPost);
                        break;
                    case EncodingMultipart:
                        // multipart-form
                        this.formMessage.Run(MimeMessage.ActionReset);
                        this.formMessage.SetPartCount(this.FieldCount());
                        for (int index = 0; index < this.fieldNames.Count(); index++) {
                            this.formMessage.SetPartBytes(index, MimeHeaderCodec.ToDefaultBytes(this.GetFieldValue(index + 1)));
                            this.formMessage.SetPartEncodingIndex(index, MimeMessage.EncodingSevenBit);
                            // Each part holds the field value marked as 7-bit, with a
                            // Content-Disposition header naming the field.
                            this.formMessage.SetPartHeader(index, StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("Content-Disposition: form-data; name=\""), this.GetFieldName(index + 1)), StringValue.FromText("\"")), ComponentBase.NewLine));
                        }

                        // Zero or one field still yields a two-part message; the added part gets
                        // no bytes or header here.
                        if (this.formMessage.GetPartCount() < 2) {
                            this.formMessage.SetPartCount(2);
                        }

                        this.formMessage.Run(MimeMessage.ActionSaveMemory);
                        this.SetContentType(StringValue.Concat(StringValue.Concat(StringValue.FromText("multipart/form-data; boundary=\""), this.formMessage.GetBoundary()), StringValue.FromText("\"")));
                        base.SetBody(this.formMessage.GetData());
                        base.BeginMethod(MethodPost);
                        break;
                    case EncodingRaw:
                        StringValue baseUrl = this.GetRawUrl();
                        this.SetRawUrl(StringValue.Concat(StringValue.Concat(baseUrl, StringValue.FromText(StringValue.ToNativeString(baseUrl).IndexOf('?') >= 0 ? "&" : "?")), this.BuildQuery()));
                        try {
                            base.BeginMethod(MethodGet);
                        }
                        finally {
                            // Restoring the URL even when the GET fails keeps queries from piling
                            // up over repeated sends.
                            this.SetRawUrl(baseUrl);
                        }
                        break;
                    }
                }
                catch (CoreException error) {
                    // An error already pending wins over the one just caught.
                    if (this.PendingError == null) {
                        this.PendingError = error;
                    }
                }
                finally {
                    ThreadLockHelper.AcquireLock(this.LockObject);
                    try {
                        // Returning to idle here lets the next operation start even after a
                        // failure.
                        this.formMethod = ContentIdle;
                        if (this.PendingError != null) {
                            throw this.PendingError;
                        }
                    }
                    finally {
                        ThreadLockHelper.ReleaseLock(this.LockObject);
                    }
                }
            }

        public int GetActiveMethod() {
                return this.formMethod;
            }

        /// <summary>
        /// Records the encoding and sets the matching content-type text through the inherited
        /// string overload. EncodingRaw sets empty text and an unknown value sets none. Only this
        /// overload changes formEncoding.
        /// </summary>
        public void SetContentType(int encoding) {
                this.formEncoding = encoding;
                switch (this.formEncoding) {
                case EncodingUrl:
                    this.SetContentType(StringValue.FromText("application/x-www-form-urlencoded"));
                    break;
                case EncodingMultipart:
                    this.SetContentType(StringValue.FromText("multipart/form-data"));
                    break;
                case EncodingRaw:
                    this.SetContentType(StringValue.FromText(""));
                    break;
                }
            }

        public int ContentType() {
                return this.formEncoding;
            }

        /// <summary>
        /// Both lists get the same count so names and values stay paired; Finish passes 0.
        /// </summary>
        public void RemoveField(int count) {
                this.fieldNames.SetCount(count);
                this.fieldValues.SetCount(count);
            }

        public int FieldCount() {
                return this.fieldNames.Count();
            }

        public void SetFieldName(int fieldIndex, StringValue name) {
                this.fieldNames.SetAt(name, fieldIndex - 1);
            }

        public StringValue GetFieldName(int fieldIndex) {
                return (StringValue) this.fieldNames.GetAt(fieldIndex - 1);
            }

        public void SetFieldValue(int fieldIndex, StringValue value) {
                this.fieldValues.SetAt(value, fieldIndex - 1);
            }

        public StringValue GetFieldValue(int fieldIndex) {
                return (StringValue) this.fieldValues.GetAt(fieldIndex - 1);
            }

        /// <summary>
        /// A null error is reported as code 0 with "OK".
        /// </summary>
        public override void NotifyConnectResult(CoreException error) {
                if (this.formListener != null) {
                    if (error != null) {
                        this.formListener.OnConnected(error.GetCode(), error.GetDescription());
                    }
                    else {
                        this.formListener.OnConnected(0, StringValue.FromText("OK"));
                    }
                }
            }

        public override void NotifyDisconnect(CoreException error) {
                if (this.formListener != null) {
                    if (error != null) {
                        this.formListener.OnDisconnected(error.GetCode(), error.GetDescription());
                    }
                    else {
                        this.formListener.OnDisconnected(0, StringValue.FromText("OK"));
                    }
                }
            }

        public override void NotifyError(CoreException error) {
                if (this.formListener != null) {
                    this.formListener.OnError(error.GetCode(), error.GetDescription());
                }
            }

        public override void NotifyHeader(StringValue field, StringValue value) {
                if (this.formListener != null) {
                    this.formListener.OnHeader(field, value);
                }
            }

        public override void NotifyCookie(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure) {
                if (this.formListener != null) {
                    this.formListener.OnSetCookie(name, value, expires, domain, path, secure);
                }
            }

        /// <summary>
        /// The three transfer notifications below reach the listener only for direction 1 and only
        /// while no error is pending.
        /// </summary>
        public override void NotifyStatusCode(int direction) {
                if (direction == 1 && this.formListener != null && this.PendingError == null) {
                    this.formListener.OnStartTransfer();
                }
            }

        public override void NotifyDataChunk(int direction, int bytesTransferred, byte[] data) {
                if (direction == 1 && this.formListener != null && this.PendingError == null) {
                    this.formListener.OnTransfer(bytesTransferred, data);
                }
            }

        public override void NotifyProgress(int direction) {
                if (direction == 1 && this.formListener != null && this.PendingError == null) {
                    this.formListener.OnEndTransfer();
                }
            }
    }
}

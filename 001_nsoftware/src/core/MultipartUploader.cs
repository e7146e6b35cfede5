/*
 * Builds and posts a multipart/form-data request from two lists: form fields (name and value) and
 * files (form name and path). It forwards the transfer's events to an owner that implements
 * IUploadEventSink. Callers fill the lists through the 1-based Add, Set and Resize methods, then
 * call Send or UploadTo. RunMethod then marks the uploader active and has the MimeMessage writer
 * lay out one part per field and per file. It saves that body to a temporary file, passes the
 * file's path through SetSecondaryFilePath and posts. Errors raised along the way are kept in
 * PendingError and rethrown once the temporary file is deleted and the state is back to idle.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;
namespace nsoftware.core
{
	internal class MultipartUploader:HttpRequestControl {
	////////// multipart construct
	private const int StateIdle = 0;
	/// <summary>
	/// These are the values of activeMethod. Passing StateIdle to BeginMethod cancels instead of
	/// starting work; the other two start a clear or a post.
	/// </summary>
	internal const int StateActive = 1;
	private const int StateClearing = 2;

	/// <summary>
	/// Changed only under LockObject. A Send, UploadTo or Clear while this is not StateIdle throws
	/// CoreException(532).
	/// </summary>
	private int activeMethod = StateIdle;
	/// <summary>
	/// Fields and files are each kept as two parallel arrays of equal length, since the Resize
	/// methods always replace both arrays at once. Slot i of a name array pairs with slot i of its
	/// value or path array.
	/// </summary>
	private StringValue[] fieldNames = new StringValue[0];
	private StringValue[] fieldValues = new StringValue[0];
	private StringValue[] fileNames = new StringValue[0];
	private StringValue[] fileContents = new StringValue[0];

	protected internal MimeMessage writer;
	/// <summary>
	/// Holds the saved body length plus one, set before each post and used as the divisor for
	/// upload percentages. The extra one keeps it above zero even when no body file was written.
	/// </summary>
	private long totalLength;

	/// <summary>
	/// Stays null when the owner does not implement IUploadEventSink, and then every Notify
	/// override does nothing.
	/// </summary>
	private IUploadEventSink sink = null;

	public MultipartUploader(object owner, object context):base(owner, context) {
		if (owner is IUploadEventSink) {
			sink = (IUploadEventSink)owner;
		}
		writer = new MimeMessage(null, context);
	}

	/// <summary>
	/// Appends by growing the file arrays by one and filling the new last slot. The 1-based index
	/// equals the new count: with two files, i is 3 and lands in array slot 2.
	/// </summary>
	public void AddFile(StringValue name, StringValue contents) {
		int i = this.GetFileCount() + 1;
		this.ResizeFiles(i);
		this.SetFileVarName(i, name);
		this.SetFileName(i, contents);
	}

	public void AddField(StringValue name, StringValue value) {
		int i = this.GetFieldCount() + 1;
		this.ResizeFields(i);
		this.SetFieldName(i, name);
		this.SetFieldValue(i, value);
	}
	
	public void Cancel() {
		this.BeginMethod(StateIdle);
	}
	
	public void Clear() {
		this.BeginMethod(StateClearing);
	}
	
	public void Send() {
		this.BeginMethod(StateActive);
	}
	
	public void UploadTo(StringValue url) {
		this.SetRawUrl(url);
		this.BeginMethod(StateActive);
	}


	private void CheckFileIndex(int index) {
		if (index < 0 || index >= fileNames.Length) {
			throw new CoreException(158);
		}
	}
	
	/// <summary>
	/// Replaces both arrays with new ones of the requested size and copies back the first min(old,
	/// new) entries. Shrinking drops the tail, growing leaves the new slots null, and a negative
	/// count gives empty arrays. For example, 3 entries resized to 5 copies slots 0..2 and leaves 3
	/// and 4 null.
	/// </summary>
	public void ResizeFiles(int count) {
		int i = count < 0 ? 0 : count;
		StringValue[] vec = fileNames;
		StringValue[] vec2 = fileContents;
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			fileNames = new StringValue[i];
			fileContents = new StringValue[i];

			int old = vec.Length;
			if (i > old) {
				i = old;
			}
			while (i-- > 0) {
				fileNames[i] = vec[i];
				fileContents[i] = vec2[i];
			}
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}
	
	public int GetFileCount() {
		return fileNames.Length;
	}

	/// <summary>
	/// Public indexes are 1-based: the decrement maps 1 to slot 0, and CheckFileIndex throws
	/// CoreException(158) for 0 or anything above the count.
	/// </summary>
	public void SetFileVarName(int index, StringValue value) {
		index--;
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			this.CheckFileIndex(index);
			fileNames[index] = value;
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}

	/// <summary>
	/// Reads without taking LockObject, unlike the setters.
	/// </summary>
	public StringValue GetFileVarName(int index) {
		index--;
		this.CheckFileIndex(index);
		return fileNames[index];
	}

	/// <summary>
	/// Stores into fileContents. RunMethod uses each entry both as the path of the file placed in
	/// the part and as the filename in its Content-Disposition header.
	/// </summary>
	public void SetFileName(int index, StringValue value) {
		index--;
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			this.CheckFileIndex(index);
			fileContents[index] = value;
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}

	public StringValue GetFileName(int index) {
		index--;
		this.CheckFileIndex(index);
		return fileContents[index];
	}

	/// <summary>
	/// Same 1-based bounds check as for files, but throws CoreException(159).
	/// </summary>
	private void CheckFieldIndex(int index) {
		if (index < 0 || index >= fieldNames.Length) {
			throw new CoreException(159);
		}
	}
	
	public void ResizeFields(int count) {
		int i = count < 0 ? 0 : count;
		StringValue[] vec = fieldNames;
		StringValue[] vec2 = fieldValues;
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			fieldNames = new StringValue[i];
			fieldValues = new StringValue[i];

			int old = vec.Length;
			if (i > old) {
				i = old;
			}
			while (i-- > 0) {
				fieldNames[i] = vec[i];
				fieldValues[i] = vec2[i];
			}
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}
	
	public int GetFieldCount() {
		return fieldNames.Length;
	}

	public void SetFieldName(int index, StringValue value) {
		index--;
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			this.CheckFieldIndex(index);
			fieldNames[index] = value;
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}

	public StringValue GetFieldName(int index) {
		index--;
		this.CheckFieldIndex(index);
		return fieldNames[index];
	}

	public void SetFieldValue(int index, StringValue value) {
		index--;
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			this.CheckFieldIndex(index);
			fieldValues[index] = value;
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}

	public StringValue GetFieldValue(int index) {
		index--;
		this.CheckFieldIndex(index);
		return fieldValues[index];
	}
	
	public int GetActiveMethod() {
		return activeMethod;
	}
	
	/// <summary>
	/// Shared entry point for Send, UploadTo, Clear and Cancel; it passes straight through to
	/// RunMethod.
	/// </summary>
	public void BeginMethod(int method) {
		this.RunMethod(method);
	}
	
	private void RunMethod(int method) {
		if (method == StateIdle) {
			// Cancelling skips the lock and the busy check and leaves activeMethod as it is.
			this.CancelOperation();
		}
		else {
			ThreadLockHelper.AcquireLock(LockObject);
			try {
				// Only one clear or post runs at a time. Starting another while one runs throws
				// and leaves the running one untouched.
				if (activeMethod != StateIdle) {
					throw new CoreException(532);
				}
				this.ResetTicks();
				
				activeMethod = method;
			}
			finally {
				ThreadLockHelper.ReleaseLock(LockObject);
			}
			// Declared outside the try so the finally block can delete the temporary file whether
			// or not the post succeeded.
			FileEntry file = null;
			try {
				switch (method) {
					case StateClearing:
						// Clearing empties both lists and then resets the base request through
						// MethodReset.
						this.ResizeFields(0);
						this.ResizeFiles(0);
						base.BeginMethod(MethodReset);
						break;
					case StateActive:
						// The writer is reset first so that parts from an earlier send do not
						// carry over.
						writer.Run(MimeMessage.ActionReset);
						int fi = this.GetFieldCount();
						int fo = this.GetFileCount();
						
						// Field parts take writer slots 0..fi-1 and file parts follow at
						// fi..fi+fo-1. With 2 fields and 1 file, the file goes to slot 2.
						writer.SetPartCount(fi + fo);
						for (int i=0; i<fi; ++i) {
							// Each field value is stored as bytes with 7-bit encoding, under a
							// Content-Disposition header that names the field.
							writer.SetPartBytes(i,MimeHeaderCodec.ToDefaultBytes(fieldValues[i]));
							writer.SetPartEncodingIndex(i, MimeMessage.EncodingSevenBit);

							writer.SetPartHeader(i, StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("Content-Disposition: form-data; name=\"" ), fieldNames[i]), StringValue.FromText("\"" )), ComponentBase.NewLine));
						}
						for (int i=0; i<fo; ++i) {
							// Each file is given to the writer by path with binary encoding. Its
							// header names the form field, repeats the path as filename and adds
							// the octet-stream content type.
							writer.SetPartFilePath(fi+i,fileContents[i]);
							writer.SetPartDisposition(fi+i,StringValue.FromText("form-data"));
							writer.SetPartContentType(fi+i,StringValue.FromText("application/octet-stream"));
							writer.SetPartEncodingIndex(fi+i, MimeMessage.EncodingBinary);
							writer.SetPartHeader(fi+i, StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("Content-Disposition: form-data; name=\"" ), fileNames[i]), StringValue.FromText("\"; filename=\"" )), fileContents[i]), StringValue.FromText("\"" )), ComponentBase.NewLine), StringValue.FromText("Content-Type: application/octet-stream")), ComponentBase.NewLine));
						}
						// With no fields and no files, no body file is written and no content type
						// is set before posting.
						if (fi + fo > 0) {
							// SetData receives this temporary file's path, and ActionSaveFile then
							// writes the whole multipart body into it.
							file = FileEntry.CreateTempFile("ipw","tmp");
							writer.SetData(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(file.GetPath())));
							
							writer.Run(MimeMessage.ActionSaveFile);
							
							// The boundary is read back from the writer after saving, so the
							// Content-Type header matches the saved body.
							SetContentType(StringValue.Concat(StringValue.Concat(StringValue.FromText("multipart/form-data; boundary=\"" ), writer.GetBoundary()), StringValue.FromText("\"" )));
							SetSecondaryFilePath(StringValue.FromText(file.GetPath()));
						}
						// For example, a 999-byte body gives 1000, and a data chunk count of 500
						// then reports 500*100/1000 = 50 percent; with no file this is 1.
						totalLength = file == null ? (long)1 : file.Length() + (long)1;
						base.BeginMethod(MethodPost);
						break;
					}
				}
			catch (CoreException ex) {
				// Only the first error is kept, so a later error does not replace one raised
				// earlier in the request.
				if (PendingError == null) {
					PendingError = ex;
				}
			}
			finally {
				// Failures to delete the temporary file are swallowed so they cannot hide the
				// stored error below.
				if (file != null) {
					try {
						file.Delete2();
					}
					catch (System.Exception) { }
				}
				ThreadLockHelper.AcquireLock(LockObject);
				try {
					// Returning to idle before rethrowing lets the next send start after a failed
					// one.
					activeMethod = StateIdle;
					if (PendingError != null) {
						// For error 201, StartConnection(false, 0) is also called, ignoring any
						// failure there, before the stored error is rethrown.
						if (PendingError.GetCode() == 201) {
							try {
								((SocksClient)this).StartConnection(false, 0);
							}
							catch (CoreException) { }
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

	////////// async/multipart events

	public override void NotifyConnectResult(CoreException error) {
		// Success is reported as code 0 with the text OK; a failure passes on the error's code and
		// description.
		if (sink != null) {
			if (error != null) {
				sink.OnConnected(error.GetCode(),error.GetDescription());
			}
			else {
				sink.OnConnected(0,((StringValue.FromText("OK"))));
			}
		}
	}
	
	public override void NotifyDisconnect(CoreException error) {
		if (sink != null) {
			if (error != null) {
				sink.OnDisconnected(error.GetCode(),error.GetDescription());
			}
			else {
				sink.OnDisconnected(0,((StringValue.FromText("OK"))));
			}
		}
	}
	
	public override void NotifyError(CoreException error) {
		if (sink != null) {
			sink.OnError(error.GetCode(),error.GetDescription());
		}
	}
	
	public override void NotifyHeader(StringValue name, StringValue value) {
		if (sink != null) {
			sink.OnHeader(name, value);
		}
	}
	
	public override void NotifyCookie(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure) {
		if (sink != null) {
			sink.OnSetCookie(name, value, expires, domain, path, secure);
		}
	}
	
	public override void NotifyStatusCode(int direction) {
		// Direction 0 drives the upload-progress events and direction 1 the transfer events. Once
		// PendingError is set, none of them are raised.
		if (direction == 0 && sink != null && PendingError == null) {
			sink.OnUploadProgress(0);
		}
		if (direction == 1 && sink != null && PendingError == null) {
			sink.OnStartTransfer();
		}
	}

	public override void NotifyDataChunk(int direction, int count, byte[] data) {
		if (direction == 0 && sink != null && PendingError == null) {
			// The count is widened to long before multiplying, so count*100 cannot overflow int;
			// the divisor is always at least 1.
			sink.OnUploadProgress((int)(((long)count * 100) / totalLength));
		}
		if (direction == 1 && sink != null && PendingError == null) {
			sink.OnTransfer(count, data);
		}
	}
	
	public override void NotifyProgress(int direction) {
		if (direction == 0 && sink != null && PendingError == null) {
			// Completion in direction 0 always reports 100 percent, whatever the last computed
			// percentage was.
			sink.OnUploadProgress(100);
		}
		if (direction == 1 && sink != null && PendingError == null) {
			sink.OnEndTransfer();
		}
	}

	}

}

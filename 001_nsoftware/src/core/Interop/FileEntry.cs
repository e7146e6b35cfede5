namespace nsoftware.core.Interop {
using System;
using System.IO;

internal partial class FileEntry {
	FileInfo Value;
	FileNotFoundException _Exception;

	internal FileEntry(string path) {
		Value = new FileInfo(path);
	}

	internal StringValue GetName() {
		return (this.Value==null ? StringValue.FromText("") : StringValue.FromText(this.Value.Name));
	}

	internal bool Exists() {
		// FileInfo.Exists is false for directories, so a separate directory check is added.
		return (this.Value==null) ? false : (this.Value.Exists || this.IsDirectory());
	}

	/// <summary>
	/// Directory.Delete is not recursive. A non-empty directory therefore fails and returns false,
	/// like any other error.
	/// </summary>
	internal bool Delete2() {
		try {
			if (this.IsDirectory())
				Directory.Delete(this.Value.FullName);
			else
				this.Value.Delete();
			return true;
		} catch(Exception ex) {
			return false;
		}
	}

	/// <summary>
	/// FileInfo.Length throws for missing files and for directories. Both report 0.
	/// </summary>
	internal long Length() {
		try {return this.Value.Length;}
		catch (Exception ex) {return 0;}
	}

	internal long LastModified() {
		// Milliseconds since 1970 of the UTC last-write time.
		return EpochTime.FromTicks(this.Value.LastWriteTimeUtc.Ticks);
	}

	internal bool TrySetLastModified(long timestamp) {
		try {return true;}
		catch (IOException ex) {return false;}
	}

	internal static FileEntry CreateTempFile(string filename, string extension) {
		// The name is the temp folder plus the given name, a unique id, a dot and the extension.
		return new FileEntry(Path.GetTempPath()+filename+Guid.NewGuid().ToString("N")+"."+extension);
	}

	internal bool MoveTo(FileEntry filepath) {
		try{this.Value.MoveTo(StringValue.ToNativeString(filepath.GetPathValue()));} catch(Exception ex) {return false;}
		return true;
	}
	public string GetPath() {
		return this.Value.FullName;
	}

	internal StringValue GetPathValue() {
		if (this.Value==null) {
			// When there is no FileInfo, the stored exception is thrown instead of a path.
			throw this._Exception;
		}
		return StringValue.FromText(this.Value.FullName);
	}

	internal FileEntry Clone() {
		return new FileEntry(StringValue.ToNativeString(this.GetPathValue()));
	}

	internal string GetFullPath() {
		return this.Value.FullName;
	}

	internal bool IsDirectory() {
		return (this.Value==null) ? false : Directory.Exists(this.Value.FullName);
	}

	internal bool CreateDirectory() {
		try{Directory.CreateDirectory(this.Value.FullName);}catch(Exception ex) {return false;}
		return true;
	}

	internal StringValue[] ListEntries() {
		// Any failure returns null rather than an empty array.
		try {
			string[] ft=Directory.GetFileSystemEntries(this.Value.FullName);
			StringValue[] p=new StringValue[ft.Length];
  		for (int i=0;i<p.Length;i++) {
				p[i]=new StringValue(ft[i]);
				// Strips everything up to the last '/' and then up to the last '\\', leaving bare
				// names. When the character is absent, -1 keeps the whole string.
				int n=p[i].LastIndexOfChar('/');
				p[i]=StringValue.FromText(p[i].SubstringFrom(n+1));
				n=p[i].LastIndexOfChar('\\');
				p[i]=StringValue.FromText(p[i].SubstringFrom(n+1));
			}
			return p;
		} catch (Exception ex) {return null;}
	}

	static internal char DirectorySeparator ()  {
		return Path.DirectorySeparatorChar;
	}
}; // end of file
}

namespace nsoftware.core.Interop {
using System;

internal class StringTokenizer:TokenEnumerator {
	int cursor;
	/// <summary>
	/// Start of the next token as found by the last HasMoreTokens. NextToken reuses it, and it is
	/// -1 when none is cached.
	/// </summary>
	int changed;
	int end;
	StringValue str;
	StringValue delim;
	bool returnTokens;

	/// <summary>
	/// Set when the delimiters change, so the cached position in changed is not reused.
	/// </summary>
	bool Changed=false;

	/// <summary>
	/// Characters above the highest delimiter skip the IndexOfChar search.
	/// </summary>
	char maxDelim;

	void UpdateMaxDelimiter() {
		if(this.delim==null)
			this.maxDelim=(char)0;
		else {
			char max=(char)0;
			for (int i=0;i<this.delim.Length();i++)
				if (max<this.delim.CharAt(i)) max=this.delim.CharAt(i);
			this.maxDelim=max;
		}
	}

	internal StringTokenizer(StringValue str, StringValue delim, bool returnTokens) {
		this.cursor=0;
		this.changed=-1;
		this.Changed=false;
		this.str=str;
		this.end=str.Length();
		this.delim=delim;
		this.returnTokens=returnTokens;
		this.UpdateMaxDelimiter();
	}
	internal StringTokenizer(StringValue str, StringValue delim) : this(str,delim,false) {

	}
	/// <summary>
	/// The default delimiters are space, tab, newline, carriage return and form feed.
	/// </summary>
	internal StringTokenizer(StringValue str) : this(str,StringValue.FromText(" \t\n\r\f"),false) {

	}

	int SkipDelimiters(int i) {
		if (this.delim==null) throw new NullReferenceException();
		int cursor=i;
		// With returnTokens, nothing is skipped and each delimiter becomes its own one-character
		// token: "a,,b" split on "," gives a , , b.
		while (!this.returnTokens && cursor<this.end) {
  		char c=this.str.CharAt(cursor);
			if (c>this.maxDelim || this.delim.IndexOfChar(c)<0) break;
			cursor++;
		}
		return cursor;
	}

	int ScanToken(int i) {
		int cursor=i;
		while (cursor<this.end) {
  		char c=this.str.CharAt(cursor);
			if (c<=this.maxDelim && this.delim.IndexOfChar(c)>=0) break;
			cursor++;
		}
		if (this.returnTokens && i==cursor) {
  		char c=this.str.CharAt(cursor);
			if (c<=this.maxDelim && this.delim.IndexOfChar(c)>=0) {
				cursor++;
			}
		}
		return cursor;
	}

	internal bool HasMoreTokens() {
		this.changed=this.SkipDelimiters(this.cursor);
		return this.changed < this.end;
	}

	internal StringValue NextToken() {
		this.cursor=(this.changed>=0 && !this.Changed)? this.changed : this.SkipDelimiters(this.cursor);
		this.Changed=false;
		this.changed=-1;
		if(this.cursor >= this.end) {
			// Thrown when no token remains, so callers check HasMoreTokens first.
			throw new Exception();
		}
		int start=this.cursor;
		this.cursor=this.ScanToken(this.cursor);
		return StringValue.FromText(this.str.SubstringRange(start,this.cursor));
	}

	internal StringValue NextTokenWithDelims(StringValue delim) {
		// The new delimiter set stays in effect for all later calls.
		this.delim=delim;
		Changed=true;
		UpdateMaxDelimiter();
		return NextToken();
	}

	public override bool HasMore () {
		return this.HasMoreTokens();
	}

	public override object Next() {
		object o= this.NextToken();

		return o;
	}

	/// <summary>
	/// Counts from the current position without moving it.
	/// </summary>
	internal int CountTokens() {
		int count=0;
		int cursor=this.cursor;
		while(cursor<this.end) {
				cursor=this.SkipDelimiters(cursor);
				if (cursor>=this.end) break;
				cursor=this.ScanToken(cursor);
				count++;
		}
		return count;
	}
} // end of file
}

namespace nsoftware.core.Interop {
using System;
using System.Text;

internal partial class StringValue{
	string Value;

	internal StringValue(string value) {
		Value = value;
	}

	internal StringValue(byte[] data, int offset, int count) {
		Value = System.Text.Encoding.Default.GetString(data, offset, count);
	}

	/// <summary>Equal when the other value holds the same text (lists search by this).</summary>
	internal bool TextEquals(object other) {
		return other is StringValue && this.Value == ((StringValue) other).Value;
	}

	public override bool Equals(object other) {
		return TextEquals(other);
	}

	internal int Length() {
		return Value.Length;
	}

	public static string ToNativeString(StringValue S) {
		// Null maps to null in both directions, so absent values pass straight through.
		return (S == null) ? null : S.Value;
	}

	public static StringValue FromText(string S) {
		return (S == null) ? null : new StringValue(S);
	}

	/// <summary>
	/// Both arguments must be non-null. A null one throws NullReferenceException.
	/// </summary>
	public static StringValue Concat(StringValue A, StringValue B) {
		return new StringValue(A.Value + B.Value);
	}

	//Wrapper methods:
	internal char CharAt(int i) {return this.Value[i];}
	internal static string ObjectToString (object o) {return o.ToString();}
	internal string[] Split(params char[] chars) {return this.Value.Split(chars);}
	internal string SubstringFrom(int start) {return this.Value.Substring(start);}
	/// <summary>
	/// end is exclusive: "abcdef" with 1 and 4 gives "bcd".
	/// </summary>
	internal string SubstringRange(int start, int end) {return this.Value.Substring(start,end-start);}
	internal string ToUpperCase() {return this.Value.ToUpper();}
	internal string ToLowerCase() {return this.Value.ToLower();}
	internal StringValue Trimmed() {return StringValue.FromText(this.Value.Trim());}
	internal int IndexOfText(string str) {return this.Value.IndexOf(str);}
	internal int IndexOfTextFrom(string str, int n) {return this.Value.IndexOf(str,n);}
	internal int IndexOfTextIn(string str, int n, int m) {return this.Value.IndexOf(str,n,m);}
	internal int IndexOfChar(char c) {return this.Value.IndexOf(c);}
	internal int IndexOfCharFrom(char c, int n) {return this.Value.IndexOf(c,n);}
	internal int LastIndexOfChar(char c) {return this.Value.LastIndexOf(c);}
	internal int LastIndexOfText(string str) {return this.Value.LastIndexOf(str);}
	internal int LastIndexOfCharFrom(char c, int n) {return this.Value.LastIndexOf(c,n);}
	internal int LastIndexOfTextFrom(string str, int n) {return this.Value.LastIndexOf(str,n);}
	internal bool StartsWithText(string str) {return this.Value.StartsWith(str);}
	internal bool EndsWithText(string str) {return this.Value.EndsWith(str);}
	public override int GetHashCode() {return this.Value.GetHashCode();}
	internal bool Equals(string str) {return this.Value.Equals(str);}
	/// <summary>
	/// This is a case-insensitive comparison that uses the current culture.
	/// </summary>
	internal bool EqualsIgnoreCase(string str) {return string.Compare(this.Value,str,true)==0;}
	internal StringValue ReplaceChar(char dept, char newc) {return StringValue.FromText(this.Value.Replace(dept,newc));}
	/// <summary>
	/// Uses the system's default ANSI code page, so characters outside it may not round-trip.
	/// </summary>
	internal byte[] GetBytes() {return Encoding.Default.GetBytes(Value);}
	public override string ToString() {return this.Value;}
}; // end of file
}

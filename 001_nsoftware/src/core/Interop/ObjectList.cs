namespace nsoftware.core.Interop {
using System;
using System.Collections;


internal class ObjectList {
	ArrayList Value = new ArrayList();

	internal int Count() {
			return this.Value.Count;
	}

	/// <summary>
	/// Truncates the list to cap, or pads it with null entries up to cap.
	/// </summary>
	internal void SetCount(int cap) {
		if(cap<this.Value.Count) {
			this.Value.RemoveRange(cap,this.Value.Count-cap);
		} else {
			while (cap>Value.Count) {
				this.Value.Add(null);
			}
		}
	}

	internal void Add(object o) {
		this.Value.Add(o);
	}

	internal void Append(object o) {
		this.Value.Add(o);
	}

	internal void SetAt(object o, int k) {
		this.Value[k]=o;
	}
	
	internal void SetAt(int k, object o) {
		this.Value[k]=o;
	}

	internal int IndexOfItem(object o) {
		// A plain string is wrapped in StringValue before the search, so it is compared as a
		// StringValue.
		return o is string ? Value.IndexOf(new StringValue((string)o)) : Value.IndexOf(o);
	}

	internal bool Contains(object o) {
		return !(this.IndexOfItem(o)==-1);
	}

	internal object PeekLast() {
		if (this.Value.Count==0) {
			// An empty list throws rather than returning null.
			throw new Exception();
		}
		return this.Value[this.Value.Count-1];
	}

	internal bool IsEmpty() {
		return this.Value.Count==0;
	}

	/// <summary>
	/// Searches from the end. A null val throws NullReferenceException.
	/// </summary>
	internal int LastIndexOfItem(object val) {
		for (int i=this.Value.Count-1;i>=0;i--) {
			if(val is string) {
				if(new StringValue((string)val).Equals(this.Value[i])) {
					return i;
				}
			} else {
				if(val.Equals(this.Value[i])) {
					return i;
				}
			}
		}
		return -1;
	}

	internal object GetAt(int k) {
		return this.Value[k];
	}

	internal object ItemAt(int k) {
		return this.Value[k];
	}

	internal object RemoveAt(int k) {
		object o=this.Value[k];
		this.Value.RemoveAt(k);
		return o;
	}
}; // end of file
}

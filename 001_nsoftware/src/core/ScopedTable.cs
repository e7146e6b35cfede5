using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class ScopedTable {
		internal ScopedTable parent;
		internal StringValue primary;
		internal StringValue secondary;
		internal StringValue tertiary;
		internal ObjectList keys;
		internal ObjectList values;
		internal ObjectList flags;
		internal ObjectList marks;
		internal ObjectList codes;
		internal ObjectList tags;
		internal ObjectList ranks;
		internal ObjectList weights;
		internal ByteBuilder index;

		/// <summary>
		/// Matches names case-insensitively, and the first match wins. If nothing matches, the
		/// parent chain is searched, and 202 is thrown when no table has the name.
		/// </summary>
		public StringValue Find(StringValue name) {
			for (int i = 0; i < this.keys.Count(); i++) {
				if (((StringValue)this.keys.ItemAt(i)).EqualsIgnoreCase(StringValue.ToNativeString(name))) {
					return (StringValue)this.values.ItemAt(i);
				}
			}
			if (parent != null) {
				return parent.Find(name);
			}
			throw new CoreException(202);
		}
	}
}

/*
 * Holds one scope of name-value entries linked to an enclosing scope, and resolves a name by
 * searching outward through the parents.
 */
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
		/// A node of the document tree: its namespace, qualified and local names, and the names,
		/// namespaces and values of its attributes. Children and text start empty.
		/// </summary>
		internal ScopedTable(ScopedTable parent, StringValue primary, StringValue secondary, StringValue tertiary, ObjectList flags, ObjectList marks, ObjectList codes) {
			// The caller's flags, marks and codes lists are stored by reference, while keys,
			// values, tags, ranks, weights and index start empty.
			this.parent = parent;
			this.primary = primary;
			this.secondary = secondary;
			this.tertiary = tertiary;
			this.flags = flags;
			this.marks = marks;
			this.codes = codes;
			this.keys = new ObjectList();
			this.values = new ObjectList();
			this.tags = new ObjectList();
			this.ranks = new ObjectList();
			this.weights = new ObjectList();
			this.index = new ByteBuilder();
		}

		/// <summary>
		/// Matches keys case-insensitively in insertion order and returns the value at the same
		/// position, so the first of any duplicates wins. A name not found here is looked up in
		/// parent, and a root with no match throws CoreException(202).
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

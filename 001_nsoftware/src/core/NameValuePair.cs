/*
 * Holds a URL's parts in generically named fields: Name is the scheme, Value the host, Index the
 * port and Label the path.
 */
namespace nsoftware.core {
    using System;
    using nsoftware.core.Interop;
    internal class NameValuePair {
        internal StringValue Name;
        internal StringValue Value;
        internal int Index;
        internal StringValue Label;

        /// <summary>Splits a URL: scheme, host, port (-1 when none is given) and path.</summary>
        internal NameValuePair(StringValue url) {
            string text = StringValue.ToNativeString(url);
            int mark = text.IndexOf("://");
            Name = StringValue.FromText(mark < 0 ? "" : text.Substring(0, mark));
            // Without "://", the scheme is empty and the whole text is read as host and path. The
            // path keeps its leading '/'.
            string rest = mark < 0 ? text : text.Substring(mark + 3);
            int slash = rest.IndexOf('/');
            string authority = slash < 0 ? rest : rest.Substring(0, slash);
            Label = StringValue.FromText(slash < 0 ? "" : rest.Substring(slash));
            int colon = authority.LastIndexOf(':');
            Index = -1;
            if (colon >= 0 && int.TryParse(authority.Substring(colon + 1), out Index)) {
                authority = authority.Substring(0, colon);
            } else {
                // Needed because a failed TryParse leaves 0 in Index.
                Index = -1;
            }
            Value = StringValue.FromText(authority.Substring(authority.LastIndexOf('@') + 1));
        }

        internal NameValuePair(StringValue scheme, StringValue host, int port, StringValue path) {
            Name = scheme;
            Value = host;
            Index = port;
            Label = path;
        }
    }
}

namespace nsoftware.core {
    using System;
    using nsoftware.core.Interop;
    /// <summary>
    /// Plain data holder; callers set and read each field directly.
    /// </summary>
    internal class NameValuePair {
        internal StringValue Name;
        internal StringValue Value;
        internal int Index;
        internal StringValue Label;
    }
}

using System;
using System.ComponentModel;
using System.Security.Permissions;
using System.Runtime.CompilerServices;
using System.Text;

namespace nsoftware.IPWorks
{
	/// <summary>
	///   The Xmlp component is a flexible parser for XML.
	/// </summary>
  public sealed partial class Xmlp : Component, nsoftware.core.IXmlEventSink {
    /// <summary>
    /// The parser behind every method, property and indexer of this component. It also calls back
    /// into this object through IXmlEventSink.
    /// </summary>
    internal nsoftware.core.MarkupParser obj;

    /// <summary>
    /// One backing delegate per event. Each callback checks its field for null and builds event
    /// arguments only when a handler is attached, so unhandled events cost no string conversion.
    /// </summary>
    private OnCharactersHandler onCharacters;
    private OnCommentHandler onComment;
    private OnEndElementHandler onEndElement;
    private OnEndPrefixMappingHandler onEndPrefixMapping;
    private OnErrorHandler onError;
    private OnEvalEntityHandler onEvalEntity;
    private OnIgnorableWhitespaceHandler onIgnorableWhitespace;
    private OnMetaHandler onMeta;
    private OnPIHandler onPI;
    private OnSpecialSectionHandler onSpecialSection;
    private OnStartElementHandler onStartElement;
    private OnStartPrefixMappingHandler onStartPrefixMapping;

    private static readonly Object licenseManagerLock = new Object();

    public Xmlp(string runtimeLicense) {
      obj = new nsoftware.core.MarkupParser(this, new object());
      _AttrName = new AttrNameIndexer(obj);
      _AttrNamespace = new AttrNamespaceIndexer(obj);
      _AttrPrefix = new AttrPrefixIndexer(obj);
      _AttrValue = new AttrValueIndexer(obj);
      _Elements = new ElementsIndexer(obj);
      _Namespaces = new NamespacesIndexer(obj);
      _Prefixes = new PrefixesIndexer(obj);
      BuildDOM = true;
      Validate = true;
      lock (licenseManagerLock) {
        nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
      }
    }

    public Xmlp() : this(null) {}
    
    /// <summary>
    /// Releases the parser before the base component, whatever the value of disposing. Dispose
    /// calls obj.Dispose without a null check, so obj must be assigned before the component is
    /// disposed.
    /// </summary>
    protected override void Dispose(bool disposing) {
      obj.Dispose();
      base.Dispose(disposing);
    }

    #region Public Properties

    public string About {
      get {
        return "";
      }
      set { }
    }

    #endregion

    #region Events

    public delegate void OnCharactersHandler(object sender, XmlpCharactersEventArgs e);
    public delegate void OnCommentHandler(object sender, XmlpCommentEventArgs e);
    public delegate void OnEndElementHandler(object sender, XmlpEndElementEventArgs e);
    public delegate void OnEndPrefixMappingHandler(object sender, XmlpEndPrefixMappingEventArgs e);
    public delegate void OnErrorHandler(object sender, XmlpErrorEventArgs e);
    public delegate void OnEvalEntityHandler(object sender, XmlpEvalEntityEventArgs e);
    public delegate void OnIgnorableWhitespaceHandler(object sender, XmlpIgnorableWhitespaceEventArgs e);
    public delegate void OnMetaHandler(object sender, XmlpMetaEventArgs e);
    public delegate void OnPIHandler(object sender, XmlpPIEventArgs e);
    public delegate void OnSpecialSectionHandler(object sender, XmlpSpecialSectionEventArgs e);
    public delegate void OnStartElementHandler(object sender, XmlpStartElementEventArgs e);
    public delegate void OnStartPrefixMappingHandler(object sender, XmlpStartPrefixMappingEventArgs e);

    public event OnCharactersHandler OnCharacters {
      // Synchronized add and remove lock the instance, so two threads subscribing at once cannot
      // lose one of the combined delegates. The same pattern repeats for every event below.
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onCharacters += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onCharacters -= value; }
    }
    
    public event OnCommentHandler OnComment {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onComment += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onComment -= value; }
    }
    
    public event OnEndElementHandler OnEndElement {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onEndElement += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onEndElement -= value; }
    }
    
    public event OnEndPrefixMappingHandler OnEndPrefixMapping {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onEndPrefixMapping += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onEndPrefixMapping -= value; }
    }
    
    public event OnErrorHandler OnError {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onError += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onError -= value; }
    }
    
    public event OnEvalEntityHandler OnEvalEntity {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onEvalEntity += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onEvalEntity -= value; }
    }
    
    public event OnIgnorableWhitespaceHandler OnIgnorableWhitespace {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onIgnorableWhitespace += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onIgnorableWhitespace -= value; }
    }
    
    public event OnMetaHandler OnMeta {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onMeta += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onMeta -= value; }
    }
    
    public event OnPIHandler OnPI {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onPI += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onPI -= value; }
    }
    
    public event OnSpecialSectionHandler OnSpecialSection {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onSpecialSection += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onSpecialSection -= value; }
    }
    
    public event OnStartElementHandler OnStartElement {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onStartElement += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onStartElement -= value; }
    }
    
    public event OnStartPrefixMappingHandler OnStartPrefixMapping {
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      add { onStartPrefixMapping += value; }
      [MethodImplAttribute(MethodImplOptions.Synchronized)]
      remove { onStartPrefixMapping -= value; }
    }
    

    //callback
    void nsoftware.core.IXmlEventSink.OnCharacters(byte[] text) {
      // The parser's byte array is stored as is and not copied. Decoding to a string waits until a
      // handler reads Text.
      if (onCharacters != null) {
        XmlpCharactersEventArgs e = new XmlpCharactersEventArgs();
        e._TextB = text;
        onCharacters(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnComment(nsoftware.core.Interop.StringValue text) {
      // Raises OnComment. When no handler is attached, the comment text is never converted.
      if (onComment != null) {
        XmlpCommentEventArgs e = new XmlpCommentEventArgs();
        e._Text = nsoftware.core.Interop.StringValue.ToNativeString(text);
        onComment(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnEndElement(nsoftware.core.Interop.StringValue nameSpace, nsoftware.core.Interop.StringValue element, nsoftware.core.Interop.StringValue QName, bool isEmpty) {
      // Raises OnEndElement. All three names are converted before the handler runs, so the handler
      // never sees a half-filled argument.
      if (onEndElement != null) {
        XmlpEndElementEventArgs e = new XmlpEndElementEventArgs();
        e._Namespace = nsoftware.core.Interop.StringValue.ToNativeString(nameSpace);
        e._Element = nsoftware.core.Interop.StringValue.ToNativeString(element);
        e._QName = nsoftware.core.Interop.StringValue.ToNativeString(QName);
        e._IsEmpty = isEmpty;
        onEndElement(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnEndPrefixMapping(nsoftware.core.Interop.StringValue prefix) {
      // Raises OnEndPrefixMapping with the prefix that goes out of scope.
      if (onEndPrefixMapping != null) {
        XmlpEndPrefixMappingEventArgs e = new XmlpEndPrefixMappingEventArgs();
        e._Prefix = nsoftware.core.Interop.StringValue.ToNativeString(prefix);
        onEndPrefixMapping(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
      // Raises OnError. The numeric code is forwarded unchanged, and only the description is
      // converted.
      if (onError != null) {
        XmlpErrorEventArgs e = new XmlpErrorEventArgs();
        e._ErrorCode = errorCode;
        e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
        onError(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnEvalEntity(nsoftware.core.Interop.StringValue entity, nsoftware.core.Interop.StringValue[] value) {
      // value is an in/out slot. value[0] must exist, because it is read before the handler runs
      // and overwritten after. With no handler attached, value[0] is left exactly as the parser
      // gave it.
      if (onEvalEntity != null) {
        XmlpEvalEntityEventArgs e = new XmlpEvalEntityEventArgs();
        e._Entity = nsoftware.core.Interop.StringValue.ToNativeString(entity);
        e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value[0]);
        onEvalEntity(this, e);
        // Runs only after the handler returns, so a handler's change to e.Value is what the parser
        // receives. If the handler does not touch Value, the original text is converted back and
        // stored again.
        value[0] = nsoftware.core.Interop.StringValue.FromText(e._Value);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnIgnorableWhitespace(nsoftware.core.Interop.StringValue text) {
      // Raises OnIgnorableWhitespace with the whitespace text.
      if (onIgnorableWhitespace != null) {
        XmlpIgnorableWhitespaceEventArgs e = new XmlpIgnorableWhitespaceEventArgs();
        e._Text = nsoftware.core.Interop.StringValue.ToNativeString(text);
        onIgnorableWhitespace(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnMeta(nsoftware.core.Interop.StringValue text) {
      // Raises OnMeta.
      if (onMeta != null) {
        XmlpMetaEventArgs e = new XmlpMetaEventArgs();
        e._Text = nsoftware.core.Interop.StringValue.ToNativeString(text);
        onMeta(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnPI(nsoftware.core.Interop.StringValue text) {
      // Raises OnPI with the processing-instruction text.
      if (onPI != null) {
        XmlpPIEventArgs e = new XmlpPIEventArgs();
        e._Text = nsoftware.core.Interop.StringValue.ToNativeString(text);
        onPI(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnSpecialSection(nsoftware.core.Interop.StringValue sectionId, nsoftware.core.Interop.StringValue text) {
      // Raises OnSpecialSection with the section name and its body text.
      if (onSpecialSection != null) {
        XmlpSpecialSectionEventArgs e = new XmlpSpecialSectionEventArgs();
        e._SectionId = nsoftware.core.Interop.StringValue.ToNativeString(sectionId);
        e._Text = nsoftware.core.Interop.StringValue.ToNativeString(text);
        onSpecialSection(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnStartElement(nsoftware.core.Interop.StringValue nameSpace, nsoftware.core.Interop.StringValue element, nsoftware.core.Interop.StringValue QName, bool isEmpty) {
      // Raises OnStartElement. The argument layout matches the end-element callback, so handlers
      // can match the two events by Namespace, Element and QName.
      if (onStartElement != null) {
        XmlpStartElementEventArgs e = new XmlpStartElementEventArgs();
        e._Namespace = nsoftware.core.Interop.StringValue.ToNativeString(nameSpace);
        e._Element = nsoftware.core.Interop.StringValue.ToNativeString(element);
        e._QName = nsoftware.core.Interop.StringValue.ToNativeString(QName);
        e._IsEmpty = isEmpty;
        onStartElement(this, e);
      }
    }

    //callback
    void nsoftware.core.IXmlEventSink.OnStartPrefixMapping(nsoftware.core.Interop.StringValue prefix, nsoftware.core.Interop.StringValue URI) {
      // Raises OnStartPrefixMapping with the prefix and its URI.
      if (onStartPrefixMapping != null) {
        XmlpStartPrefixMappingEventArgs e = new XmlpStartPrefixMappingEventArgs();
        e._Prefix = nsoftware.core.Interop.StringValue.ToNativeString(prefix);
        e._URI = nsoftware.core.Interop.StringValue.ToNativeString(URI);
        onStartPrefixMapping(this, e);
      }
    }

    #endregion

    #region Indexers

    /// <summary>
    /// Read-only view of attribute local names by position. Like the other indexers below, it turns
    /// a CoreException from the parser into an IPWorksException, so callers catch a single
    /// exception type.
    /// </summary>
    public class AttrNameIndexer {
      private nsoftware.core.MarkupParser obj;
      internal AttrNameIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeLocalName(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }   
    public class AttrNamespaceIndexer {
      private nsoftware.core.MarkupParser obj;
      internal AttrNamespaceIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeNamespaceAt(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }   
    public class AttrPrefixIndexer {
      private nsoftware.core.MarkupParser obj;
      internal AttrPrefixIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributePrefix(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }   
    public class AttrValueIndexer {
      private nsoftware.core.MarkupParser obj;
      internal AttrValueIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeValueAt(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }   
    public class ElementsIndexer {
      private nsoftware.core.MarkupParser obj;
      internal ElementsIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            // Reads the list of open elements. ElementCount reads the count of the same list from
            // the parser.
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetOpenElementName(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }   
    public class NamespacesIndexer {
      private nsoftware.core.MarkupParser obj;
      internal NamespacesIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNamespaceUri(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }   
    public class PrefixesIndexer {
      private nsoftware.core.MarkupParser obj;
      internal PrefixesIndexer(nsoftware.core.MarkupParser obj) { this.obj = obj; }
      
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNamespacePrefix(index));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }

    private AttrNameIndexer _AttrName;
    public AttrNameIndexer AttrName {
      get {
        return _AttrName;
      }
      set {_AttrName = value;}
    }
    private AttrNamespaceIndexer _AttrNamespace;
    public AttrNamespaceIndexer AttrNamespace {
      get {
        return _AttrNamespace;
      }
      set {_AttrNamespace = value;}
    }
    private AttrPrefixIndexer _AttrPrefix;
    public AttrPrefixIndexer AttrPrefix {
      get {
        return _AttrPrefix;
      }
      set {_AttrPrefix = value;}
    }
    private AttrValueIndexer _AttrValue;
    public AttrValueIndexer AttrValue {
      get {
        return _AttrValue;
      }
      set {_AttrValue = value;}
    }
    private ElementsIndexer _Elements;
    public ElementsIndexer Elements {
      get {
        return _Elements;
      }
      set {_Elements = value;}
    }

    private NamespacesIndexer _Namespaces;
    public NamespacesIndexer Namespaces {
      get {
        return _Namespaces;
      }
      set {_Namespaces = value;}
    }
    private PrefixesIndexer _Prefixes;
    public PrefixesIndexer Prefixes {
      get {
        return _Prefixes;
      }
      set {_Prefixes = value;}
    }
    #endregion

    #region Public Methods

    /// <summary>
    ///   Returns the value of the specified attribute within the current tag.
    /// </summary>
    /// <param name="attrName">The attribute name to get.</param>
    public string Attr(string attrName) {
      // The name is converted to the parser's string type before the lookup. A parser failure
      // surfaces as IPWorksException.
      try {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeValue(nsoftware.core.Interop.StringValue.FromText(attrName)));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    ///   Flushes the parser.
    /// </summary>
    public void Flush() {
      try {
        // Calls the parser's Finish, so input held back waiting for more text is processed now.
        obj.Finish();
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    ///   This method feeds XML document text into the component's internal element scanner.
    /// </summary>
    /// <param name="text">The text string to parse.</param>
    public void Input(string text) {
      try {
        // Hands the text to the parser's Write, which may raise any of the events above before
        // this call returns.
        obj.Write(nsoftware.core.Interop.StringValue.FromText(text));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    ///   This method parses XML document text in a file.
    /// </summary>
    /// <param name="fileName">The name of the file to parse.</param>
    public void ParseFile(string fileName) {
      try {
        obj.ParseFile(nsoftware.core.Interop.StringValue.FromText(fileName));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    ///   Resets the component.
    /// </summary>
    public void Reset() {
      try {
        // Restarts the parser. Parser errors during the restart surface as IPWorksException.
        obj.Restart();
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    #endregion

    #region Public Properties

    /// <summary>
    /// 	Character set encoding mode of input stream.
    /// </summary>
    public int CharsetMode {
      get {
        return obj.GetCharsetMode();
      }
      set {
        obj.SetCharsetMode(value);
      }
    }

    /// <summary>
    /// 	Number of attributes present in the element under evaluation.
    /// </summary>
    [DefaultValue(0)]
    public int AttrCount {
      get {
        // Unlike the setters, the read-only count getters here have no CoreException translation.
        return obj.GetAttributeCount();
      }
    }

    /// <summary>
    /// 	Boolean controling the building of the DOM tree.
    /// </summary>
    [DefaultValue(true)]
    public bool BuildDOM {
      get {
        return obj.IsBuildingTree();
      }
      set {
        try {
          // The flag goes straight to the parser, which may reject it. A rejection surfaces as
          // IPWorksException.
          obj.SetBuildingTree(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	The number of elements in the input stream.
    /// </summary>
    [DefaultValue(0)]
    public int ElementCount {
      get {
        return obj.GetOpenElementCount();
      }
    }

    /// <summary>
    /// 	Characters that are considered to be valid in element names.
    /// </summary>
    [DefaultValue("")]
    public string ExtraNameChars {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetExtraNameChars());
      }
      set {
        try {
          obj.AddExtraNameChars(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	Characters that are considered to be valid whitespace.
    /// </summary>
    [DefaultValue("")]
    public string ExtraSpaceChars {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetExtraWhitespaceChars());
      }
      set {
        try {
          obj.AddExtraWhitespaceChars(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	Flags for the parsing functions of this component.
    /// </summary>
    [DefaultValue(0)]
    public int Flags {
      get {
        return obj.GetErrorFlags();
      }
      set {
        try {
          // The int is passed to the parser unchanged. Any check of its bits is done by the
          // parser.
          obj.SetErrorFlags(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	Controls whether to flush the buffer on EOL.
    /// </summary>
    [DefaultValue(true)]
    public bool FlushOnEOL {
      get {
        return obj.GetEmitNewlines();
      }
      set {
        try {
          // Forwards the value to the parser, which decides when buffered text is emitted.
          obj.SetEmitNewlines(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	Controls whether text content should be flushed using an empty OnCharacters event.
    /// </summary>
    [DefaultValue(false)]
    public bool FlushText {
      get {
        return false;
      }
      set {
        try {
          obj.FlushIfTrue(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	XML document text being provided for parsing.
    /// </summary>
    [DefaultValue("")]
    public string InputText {
      get {
        return "";
      }
      set {
        try {
          // Assigning feeds the value to the parser rather than storing it.
          obj.FeedText(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	The number of namespaces on the current element.
    /// </summary>
    [DefaultValue(0)]
    public int NamespaceCount {
      get {
        return obj.GetNamespaceCount();
      }
    }

    /// <summary>
    /// 	The current offset in the stream.
    /// </summary>
    [DefaultValue(0)]
    public int Offset {
      get {
        return obj.GetCharacterCount();
      }
    }

    /// <summary>
    /// 	Controls whether to clear the accumulated text when a new element is encountered.
    /// </summary>
    [DefaultValue(false)]
    public bool ResetText {
      get {
        return false;
      }
      set {
        try {
          obj.FlushAndReset(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	Causes the component to validate its input.
    /// </summary>
    [DefaultValue(true)]
    public bool Validate {
      get {
        return obj.IsXmlMode();
      }
      set {
        try {
          obj.SetXmlMode(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	The number of child nodes of the current element.
    /// </summary>
    [DefaultValue(0)]
    public int XChildren {
      get {
        return obj.GetCurrentChildCount();
      }
    }

    /// <summary>
    /// 	The name of the element under evaluation.
    /// </summary>
    [DefaultValue("")]
    public string XElement {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCurrentName());
      }
    }

    /// <summary>
    /// 	The namespace of the current element.
    /// </summary>
    [DefaultValue("")]
    public string XNamespace {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCurrentNamespace());
      }
    }

    /// <summary>
    /// 	The name of the parent element to the element under evaluation.
    /// </summary>
    [DefaultValue("")]
    public string XParent {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetParentName());
      }
    }

    /// <summary>
    /// 	The XPath of the current element.
    /// </summary>
    [DefaultValue("")]
    public string XPath {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCurrentFullPath());
      }
      set {
        try {
          // Assigning navigates the parser instead of storing the string. The getter then reports
          // the parser's full path for where it ended up, not the text that was assigned. A path
          // the parser rejects surfaces as IPWorksException.
          obj.NavigateTo(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// 	The prefix of the element under evaluation.
    /// </summary>
    [DefaultValue("")]
    public string XPrefix {
      get {
        string qname = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCurrentName());
        return qname.IndexOf(':') < 0 ? "" : qname.Substring(0, qname.IndexOf(':'));
      }
    }

    /// <summary>
    /// 	The text in the current element.
    /// </summary>
    [DefaultValue("")]
    public string XText {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCurrentContent());
      }
    }

    #endregion
  }

  /// <summary>The exception thrown by the Xmlp class.</summary>
  /// <remarks>See the Code property for an explanation of the error condition.</remarks>
  public partial class IPWorksException : Exception {
    private nsoftware.core.CoreException coreException;
    internal IPWorksException(nsoftware.core.CoreException ce) : base(ce.Message, ce) { this.coreException = ce; }
    /// <summary>A code paired with the error.</summary>
    public int Code {
      // Returns -1 when no CoreException is attached. The setter discards the value, so Code
      // cannot be overridden.
      get { return coreException == null ? -1 : coreException.GetCode(); }
      set { }
    }
    /// <summary>The message paired with the error.</summary>
    public override string Message {
      // Returns an empty string when no CoreException is attached. Otherwise the text comes from
      // that exception.
      get { return nsoftware.core.Interop.StringValue.ToNativeString(coreException == null ? new nsoftware.core.Interop.StringValue("") : coreException.GetDescription()); }
    }
  }

  /// <summary>
  /// Possible values for <c>Action</c> in Filemailer.
  /// </summary>
  public enum FilemailerActions {
    /// <summary>
    /// default(FilemailerActions) is filemailerIdle because its value is 0. The same holds for the
    /// other Actions enums, whose idle member is also 0.
    /// </summary>
    filemailerIdle = 0,
    filemailerSend = 1
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Filemailer.
  /// </summary>
  public enum FilemailerFirewallTypes {
    /// <summary>
    /// Every FirewallTypes enum in this file uses the same names with the same numbers, 0 to 3.
    /// </summary>
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Ftp.
  /// </summary>
  public enum FtpActions {
    ftpIdle = 0,
    ftpAbort = 1,
    ftpLogon = 2,
    ftpLogoff = 3,
    ftpDownload = 4,
    ftpUpload = 5,
    ftpDeleteFile = 6,
    ftpRenameFile = 7,
    ftpListDirectory = 8,
    ftpListDirectoryLong = 9,
    ftpMakeDirectory = 10,
    ftpRemoveDirectory = 11,
    ftpAppend = 12,
    ftpStoreUnique = 13
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Ftp.
  /// </summary>
  public enum FtpFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>TransferMode</c> in Ftp.
  /// </summary>
  public enum FtpTransferModes {
    /// <summary>
    /// tmDefault is 0, so an uninitialized FtpTransferModes field holds tmDefault.
    /// </summary>
    tmDefault = 0,
    tmASCII = 1,
    tmBinary = 2
  }
  /// <summary>
  /// Possible values for <c>Action</c> in HTMLMailer.
  /// </summary>
  public enum HtmlmailerActions {
    htmlmailerIdle = 0,
    htmlmailerSend = 1
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in HTMLMailer.
  /// </summary>
  public enum HtmlmailerFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Http.
  /// </summary>
  public enum HttpActions {
    httpIdle = 0,
    httpGet = 1,
    httpPost = 2,
    httpHead = 3,
    httpResetHeaders = 4,
    httpPut = 5
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Http.
  /// </summary>
  public enum HttpFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FollowRedirects</c> in Http.
  /// </summary>
  public enum HttpFollowRedirects {
    /// <summary>
    /// frNever is 0, so default(HttpFollowRedirects) does not follow redirects.
    /// </summary>
    frNever = 0,
    frAlways = 1,
    frSameScheme = 2
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Imap.
  /// </summary>
  public enum ImapActions {
    imapIdle = 0,
    imapNoop = 1,
    imapConnect = 2,
    imapDisconnect = 3,
    imapSelectMailbox = 4,
    imapExamineMailbox = 5,
    imapCreateMailbox = 6,
    imapDeleteMailbox = 7,
    imapRenameMailbox = 8,
    imapSearchMailbox = 9,
    imapAppendToMailbox = 10,
    imapCopyToMailbox = 11,
    imapCheckMailbox = 12,
    imapExpungeMailbox = 13,
    imapCloseMailbox = 14,
    imapListMailboxes = 15,
    imapListSubscribedMailboxes = 16,
    imapSubscribeMailbox = 17,
    imapUnsubscribeMailbox = 18,
    imapGetMessageInfo = 19,
    imapGetMessageHeaders = 20,
    imapGetMessageText = 21,
    imapGetMessagePart = 22,
    imapResetMessageFlags = 23,
    imapSetMessageFlags = 24,
    imapUnsetMessageFlags = 25
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Imap.
  /// </summary>
  public enum ImapFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Ipport.
  /// </summary>
  public enum IpportFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Ldap.
  /// </summary>
  public enum LdapActions {
    ldapIdle = 0,
    ldapBind = 1,
    ldapUnbind = 2,
    ldapSearch = 3,
    ldapModify = 4,
    ldapModifyRDN = 5,
    ldapAdd = 6,
    ldapDelete = 7,
    ldapCompare = 8,
    ldapAbandon = 9
  }
  /// <summary>
  /// Possible values for <c>ModOp</c> in Ldap.
  /// </summary>
  public enum LdapAttrModOps {
    /// <summary>
    /// amoAdd is 0 and is therefore the default of LdapAttrModOps.
    /// </summary>
    amoAdd = 0,
    amoDelete = 1,
    amoReplace = 2
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Ldap.
  /// </summary>
  public enum LdapFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>DerefAliases</c> in Ldap.
  /// </summary>
  public enum LdapSearchDerefAliases {
    /// <summary>
    /// sdaNever is 0 and is therefore the default of LdapSearchDerefAliases.
    /// </summary>
    sdaNever = 0,
    sdaInSearching = 1,
    sdaFindingBaseObject = 2,
    sdaAlways = 3
  }
  /// <summary>
  /// Possible values for <c>Scope</c> in Ldap.
  /// </summary>
  public enum LdapSearchScopes {
    /// <summary>
    /// ssBaseObject is 0 and is therefore the default of LdapSearchScopes.
    /// </summary>
    ssBaseObject = 0,
    ssSingleLevel = 1,
    ssWholeSubtree = 2
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Mime.
  /// </summary>
  public enum MimeActions {
    mimeIdle = 0,
    mimeDecodeFromFile = 1,
    mimeDecodeFromString = 2,
    mimeEncodeToFile = 3,
    mimeEncodeToString = 4,
    mimeResetData = 5
  }
  /// <summary>
  /// Possible values for <c>Encoding</c> in Mime.
  /// </summary>
  public enum MimePartEncodings {
    /// <summary>
    /// pe7Bit is 0 and is therefore the default of MimePartEncodings.
    /// </summary>
    pe7Bit = 0,
    peQuotedPrintable = 1,
    peBase64 = 2,
    pe8Bit = 3,
    peBinary = 4
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Netclock.
  /// </summary>
  public enum NetclockActions {
    netclockIdle = 0,
    netclockGetTime = 1,
    netclockGetAndSetTime = 2
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Netcode.
  /// </summary>
  public enum NetcodeActions {
    netcodeIdle = 0,
    netcodeDecodeToFile = 1,
    netcodeEncodeToFile = 2,
    netcodeDecodeToString = 3,
    netcodeEncodeToString = 4
  }
  /// <summary>
  /// Possible values for <c>Format</c> in Netcode.
  /// </summary>
  public enum NetcodeFormats {
    /// <summary>
    /// fmtUUEncode is 0 and is therefore the default of NetcodeFormats.
    /// </summary>
    fmtUUEncode = 0,
    fmtBASE64 = 1,
    fmtQP = 2,
    fmtURL = 3,
    fmtJIS = 4
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Nntp.
  /// </summary>
  public enum NntpActions {
    nntpIdle = 0,
    nntpConnect = 1,
    nntpDisconnect = 2,
    nntpListGroups = 3,
    nntpListNewGroups = 4,
    nntpGroupOverview = 5,
    nntpGetArticle = 6,
    nntpGetArticleHeaders = 7,
    nntpGetArticleBody = 8,
    nntpPostArticle = 9,
    nntpResetHeaders = 10,
    nntpGroupSearch = 11
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Nntp.
  /// </summary>
  public enum NntpFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Pop.
  /// </summary>
  public enum PopActions {
    popIdle = 0,
    popConnect = 1,
    popDisconnect = 2,
    popRetrieve = 3,
    popDelete = 4,
    popReset = 5
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Pop.
  /// </summary>
  public enum PopFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Rcp.
  /// </summary>
  public enum RcpActions {
    rcpIdle = 0,
    rcpGetFile = 1,
    rcpPutFile = 2
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Rcp.
  /// </summary>
  public enum RcpFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Protocol</c> in Rcp.
  /// </summary>
  public enum RcpProtocols {
    /// <summary>
    /// protRexec is 0 and is therefore the default of RcpProtocols.
    /// </summary>
    protRexec = 0,
    protRshell = 1
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Rexec.
  /// </summary>
  public enum RexecFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Rshell.
  /// </summary>
  public enum RshellFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Smtp.
  /// </summary>
  public enum SmtpFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Snpp.
  /// </summary>
  public enum SnppFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Soap.
  /// </summary>
  public enum SoapFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Telnet.
  /// </summary>
  public enum TelnetFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Webupload.
  /// </summary>
  public enum WebuploadFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>FirewallType</c> in Whois.
  /// </summary>
  public enum WhoisFirewallTypes {
    fwNone = 0,
    fwTunnel = 1,
    fwSOCKS4 = 2,
    fwSOCKS5 = 3
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Smtp.
  /// </summary>
  public enum SmtpActions {
    smtpIdle = 0,
    smtpConnect = 1,
    smtpDisconnect = 2,
    smtpSend = 3,
    smtpResetHeaders = 4,
    smtpExpand = 5,
    smtpVerify = 6,
    smtpSendToTerminalAndEmail = 7,
    smtpSendToTerminalOrEmail = 8,
    smtpSendToTerminalOnly = 9,
    smtpCommand = 10
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Snpp.
  /// </summary>
  public enum SnppActions {
    snppIdle = 0,
    snppConnect = 1,
    snppDisconnect = 2,
    snppSend = 3,
    snppReset = 4,
    snppCommand = 5
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Soap.
  /// </summary>
  public enum SoapActions {
    soapIdle = 0,
    soapSendRequest = 1,
    soapReset = 2,
    soapBuildPacket = 3,
    soapSendPacket = 4,
    soapEvalPacket = 5
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Tftp.
  /// </summary>
  public enum TftpActions {
    tftpIdle = 0,
    tftpGetFile = 1,
    tftpPutFile = 2
  }
  /// <summary>
  /// Possible values for <c>Action</c> in Webupload.
  /// </summary>
  public enum WebuploadActions {
    webuploadIdle = 0,
    webuploadUpload = 1,
    webuploadReset = 2
  }
  /// <summary>
  /// Possible values for <c>ValueFormat</c> in Soap.
  /// </summary>
  public enum SoapValueFormats {
    vfText = 0
  }
}

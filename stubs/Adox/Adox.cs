// Stand-in for the ADOX (Microsoft ADO Ext. for DDL and Security) and ADODB COM interop
// assemblies, which cannot be had here. Each class wraps the COM object of the same ProgID
// (ADOX.Catalog, ADOX.Table, ADOX.Column, ADOX.Index, ADOX.Key, ADODB.Connection) by late binding,
// so on Windows with the Jet/ADO components registered the calls reach ADO itself. Where no such
// COM class is registered (Linux, Mono), creating one throws PlatformNotSupportedException.
using System;
using System.Collections;
using System.Collections.Generic;

namespace ADODB
{
    internal static class Com
    {
        internal static object Create(string progId)
        {
            Type t = null;
            // An unregistered ProgID gives PlatformNotSupportedException in this stub, unlike the
            // ADOX and ADODB interop classes, whose constructors throw a COMException for a class
            // that is not registered.
            try { t = Type.GetTypeFromProgID(progId, false); } catch (Exception) { }
            if (t == null) throw new PlatformNotSupportedException("The COM class " + progId + " is not registered on this computer.");
            return Activator.CreateInstance(t);
        }
    }

    public class Connection
    {
        internal readonly dynamic ComObject;
        public Connection() { ComObject = Com.Create("ADODB.Connection"); }
        internal Connection(object comObject) { ComObject = comObject; }
        public string ConnectionString { get { return ComObject.ConnectionString; } set { ComObject.ConnectionString = value; } }
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1) { ComObject.Open(ConnectionString, UserID, Password, Options); }
        public object Execute(string CommandText) { return ComObject.Execute(CommandText); }
        public void Close() { ComObject.Close(); }
        public ObjectStateEnum State { get { return (ObjectStateEnum)(int)ComObject.State; } }
    }

    /// <summary>
    /// Only the closed state is named here, while ADO's ObjectStateEnum also has open, connecting,
    /// executing and fetching.
    /// </summary>
    public enum ObjectStateEnum { adStateClosed = 0 }
}

namespace ADOX
{
    public enum DataTypeEnum
    {
        adEmpty = 0, adTinyInt = 16, adSmallInt = 2, adInteger = 3, adBigInt = 20, adUnsignedTinyInt = 17,
        adUnsignedSmallInt = 18, adUnsignedInt = 19, adUnsignedBigInt = 21, adSingle = 4, adDouble = 5,
        adCurrency = 6, adDecimal = 14, adNumeric = 131, adBoolean = 11, adError = 10, adUserDefined = 132,
        adVariant = 12, adIDispatch = 9, adIUnknown = 13, adGUID = 72, adDate = 7, adDBDate = 133,
        adDBTime = 134, adDBTimeStamp = 135, adBSTR = 8, adChar = 129, adVarChar = 200, adLongVarChar = 201,
        adWChar = 130, adVarWChar = 202, adLongVarWChar = 203, adBinary = 128, adVarBinary = 204,
        adLongVarBinary = 205, adChapter = 136, adFileTime = 64, adPropVariant = 138, adVarNumeric = 139
    }
    public enum RuleEnum { adRINone = 0, adRICascade = 1, adRISetNull = 2, adRISetDefault = 3 }
    public enum KeyTypeEnum { adKeyPrimary = 1, adKeyForeign = 2, adKeyUnique = 3 }

    /// <summary>A COM object of ADOX under its stand-in class.</summary>
    public abstract class ComWrapper
    {
        internal dynamic ComObject;
        internal ComWrapper(string progId) { ComObject = ADODB.Com.Create(progId); }
        internal ComWrapper(object comObject) { ComObject = comObject; }
    }

    public class Property : ComWrapper
    {
        internal Property(object o) : base(o) { }
        public object Value { get { return ComObject.Value; } set { ComObject.Value = value; } }
    }

    public class Properties : ComWrapper
    {
        internal Properties(object o) : base(o) { }
        public Property this[object Item] { get { return new Property(ComObject.Item(Item)); } }
    }

    public class Catalog : ComWrapper
    {
        public Catalog() : base("ADOX.Catalog") { }
        /// <summary>Creates a new database from the connection string; returns its connection.</summary>
        public object Create(string ConnectString) { return new ADODB.Connection(ComObject.Create(ConnectString)); }
        /// <summary>The open connection (ADODB.Connection), or Nothing.</summary>
        public object ActiveConnection
        {
            // Each read wraps the COM connection in a new ADODB.Connection, where the interop
            // hands back the COM object itself; the setter unwraps such a wrapper before passing
            // it to COM.
            get { object c = ComObject.ActiveConnection; return c == null ? null : new ADODB.Connection(c); }
            set { ComObject.ActiveConnection = value is ADODB.Connection cn ? (object)cn.ComObject : value; }
        }
        public Tables Tables { get { return new Tables(ComObject.Tables); } }
    }

    public class Tables : ComWrapper, IEnumerable
    {
        internal Tables(object o) : base(o) { }
        public Table this[object Item] { get { return new Table(ComObject.Item(Item)); } }
        public int Count { get { return ComObject.Count; } }
        public void Refresh() { ComObject.Refresh(); }
        public void Append(object Item) { ComObject.Append(Item is Table t ? (object)t.ComObject : Item); }
        /// <summary>
        /// Enumeration here reads Item by position from 0 to Count - 1, calling Count again on each
        /// step, instead of using the COM enumerator that the interop Tables uses.
        /// </summary>
        public IEnumerator GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
    }

    public class Table : ComWrapper
    {
        public Table() : base("ADOX.Table") { }
        internal Table(object o) : base(o) { }
        public string Name { get { return ComObject.Name; } set { ComObject.Name = value; } }
        public string Type { get { return ComObject.Type; } }
        public Catalog ParentCatalog { set { ComObject.ParentCatalog = value.ComObject; } }
        public Columns Columns { get { return new Columns(ComObject.Columns); } }
        public Indexes Indexes { get { return new Indexes(ComObject.Indexes); } }
        public Keys Keys { get { return new Keys(ComObject.Keys); } }
    }

    public class Column : ComWrapper
    {
        public Column() : base("ADOX.Column") { }
        internal Column(object o) : base(o) { }
        public string Name { get { return ComObject.Name; } set { ComObject.Name = value; } }
        public DataTypeEnum Type { get { return (DataTypeEnum)(int)ComObject.Type; } set { ComObject.Type = (int)value; } }
        public int DefinedSize { get { return ComObject.DefinedSize; } set { ComObject.DefinedSize = value; } }
        public int Attributes { get { return ComObject.Attributes; } set { ComObject.Attributes = value; } }
        public byte NumericScale { get { return ComObject.NumericScale; } set { ComObject.NumericScale = value; } }
        public int Precision { get { return ComObject.Precision; } set { ComObject.Precision = value; } }
        public string RelatedColumn { get { return ComObject.RelatedColumn; } set { ComObject.RelatedColumn = value; } }
        public Properties Properties { get { return new Properties(ComObject.Properties); } }
    }

    public class Columns : ComWrapper
    {
        internal Columns(object o) : base(o) { }
        public Column this[object Item] { get { return new Column(ComObject.Item(Item)); } }
        public int Count { get { return ComObject.Count; } }
        public void Append(object Item, DataTypeEnum Type = DataTypeEnum.adVarWChar, int DefinedSize = 0)
        { ComObject.Append(Item is Column c ? (object)c.ComObject : Item, (int)Type, DefinedSize); }
    }

    public class Index : ComWrapper
    {
        public Index() : base("ADOX.Index") { }
        public string Name { get { return ComObject.Name; } set { ComObject.Name = value; } }
        public bool PrimaryKey { get { return ComObject.PrimaryKey; } set { ComObject.PrimaryKey = value; } }
        public int IndexNulls { get { return ComObject.IndexNulls; } set { ComObject.IndexNulls = value; } }
        public bool Unique { get { return ComObject.Unique; } set { ComObject.Unique = value; } }
        public bool Clustered { get { return ComObject.Clustered; } set { ComObject.Clustered = value; } }
        public Columns Columns { get { return new Columns(ComObject.Columns); } }
    }

    public class Indexes : ComWrapper
    {
        internal Indexes(object o) : base(o) { }
        /// <summary>
        /// Only Append exists here; the interop Indexes also has Item, Count, Delete and Refresh.
        /// </summary>
        public void Append(object Item) { ComObject.Append(Item is Index x ? (object)x.ComObject : Item); }
    }

    public class Key : ComWrapper
    {
        public Key() : base("ADOX.Key") { }
        public string Name { get { return ComObject.Name; } set { ComObject.Name = value; } }
        public KeyTypeEnum Type { get { return (KeyTypeEnum)(int)ComObject.Type; } set { ComObject.Type = (int)value; } }
        public string RelatedTable { get { return ComObject.RelatedTable; } set { ComObject.RelatedTable = value; } }
        public RuleEnum UpdateRule { get { return (RuleEnum)(int)ComObject.UpdateRule; } set { ComObject.UpdateRule = (int)value; } }
        public RuleEnum DeleteRule { get { return (RuleEnum)(int)ComObject.DeleteRule; } set { ComObject.DeleteRule = (int)value; } }
        public Columns Columns { get { return new Columns(ComObject.Columns); } }
    }

    public class Keys : ComWrapper
    {
        internal Keys(object o) : base(o) { }
        /// <summary>
        /// Only the key and its type are passed here; the interop Append also takes the column,
        /// related table and related column.
        /// </summary>
        public void Append(object Item, KeyTypeEnum Type = KeyTypeEnum.adKeyPrimary)
        { ComObject.Append(Item is Key k ? (object)k.ComObject : Item, (int)Type); }
    }
}

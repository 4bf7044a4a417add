// Stand-in for the host program's data cube: identities, classifications, cell values, the model
// (tables, columns, rows, cells, groups) and its reference geometry. Plain, in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.Helpers;
using Datacubist.simplebim.Developer.Core.DataCube.Identification;
using Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry;
using Datacubist.simplebim.Developer.Core.Units;

namespace Datacubist.simplebim.Developer.Core.DataCube
{
    public class Cube
    {
        public static string GetTempFolder(bool create)
        {
            var folder = Path.Combine(Path.GetTempPath(), "simplebim");
            if (create) Directory.CreateDirectory(folder);
            return folder;
        }

        public IdentityCollection Identities { get; } = new IdentityCollection();
        public ClassificationCollection Classifications { get; } = new ClassificationCollection();
        public object IdentitySource { get; } = "Cube";
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.Identification
{
    public class IdentityBase
    {
        public IdentityBase(string key, string name) { Key = key; Name = name; }
        public string Key { get; }
        public string Name { get; }
        public override string ToString() => Key;
    }

    public class ClassificationBase
    {
        public ClassificationBase(string key, string name, string description, ClassificationBase parent)
        { Key = key; Name = name; Description = description; Parent = parent; }
        public string Key { get; }
        public string Name { get; }
        public string Description { get; }
        public ClassificationBase Parent { get; }
        public override string ToString() => Key;
    }

    /// <summary>The cube's identity registry: asking for a key gives its identity, made on first use.</summary>
    public class IdentityCollection : IEnumerable<IdentityBase>
    {
        readonly Dictionary<string, IdentityBase> items = new Dictionary<string, IdentityBase>();
        public IdentityBase this[string key] => Add(key, key);
        public IdentityBase Add(string key, string name)
        {
            if (!items.TryGetValue(key, out var identity)) items[key] = identity = new IdentityBase(key, name);
            return identity;
        }
        public IEnumerator<IdentityBase> GetEnumerator() => items.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ClassificationCollection : IEnumerable<ClassificationBase>
    {
        readonly Dictionary<string, ClassificationBase> items = new Dictionary<string, ClassificationBase>();
        public ClassificationBase this[string key] => items.TryGetValue(key, out var c) ? c : null;
        public bool TryGetValue(string key, out ClassificationBase value) => items.TryGetValue(key, out value);
        public ClassificationBase Add(string key, string name, string description, bool builtIn) => Add(key, name, description, null, null);
        public ClassificationBase Add(string key, string name, string description, object source, ClassificationBase parent)
        {
            if (!items.TryGetValue(key, out var c)) items[key] = c = new ClassificationBase(key, name, description, parent);
            return c;
        }
        public IEnumerator<ClassificationBase> GetEnumerator() => items.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class IdentityList : List<IdentityBase> { public bool Contains(string key) => this.Any(i => i.Key == key); }
    public class ClassificationList : List<ClassificationBase>
    {
        public bool Contains(string key) => this.Any(c => c.Key == key);
        public new void Add(ClassificationBase classification) { if (!Contains(classification)) base.Add(classification); }
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
{
    public enum LogicalValueType { Unknown, True, False }

    public class StringValue : CellValueBase
    {
        public StringValue(string value) { Value = value; }
        public string Value { get; }
        protected override object Raw => Value;
    }

    public class DoubleValue : CellValueBase
    {
        public DoubleValue(double value) { Value = value; }
        public double Value { get; }
        protected override object Raw => Value;
    }

    public class MeasureValue : DoubleValue { public MeasureValue(double value) : base(value) { } }

    public class BooleanValue : CellValueBase
    {
        public BooleanValue(bool value) { Value = value; }
        public bool Value { get; }
        protected override object Raw => Value;
    }

    public class IntegerValue : CellValueBase
    {
        public IntegerValue(int value) { Value = value; }
        public int Value { get; }
        protected override object Raw => Value;
    }

    public class LogicalValue : CellValueBase
    {
        public LogicalValue(LogicalValueType value) { Value = value; }
        public LogicalValueType Value { get; }
        protected override object Raw => Value;
    }

    /// <summary>A reference to a row, by its reference string.</summary>
    public class ReferenceValue : CellValueBase
    {
        public ReferenceValue(string reference) { Reference = reference; }
        public string Reference { get; }
        protected override object Raw => Reference;
        public bool TryGetRow(Model model, out Row row) => (row = model.FindRow(Reference)) != null;

        /// <summary>The references a cell value holds: none, one, or a list.</summary>
        public static IEnumerable<ReferenceValue> In(CellValueBase value) =>
            value is ReferenceValue r ? new[] { r } : value as IEnumerable<ReferenceValue> ?? Enumerable.Empty<ReferenceValue>();
    }

    public class ReferenceValueList : CellValueBase, IEnumerable<ReferenceValue>
    {
        readonly List<ReferenceValue> items;
        public ReferenceValueList(IEnumerable<ReferenceValue> references) { items = references.ToList(); }
        public int Count => items.Count;
        protected override object Raw => string.Join(", ", items.Select(r => r.Reference));
        public IEnumerable<Row> Rows(Model model) => items.Select(r => model.FindRow(r.Reference)).Where(r => r != null).ToList();
        public IEnumerator<ReferenceValue> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
{
    public enum ColumnType { Key, Text, Numeric, Double, Integer, Boolean, Measure, Reference }
    public enum AggregationType { None, Unique, Sum }

    public class MeasureValueColumnBase : ColumnBase
    {
        public MeasureValueColumnBase(Table table, IdentityBase identity, UnitType unitType, UnitBase unit) : base(table, identity, ColumnType.Measure)
        { UnitType = unitType; Unit = unit; }
        public UnitType UnitType { get; }
        public UnitBase Unit { get; }
    }

    public class MeasureValueColumn : MeasureValueColumnBase
    {
        public MeasureValueColumn(Table table, IdentityBase identity, UnitType unitType, UnitBase unit) : base(table, identity, unitType, unit) { }
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel
{
    public abstract class CellValueBase
    {
        protected abstract object Raw { get; }
        public override bool Equals(object obj) => obj is CellValueBase other && other.GetType() == GetType() && Equals(other.Raw, Raw);
        public override int GetHashCode() => Raw?.GetHashCode() ?? 0;
        public override string ToString() => Convert.ToString(Raw);
    }

    public class Model
    {
        public Model(string name, LengthUnit lengthUnit)
        {
            Name = name; LengthUnit = lengthUnit;
            Tables = new TableCollection(this);
            Groups = new RowGroupCollection(this);
            Helper = new ModelHelper(this);
        }

        internal readonly Dictionary<string, Row> rowsByReference = new Dictionary<string, Row>();
        int suspended;

        public string Name { get; }
        public LengthUnit LengthUnit { get; }
        public Cube Cube { get; } = new Cube();
        public TableCollection Tables { get; }
        public RowGroupCollection Groups { get; }
        public RowGroupCategoryCollection GroupCategories { get; } = new RowGroupCategoryCollection();
        public ModelHelper Helper { get; }
        public ModelReferenceGeometry ReferenceGeometry { get; } = new ModelReferenceGeometry();

        public bool IsSuspendedEvents => suspended > 0;
        public void SuspendEvents(bool b) => suspended++;
        public void ResumeEvents() => suspended = Math.Max(0, suspended - 1);

        public Row FindRow(string reference) =>
            reference != null && rowsByReference.TryGetValue(reference, out var row) ? row : null;
    }

    public class ModelHelper
    {
        readonly Model model;
        public ModelHelper(Model model) { this.model = model; }
        public bool TryGetTableRow(ReferenceValue reference, out Row row) => (row = model.FindRow(reference?.Reference)) != null;
    }

    public class TableCollection : IEnumerable<Table>
    {
        readonly Model model;
        readonly List<Table> items = new List<Table>();
        public TableCollection(Model model) { this.model = model; }
        public Table this[string key] => items.FirstOrDefault(t => t.Key == key);
        public bool Contains(string key) => this[key] != null;
        public Table Add(string name) => Add(name, name);
        public Table Add(string key, string name)
        {
            var table = new Table(model, key, name);
            items.Add(table);
            return table;
        }
        public IEnumerator<Table> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class SourceIdentity
    {
        public SourceIdentity(string sourceKey) { SourceKey = sourceKey; }
        public string SourceKey { get; }
    }

    public class Table
    {
        public Table(Model model, string key, string name)
        {
            Model = model; Key = key; Name = name;
            Rows = new TableRowCollection(this);
            Columns = new ColumnCollection(this);
        }

        public Model Model { get; }
        public string Key { get; }
        public string Name { get; }
        public TableRowCollection Rows { get; }
        public ColumnCollection Columns { get; }
        public IdentityList Identities { get; } = new IdentityList();
        public ClassificationList Classifications { get; } = new ClassificationList();
        public SourceIdentity SourceIdentity { get; set; } = new SourceIdentity(null);
        public Appearance3D Appearance3DOverride { get; set; }
        public bool HasAppearance3DOverride => Appearance3DOverride != null;
        public bool TryGetColumn(string key, out ColumnBase column) => (column = Columns[key]) != null;
        public override string ToString() => Name;
    }

    public class TableRowCollection : IEnumerable<Row>
    {
        readonly Table table;
        readonly List<Row> items = new List<Row>();
        int counter;
        public TableRowCollection(Table table) { this.table = table; }
        public int Count => items.Count;
        public Row Add() => Add(new Row(table, table.Key + "#" + ++counter));

        public Row Add(Row row)
        {
            items.Add(row);
            table.Model.rowsByReference[row.Reference] = row;
            return row;
        }

        public void Clear()
        {
            foreach (var row in items) table.Model.rowsByReference.Remove(row.Reference);
            items.Clear();
        }

        public IEnumerator<Row> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ColumnCollection : IEnumerable<ColumnBase>
    {
        readonly Table table;
        readonly List<ColumnBase> items = new List<ColumnBase>();
        public ColumnCollection(Table table) { this.table = table; }
        public ColumnBase this[string key] => items.FirstOrDefault(c => c.Key == key);

        public ColumnBase Add(IdentityBase identity, ColumnType type) =>
            Add(type == ColumnType.Measure
                ? new MeasureValueColumn(table, identity, UnitType.Length, table.Model.LengthUnit)
                : new ColumnBase(table, identity, type));

        public ColumnBase Add(ColumnBase column)
        {
            items.Add(column);
            return column;
        }

        public IEnumerator<ColumnBase> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A column; its key is the key of its first identity.</summary>
    public class ColumnBase
    {
        public ColumnBase(Table table, IdentityBase identity, ColumnType type)
        {
            Table = table; ColumnType = type; Key = identity.Key; Name = identity.Name;
            Identities.Add(identity);
        }

        public Table Table { get; }
        public Model Model => Table.Model;
        public string Key { get; }
        public string Name { get; set; }
        public ColumnType ColumnType { get; }
        public AggregationType AggregationType { get; set; }
        public IdentityList Identities { get; } = new IdentityList();
        public ClassificationList Classifications { get; } = new ClassificationList();
        public bool IsExcluded { get; set; }
        public override string ToString() => Key;
    }

    public class Row
    {
        public Row(Table table, string reference)
        {
            Table = table; Reference = reference; Name = reference;
            Cells = new CellCollection(this);
            Helper = new RowHelper(this);
        }

        public Table Table { get; }
        public Model Model => Table.Model;
        public string Reference { get; }
        public string Name { get; set; }
        public CellCollection Cells { get; }
        public RowHelper Helper { get; }
        public bool IsExcluded { get; set; }
        public Appearance3D Appearance3DOverride { get; set; }
        public bool HasAppearance3DOverride => Appearance3DOverride != null;
        public virtual bool HasReferenceGeometry => false;
        public RowGeometry ReferenceGeometry { get; protected set; }

        /// <summary>The rows whose reference cells point at this row; Nothing when none do.</summary>
        public ReferenceValueList ReferencedBy
        {
            get
            {
                var refs = Model.Tables.SelectMany(t => t.Rows)
                    .Where(r => r.Cells.Values.Any(v => ReferenceValue.In(v).Any(x => x.Reference == Reference)))
                    .Select(r => new ReferenceValue(r.Reference)).ToList();
                return refs.Count > 0 ? new ReferenceValueList(refs) : null;
            }
        }

        public override string ToString() => Reference;
    }

    /// <summary>A row with geometry: its actors in the model's reference geometry.</summary>
    public class RowReferenceGeometry : Row
    {
        public RowReferenceGeometry(Table table, string reference, IEnumerable<ActorKey> actorKeys) : base(table, reference)
        {
            ReferenceGeometry = new RowGeometry(actorKeys);
        }
        public override bool HasReferenceGeometry => true;
    }

    public class RowGeometry
    {
        public RowGeometry(IEnumerable<ActorKey> actorKeys) { ActorKeys = actorKeys.ToList(); }
        public List<ActorKey> ActorKeys { get; }
    }

    public class Cell
    {
        public Cell(ColumnBase column, CellValueBase value) { Column = column; Value = value; }
        public ColumnBase Column { get; }
        public CellValueBase Value { get; }
        public bool HasNonEmptyValue => Value != null && !(Value is StringValue s && string.IsNullOrEmpty(s.Value));
    }

    public class CellCollection
    {
        readonly Row row;
        readonly Dictionary<string, CellValueBase> values = new Dictionary<string, CellValueBase>();
        public CellCollection(Row row) { this.row = row; }
        internal IEnumerable<CellValueBase> Values => values.Values;

        public Cell this[string key] => new Cell(row.Table.Columns[key], values.TryGetValue(key, out var v) ? v : null);
        public Cell this[ColumnBase column] => this[column.Key];

        /// <summary>Sets the cell, converting plain values by the column's type.</summary>
        public void Add(string key, object value) => values[key] = ToCellValue(row.Table.Columns[key], value);

        internal static CellValueBase ToCellValue(ColumnBase column, object value)
        {
            var type = column?.ColumnType ?? ColumnType.Text;
            switch (value)
            {
                case null: return null;
                case CellValueBase cell: return cell;
                case bool b: return new BooleanValue(b);
                case string s when type == ColumnType.Reference: return new ReferenceValue(s);
                case string s: return new StringValue(s);
                case IEnumerable list when type == ColumnType.Reference:
                    return new ReferenceValueList(list.Cast<object>().Select(o => new ReferenceValue(Convert.ToString(o))));
            }
            double d = Convert.ToDouble(value);
            switch (type)
            {
                case ColumnType.Measure: return new MeasureValue(d);
                case ColumnType.Integer: return new IntegerValue((int)d);
                case ColumnType.Boolean: return new BooleanValue(d != 0);
                case ColumnType.Text: return new StringValue(Convert.ToString(value));
                default: return new DoubleValue(d);
            }
        }
    }

    public enum RowGroupType { Manual }

    public class RowGroupBase
    {
        public RowGroupBase(Model model, string name, ClassificationBase classification)
        {
            Model = model; Name = name; Classification = classification;
        }

        public Model Model { get; }
        public string Key { get; } = Guid.NewGuid().ToString();
        public string Name { get; }
        public ClassificationBase Classification { get; }
        public RowGroupPropertyCollection GroupProperties { get; } = new RowGroupPropertyCollection();
        public Query.RowCollection Rows { get; protected set; } = new Query.RowCollection();
        public override string ToString() => Name;
    }

    public class ManualRowGroup : RowGroupBase
    {
        public ManualRowGroup(Model model, string name, ClassificationBase classification) : base(model, name, classification) { }
        public void SetRows(Query.RowCollection rows) { Rows = rows; }
    }

    public class RowGroupCollection : IEnumerable<RowGroupBase>
    {
        readonly Model model;
        readonly List<RowGroupBase> items = new List<RowGroupBase>();
        public RowGroupCollection(Model model) { this.model = model; }

        public IEnumerable<RowGroupBase> GetGroupsByClassification(ClassificationBase classification, bool b) =>
            items.Where(g => g.Classification == classification).ToList();

        public RowGroupBase Add(string name, RowGroupType type, ClassificationBase classification)
        {
            var group = new ManualRowGroup(model, name, classification);
            items.Add(group);
            return group;
        }

        public void Remove(string key) => items.RemoveAll(g => g.Key == key);
        public bool Contains(RowGroupBase group) => items.Contains(group);
        public IEnumerator<RowGroupBase> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RowGroupProperty
    {
        public RowGroupProperty(IdentityBase identity) { Identity = identity; }
        public IdentityBase Identity { get; }
        public CellValueBase ResolvedValue { get; set; }
    }

    public class RowGroupPropertyCollection : IEnumerable<RowGroupProperty>
    {
        readonly Dictionary<string, RowGroupProperty> items = new Dictionary<string, RowGroupProperty>();
        public bool Contains(string key) => items.ContainsKey(key);

        public RowGroupProperty this[IdentityBase identity]
        {
            get
            {
                if (!items.TryGetValue(identity.Key, out var p)) items[identity.Key] = p = new RowGroupProperty(identity);
                return p;
            }
        }

        public bool TrySetValue(IdentityBase identity, CellValueBase value)
        {
            if (identity == null) return false;
            this[identity].ResolvedValue = value;
            return true;
        }

        public IEnumerator<RowGroupProperty> GetEnumerator() => items.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RowGroupCategory
    {
        public RowGroupCategory(ClassificationBase classification) { Classification = classification; }
        public ClassificationBase Classification { get; }
        public RowGroupCategoryProperties Properties { get; } = new RowGroupCategoryProperties();
    }

    public class RowGroupCategoryProperties : List<Tuple<IdentityBase, ColumnType, AggregationType>>
    {
        public void Add(IdentityBase identity, ColumnType type, AggregationType aggregation) =>
            Add(Tuple.Create(identity, type, aggregation));
    }

    public class RowGroupCategoryCollection : List<RowGroupCategory>
    {
        public bool TryGetCategory(ClassificationBase classification, out RowGroupCategory category) =>
            (category = Find(c => c.Classification == classification)) != null;

        public RowGroupCategory Add(ClassificationBase classification)
        {
            var category = new RowGroupCategory(classification);
            Add(category);
            return category;
        }
    }

    public class ActorKeyCollection : HashSet<ActorKey>
    {
        public void Merge(RowReferenceGeometry row) { if (row != null) UnionWith(row.ReferenceGeometry.ActorKeys); }
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel.Helpers
{
    /// <summary>Typed reads of a row's cells, by column key or column.</summary>
    public class RowHelper
    {
        readonly Row row;
        public RowHelper(Row row) { this.row = row; }

        CellValueBase Get(string key) => row.Cells[key].Value;

        public bool TryGetString(string key, out string value)
        {
            var v = Get(key);
            value = v is StringValue s ? s.Value : v is ReferenceValue r ? r.Reference : v?.ToString();
            return !string.IsNullOrEmpty(value);
        }

        public bool TryGetString(ColumnBase column, out string value) => TryGetString(column.Key, out value);
        public bool TryGetMeasureValue(string key, out MeasureValue value) => (value = Get(key) as MeasureValue) != null;
        public bool TryGetMeasureValue(ColumnBase column, out MeasureValue value) => TryGetMeasureValue(column.Key, out value);
        public bool TryGetBooleanValue(ColumnBase column, out BooleanValue value) => (value = Get(column.Key) as BooleanValue) != null;
        public bool TryGetDoubleValue(ColumnBase column, out DoubleValue value) => (value = Get(column.Key) as DoubleValue) != null;
        public bool TryGetReferenceValue(string key, out ReferenceValue value) => (value = Get(key) as ReferenceValue) != null;

        public bool TryGetReferenceValueList(IdentityBase identity, out ReferenceValueList value)
        {
            var column = row.Table.Columns.FirstOrDefault(c => c.Identities.Contains(identity.Key));
            return (value = column == null ? null : Get(column.Key) as ReferenceValueList) != null;
        }

        public bool TryGetReferencedRows(IdentityBase identity, out Query.RowCollection rows)
        {
            var column = row.Table.Columns.FirstOrDefault(c => c.Identities.Contains(identity.Key));
            rows = new Query.RowCollection();
            foreach (var reference in ReferenceValue.In(column == null ? null : Get(column.Key)))
                if (reference.TryGetRow(row.Model, out var found)) rows.Add(found);
            return rows.Count > 0;
        }

        public string GetString(string key) => TryGetString(key, out var s) ? s : null;
        public StringValue GetStringValue(ColumnBase column) => Get(column.Key) as StringValue;
        public MeasureValue GetMeasureValue(string key) => Get(key) as MeasureValue;
        public BooleanValue GetBooleanValue(string key) => Get(key) as BooleanValue;
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.Query
{
    public class RowCollection : IEnumerable<Row>
    {
        readonly List<Row> items = new List<Row>();
        readonly HashSet<Row> set = new HashSet<Row>();
        public int Count => items.Count;
        public void Add(Row row) { if (set.Add(row)) items.Add(row); }
        public void Merge(RowCollection other) { foreach (var row in other) Add(row); }
        public bool Contains(Row row) => set.Contains(row);
        public IEnumerator<Row> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
{
    public enum TransparencyType { None, Half, Transparent50 }

    public class Transparency
    {
        public Transparency(TransparencyType type) { Type = type; }
        public TransparencyType Type { get; }
        public static bool operator ==(Transparency a, Transparency b) => ReferenceEquals(a, b) || (a is object && b is object && a.Type == b.Type);
        public static bool operator !=(Transparency a, Transparency b) => !(a == b);
        public override string ToString() => Type.ToString();
    }

    public class Appearance3D
    {
        public Appearance3D(Color color, Transparency transparency) { Color = color; Transparency = transparency; }
        public Color Color { get; }
        public Transparency Transparency { get; }
        public override bool Equals(object obj) => obj is Appearance3D a && a.Color == Color && a.Transparency == Transparency;
        public override int GetHashCode() => Color.GetHashCode() ^ (Transparency?.Type.GetHashCode() ?? 0);
    }

    public struct ActorKey
    {
        public ActorKey(string id) { Id = id; }
        public string Id { get; }
        public override string ToString() => Id;
    }

    public struct Vertex3DWithNormal
    {
        public Vertex3DWithNormal(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
    }

    public class Triangle
    {
        public Triangle(Vertex3DWithNormal v1, Vertex3DWithNormal v2, Vertex3DWithNormal v3) { Vertex1 = v1; Vertex2 = v2; Vertex3 = v3; }
        public Vertex3DWithNormal Vertex1 { get; }
        public Vertex3DWithNormal Vertex2 { get; }
        public Vertex3DWithNormal Vertex3 { get; }

        public double Area
        {
            get
            {
                double ax = Vertex2.X - Vertex1.X, ay = Vertex2.Y - Vertex1.Y, az = Vertex2.Z - Vertex1.Z;
                double bx = Vertex3.X - Vertex1.X, by = Vertex3.Y - Vertex1.Y, bz = Vertex3.Z - Vertex1.Z;
                double cx = ay * bz - az * by, cy = az * bx - ax * bz, cz = ax * by - ay * bx;
                return Math.Sqrt(cx * cx + cy * cy + cz * cz) / 2;
            }
        }
    }

    public class Surface
    {
        public Surface(string name, IEnumerable<Triangle> triangles) { Name = name; Triangles = triangles.ToList(); }
        public string Name { get; }
        public List<Triangle> Triangles { get; }
    }

    public class Actor3D
    {
        public Actor3D(ActorKey key, IEnumerable<Surface> surfaces) { Key = key; Surfaces = surfaces.ToList(); Helper = new ActorHelper(this); }
        public ActorKey Key { get; }
        public List<Surface> Surfaces { get; }
        public ActorHelper Helper { get; }
    }

    public class ActorHelper
    {
        readonly Actor3D actor;
        public ActorHelper(Actor3D actor) { this.actor = actor; }

        /// <summary>The surface with the largest area, among those with the name given (any name when empty).</summary>
        public Surface GetLargestSurface(string name) =>
            actor.Surfaces.Where(s => string.IsNullOrEmpty(name) || s.Name == name)
                 .OrderByDescending(s => s.Triangles.Sum(t => t.Area)).FirstOrDefault();
    }

    public class ModelReferenceGeometry { public ActorCollection Actors { get; } = new ActorCollection(); }

    public class ActorCollection : Dictionary<ActorKey, Actor3D>
    {
        public bool TryGetActor(ActorKey key, out Actor3D actor) => TryGetValue(key, out actor);
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.Collections
{
    public class ChainedList<T> : List<T> { }
}

// Stand-in for the host program's model view layer: table, column and row views over a model,
// row-view groups, include/exclude, commands, the pick-solver contracts and the DC/IFC4 libraries.
// Every table, row and column is in scope; what is filtered in goes through the view's own overrides.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns;
using Datacubist.simplebim.Developer.Core.DataCube.DataModelView;
using Datacubist.simplebim.Developer.Core.DataCube.Identification;
using Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry;

namespace Datacubist.simplebim.Developer.Core.DataCube.DataModelView
{
    public class ModelViewReloadEventArgs : EventArgs { }

    public class ModelView
    {
        protected Model _model;
        readonly Dictionary<Table, TableView> tableViews = new Dictionary<Table, TableView>();

        public ModelView()
        {
            InScopeTables = new ModelViewInscopeTableCollection(this);
            FilteredInTables = new TableViewCollection(this);
            InScopeGroups = new RowViewGroupCollection(this);
            FilteredInGroups = new RowViewGroupCollection(this);
        }

        public event Action<ModelView, ModelViewReloadEventArgs> ModelReloaded;

        public Model Model => _model;
        public Cube Cube => _model.Cube;
        public ModelViewInscopeTableCollection InScopeTables { get; }
        public TableViewCollection FilteredInTables { get; }
        public RowViewGroupCollection InScopeGroups { get; }
        public RowViewGroupCollection FilteredInGroups { get; }
        public TableClassificationList TableClassifications { get; } = new TableClassificationList();
        public virtual bool IncludeAll => true;

        /// <summary>Host side: builds the view for a model, as the host does when it opens one.</summary>
        public void Open(Model model)
        {
            _model = model;
            CreateConfigurations();
            Build();
            CreateRibbonGroups();
        }

        void Build()
        {
            tableViews.Clear();
            InScopeGroups.Clear();
            FilteredInGroups.Clear();
            foreach (var group in _model.Groups) FilteredInGroups.Add(InScopeGroups.Add(group));
            AfterCreateTables(InScopeTables);
        }

        public void ReloadModel(bool a, bool b, bool c)
        {
            Build();
            ModelReloaded?.Invoke(this, new ModelViewReloadEventArgs());
        }

        internal TableView ViewOf(Table table)
        {
            if (table == null || table.Model != _model) return null;
            if (!tableViews.TryGetValue(table, out var view)) tableViews[table] = view = GetNewTable(table);
            return view;
        }

        internal bool IsFilteredIn(TableView view) => TableFilter(view);

        public bool TryGetFilteredInRow(string reference, out RowView row)
        {
            row = null;
            var modelRow = _model.FindRow(reference);
            var view = modelRow == null ? null : ViewOf(modelRow.Table);
            if (view == null || !IsFilteredIn(view)) return false;
            row = view.ViewOf(modelRow);
            if (view.FilteredInRows.Contains(row)) return true;
            row = null;
            return false;
        }

        public bool TryGetFilteredInRow(ReferenceValue reference, out RowView row) => TryGetFilteredInRow(reference?.Reference, out row);

        // The view raises no events of its own but ModelReloaded, so there is nothing to hold back.
        public void SuspendEvents(bool b) { }
        public void ResumeEvents(bool b) { }

        /// <summary>Host side: the actors drawn for a row, through the view's override.</summary>
        public ActorKeyCollection GetActorKeys(RowView row)
        {
            var actors = new ActorKeyCollection();
            AddActorsReferencedByRow(row, actors);
            return actors;
        }

        protected virtual void CreateConfigurations() { }
        protected virtual void CreateRibbonGroups() { }
        protected virtual void AfterCreateTables(ModelViewInscopeTableCollection inScopeTables) { }
        protected virtual TableView GetNewTable(Table modelTable) => new TableView(this, modelTable);
        protected virtual bool TableFilter(TableView item) => true;

        /// <summary>A row's own actors and those of the rows its reference cells point at.</summary>
        protected virtual void AddActorsReferencedByRow(RowView item, ActorKeyCollection actors)
        {
            actors.Merge(item.ModelRow as RowReferenceGeometry);
            foreach (var column in item.ModelRow.Table.Columns.Where(c => c.ColumnType == ColumnType.Reference))
            {
                foreach (var reference in ReferenceValue.In(item.ModelRow.Cells[column].Value))
                    actors.Merge(_model.FindRow(reference.Reference) as RowReferenceGeometry);
            }
        }
    }

    public class TableClassificationList : List<KeyValuePair<ClassificationBase, TableView>>
    {
        public void Add(ClassificationBase classification, TableView view) => Add(new KeyValuePair<ClassificationBase, TableView>(classification, view));
    }

    public class ModelViewInscopeTableCollection : IEnumerable<TableView>
    {
        readonly ModelView view;
        public ModelViewInscopeTableCollection(ModelView view) { this.view = view; }
        public TableView this[string key] => view.ViewOf(view.Model.Tables[key]);
        public TableView this[Table table] => view.ViewOf(table);
        public IEnumerator<TableView> GetEnumerator() => view.Model.Tables.Select(view.ViewOf).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TableViewCollection : IEnumerable<TableView>
    {
        readonly ModelView view;
        public TableViewCollection(ModelView view) { this.view = view; }

        public bool TryGetTable(Table table, out TableView tableView) =>
            (tableView = this.FirstOrDefault(t => t.ModelTable == table)) != null;

        public IEnumerator<TableView> GetEnumerator() => view.InScopeTables.Where(view.IsFilteredIn).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TableView
    {
        readonly Dictionary<Row, RowView> rowViews = new Dictionary<Row, RowView>();
        readonly Dictionary<ColumnBase, ColumnView> columnViews = new Dictionary<ColumnBase, ColumnView>();

        public TableView(ModelView model, Table modelTable) { ModelView = model; ModelTable = modelTable; }

        public ModelView ModelView { get; }
        public Table ModelTable { get; }
        public string Name => ModelTable.Name;
        public string Key => ModelTable.Key;
        public IdentityList Identities => ModelTable.Identities;

        internal RowView ViewOf(Row row)
        {
            if (!rowViews.TryGetValue(row, out var rv)) rowViews[row] = rv = GetNewRow(row);
            return rv;
        }

        ColumnView ViewOf(ColumnBase column)
        {
            if (!columnViews.TryGetValue(column, out var cv)) columnViews[column] = cv = GetNewColumn(column);
            return cv;
        }

        public ColumnViewCollection InScopeColumns => new ColumnViewCollection(ModelTable.Columns.Select(ViewOf));
        public ColumnViewCollection FilteredInColumns => new ColumnViewCollection(InScopeColumns.Where(c => ColumnFilter(c) && !c.ModelColumn.IsExcluded));
        public List<RowView> InScopeRows => ModelTable.Rows.Select(ViewOf).ToList();
        public List<RowView> FilteredInRows => InScopeRows.Where(r => RowFilter(r) && (ModelView.IncludeAll || !r.ModelRow.IsExcluded)).ToList();

        protected virtual ColumnView GetNewColumn(ColumnBase modelColumn) => new ColumnView(this, modelColumn);
        protected virtual RowView GetNewRow(Row modelRow) => new RowView(this, modelRow);
        protected virtual bool ColumnFilter(ColumnView item) => true;
        protected virtual bool RowFilter(RowView item) => true;
        public override string ToString() => Name;
    }

    public class ColumnViewCollection : List<ColumnView>
    {
        public ColumnViewCollection(IEnumerable<ColumnView> columns) : base(columns) { }
        public ColumnView this[string key] => Find(c => c.Key == key);
    }

    public class ColumnView
    {
        public ColumnView(TableView table, ColumnBase modelColumn) { Table = table; ModelColumn = modelColumn; }
        public TableView Table { get; }
        public ColumnBase ModelColumn { get; }
        public string Name => ModelColumn.Name;
        public string Key => ModelColumn.Key;
        public ColumnType ColumnType => ModelColumn.ColumnType;
        public AggregationType AggregationType => ModelColumn.AggregationType;
        public IdentityList Identities => ModelColumn.Identities;
    }

    public class RowView
    {
        public RowView(TableView table, Row modelRow) { Table = table; ModelRow = modelRow; }
        public TableView Table { get; }
        public Row ModelRow { get; }
        public string Name => ModelRow.Name;

        /// <summary>The appearance set on the view by SetRowViewAppearance.</summary>
        public Color? Color { get; set; }
        public Transparency Transparency { get; set; }
        public override string ToString() => Name;
    }

    public class RowViewCollection : IEnumerable<RowView>
    {
        readonly List<RowView> items = new List<RowView>();
        public RowViewCollection() { }
        public RowViewCollection(RowView row) { Add(row); }
        public RowViewCollection(IEnumerable<RowView> rows) { foreach (var row in rows) Add(row); }
        public int Count => items.Count;
        public void Add(RowView row) { if (!items.Contains(row)) items.Add(row); }
        public void Merge(RowViewCollection other) { foreach (var row in other) Add(row); }
        public IEnumerator<RowView> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RowViewGroup
    {
        readonly ModelView view;
        public RowViewGroup(ModelView view, RowGroupBase modelGroup) { this.view = view; ModelGroup = modelGroup; }
        public RowGroupBase ModelGroup { get; }
        public string Name => ModelGroup.Name;

        public IEnumerable<RowView> FilteredInRows =>
            ModelGroup.Rows.Select(r => view.TryGetFilteredInRow(r.Reference, out var rv) ? rv : null).Where(rv => rv != null).ToList();

        public bool HasFilteredInRows => FilteredInRows.Any();
        public override string ToString() => Name;
    }

    public class RowViewGroupCollection : List<RowViewGroup>
    {
        readonly ModelView view;
        public RowViewGroupCollection(ModelView view) { this.view = view; }

        public RowViewGroup Add(RowGroupBase group)
        {
            var viewGroup = new RowViewGroup(view, group);
            Add(viewGroup);
            return viewGroup;
        }

        /// <summary>The groups of a classification that are still in their model.</summary>
        public ReadOnlyCollection<RowViewGroup> GetGroupsByClassification(ClassificationBase classification, bool b) =>
            this.Where(g => g.ModelGroup.Classification == classification && g.ModelGroup.Model.Groups.Contains(g.ModelGroup)).ToList().AsReadOnly();
    }
}

// Stand-in for the host program's data-cube services: include/exclude, commands (run at once),
// picking contracts and helpers, and the DC and IFC4 libraries of identities and classifications.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Datacubist.simplebim.Developer.Core.DataCube;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns;
using Datacubist.simplebim.Developer.Core.DataCube.DataModelView;
using Datacubist.simplebim.Developer.Core.DataCube.Identification;
using Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry;

namespace Datacubist.simplebim.Developer.Core.DataCube.Layers
{
    /// <summary>A row is included unless the model excludes it; classifying rows as included clears that.</summary>
    public class IncludeExcludeEngine
    {
        readonly ModelView view;
        IncludeExcludeEngine(ModelView view) { this.view = view; }
        public static IncludeExcludeEngine CreateEngine(ModelView view) => new IncludeExcludeEngine(view);
        public void Reload() { }
        public bool IsRowViewIncluded(RowView row) => view.IncludeAll || !row.ModelRow.IsExcluded;
        public static void ClassifyRowViewsAsIncluded(IEnumerable<RowView> rows) { foreach (var row in rows) row.ModelRow.IsExcluded = false; }
        public static void IncludeColumnView(ColumnView column) => column.ModelColumn.IsExcluded = false;
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.Commands
{
    public interface ICommand { void Execute(); }

    /// <summary>Runs each command at once; undo scopes only nest and count.</summary>
    public class CommandEngine
    {
        static readonly CommandEngine engine = new CommandEngine();
        public static CommandEngine Create() => engine;
        public int ScopeDepth { get; private set; }
        public void BeginUndoScope() => ScopeDepth++;
        public void EndUndoScope() => ScopeDepth--;
        public void DoModelCommandWithUndo(Model model, ICommand command) => command.Execute();
        public void DoModelViewCommandWithUndo(ModelView view, ICommand command) => command.Execute();
    }

    public class SetRowGroupPropertyValue : ICommand
    {
        readonly RowGroupBase group; readonly IdentityBase identity; readonly CellValueBase value;
        public SetRowGroupPropertyValue(RowGroupBase group, IdentityBase identity, CellValueBase value) { this.group = group; this.identity = identity; this.value = value; }
        public void Execute() => group.GroupProperties.TrySetValue(identity, value);
    }

    public class SetRowViewAppearance : ICommand
    {
        readonly RowViewCollection rows; readonly Color? color; readonly Transparency transparency;
        public SetRowViewAppearance(RowViewCollection rows, Color color) { this.rows = rows; this.color = color; }
        public SetRowViewAppearance(RowViewCollection rows, Transparency transparency) { this.rows = rows; this.transparency = transparency; }
        public SetRowViewAppearance(RowViewCollection rows, Color color, Transparency transparency) { this.rows = rows; this.color = color; this.transparency = transparency; }

        public void Execute()
        {
            foreach (var row in rows)
            {
                if (color.HasValue) row.Color = color;
                if (transparency is object || color.HasValue) row.Transparency = transparency;
            }
        }
    }
}

namespace Datacubist.simplebim.Developer.Core.DataCube.Query
{
    public enum PickDataStyle { NameAndDataTypeStyle, DetailsStyle, MeasureValuesStyle }

    public abstract class PickSolverBase
    {
        protected PickSolverBase(string name, string description) { Name = name; Description = description; }
        public string Name { get; }
        public string Description { get; }
        public abstract bool IsRelevant(ModelView modelView);
        public abstract bool IsSingleObject { get; }
        public abstract RowView GetPickedRow(RowViewCollection candidates);
        public abstract RowViewCollection GetPickedRows(RowViewCollection candidates);
        public abstract RowViewCollection ExpandPickedRow(RowView sampleRow);
        public abstract PickData GetPickData(RowView sampleRow, RowViewCollection pickedRows, PickDataStyle style);
    }

    public class PickSolverCollection : List<PickSolverBase> { }

    public class PickData
    {
        public PickData(string title) { Title = title; }
        public string Title { get; }
        public List<PickDataSection> Sections { get; } = new List<PickDataSection>();
    }

    public class PickDataSection
    {
        public PickDataSection(string header) { Header = header; }
        public string Header { get; }
        public PickDataItems Items { get; } = new PickDataItems();
    }

    public class PickDataItems : List<KeyValuePair<string, string>>
    {
        public void Add(string name, string value) => Add(new KeyValuePair<string, string>(name, value));
    }

    public class PickDataSectionSingle : PickDataSection
    {
        public PickDataSectionSingle(string header, string countHeader, bool b) : base(header) { CountHeader = countHeader; }
        public string CountHeader { get; }
    }

    public static class PickHelper
    {
        public static PickDataSection GetIdentificationSection(RowViewCollection rows, bool b)
        {
            var section = new PickDataSection("Identification");
            foreach (var row in rows) section.Items.Add(row.Table.Name, row.Name);
            return section;
        }

        public static PickDataSection GetIdentificationSection(RowView row, bool b) => GetIdentificationSection(new RowViewCollection(row), b);

        /// <summary>The sum of each measure column over the rows; with units when b is True.</summary>
        public static PickDataSection GetMeasureValuesSection(RowViewCollection rows, bool b)
        {
            var section = new PickDataSection("Measures");
            foreach (var column in rows.SelectMany(r => r.ModelRow.Table.Columns).OfType<MeasureValueColumnBase>().Distinct())
            {
                var values = rows.Select(r => r.ModelRow.Cells[column.Key].Value as MeasureValue).Where(v => v != null).ToList();
                if (values.Count == 0) continue;
                double sum = values.Sum(v => v.Value);
                section.Items.Add(column.Name, b ? Application.UnitUtility.MeasureValueString(sum, column.Unit) : sum.ToString());
            }
            return section;
        }

        public static PickDataSection GetMeasureValuesSection(RowView row, bool b) => GetMeasureValuesSection(new RowViewCollection(row), b);
    }
}

namespace Datacubist.simplebim.Developer.Core.Libraries.DC
{
    public static class Classifications
    {
        public static ClassificationBase GetClassification(string name, Cube cube) => cube.Classifications.Add(name, name, null, false);
        public static ClassificationBase GetClassificationIdentity(string key, Model model) => model.Cube.Classifications.Add(key, key, null, false);
        public static ClassificationBase AddGroupCategoryClassification(Model model) => model.Cube.Classifications.Add("@DC.GROUP_CATEGORY", "Group category", null, false);
    }

    public static class Identities
    {
        /// <summary>Identities of the DC library start with this prefix (columns the host computes).</summary>
        public const string Prefix = "@DC.";
        public static IdentityBase GetIdentity(string key, Model model) => model.Cube.Identities[key];
        public static bool HasDatacubistIdentity(ColumnBase column) => column.Identities.Any(i => i.Key.StartsWith(Prefix));
    }

    public static class RuleCommonInstanceIdentities
    {
        public const string ContainsItems = "@DC.CONTAINS_ITEMS";
        public const string ContainedInItems = "@DC.CONTAINED_IN_ITEMS";
    }

    public static class ChainId { public const string TableId = "@DC.TABLE_ID"; }
}

namespace Datacubist.simplebim.Developer.Core.Libraries.IFC4
{
    public static class Classifications
    {
        /// <summary>The key a table carries when its IFC class inherits from the class named.</summary>
        public static string GetInheritanceHierarchyKey(string name) => "@IFC4.INHERITS." + name;
    }

    public static class IFC4ClassificationNames
    {
        public const string IfcBuildingElementComponent = "IfcBuildingElementComponent", IfcTypeObject = "IfcTypeObject",
            IfcMaterial = "IfcMaterial", IfcMaterialList = "IfcMaterialList", IfcMaterialLayer = "IfcMaterialLayer",
            IfcMaterialLayerSet = "IfcMaterialLayerSet", IfcMaterialLayerSetUsage = "IfcMaterialLayerSetUsage",
            IfcMaterialProfile = "IfcMaterialProfile", IfcMaterialProfileSet = "IfcMaterialProfileSet",
            IfcMaterialProfileSetUsage = "IfcMaterialProfileSetUsage", IfcMaterialConstituentSet = "IfcMaterialConstituentSet",
            IfcCovering = "IfcCovering", IfcCoveringType = "IfcCoveringType", IfcProject = "IfcProject",
            SharedFacilities = "SharedFacilities", shared_buildings = "shared_buildings", SharedSpaces = "SharedSpaces",
            IfcWall = "IfcWall", IfcWallStandardCase = "IfcWallStandardCase";
    }

    public static class IFC4PropertyNames
    {
        public const string NamePset = "@IFC.NAME", MaterialAMT = "@IFC.MATERIAL", MaterialLayersPset = "@IFC.MATERIAL_LAYERS",
            ForLayerSetPset = "@IFC.FOR_LAYER_SET";
    }
}

// Stand-in for the host program's core SDK (module contracts, application services, units,
// settings, templates). Plain, in memory, only the members the add-on calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using Datacubist.simplebim.Developer.Core.DataCube.DataModelView;
using Datacubist.simplebim.Developer.Core.Units;

namespace Datacubist.simplebim.Developer.Core
{
    public interface IWithModuleConfiguration { ModuleConfiguration Configuration { get; } }

    public interface IModule
    {
        Guid Guid { get; }
        string Name { get; }
        string Description { get; }
        Bitmap Image { get; }
        bool Enabled { get; }
    }

    public interface ITemplateModule
    {
        Guid Guid { get; }
        string Name { get; }
        string Description { get; }
        Bitmap Image { get; }
        bool Enabled { get; }
        void Apply(ModelView modelView);
        bool ModelChanged { get; }
        bool ReferenceGeometryChanged { get; }
    }

    public interface ITemplateModule2 : ITemplateModule
    {
        bool ModelViewChanged { get; }
        bool IsUndoable { get; }
        ReadOnlyCollection<string> OldNames { get; }
    }

    /// <summary>Ordered key/value entries; a key without a value holds null.</summary>
    public class ModuleConfiguration
    {
        public List<KeyValuePair<string, string>> Entries { get; } = new List<KeyValuePair<string, string>>();
        public void Add(string value) => Entries.Add(new KeyValuePair<string, string>(value, null));
        public void Add(string key, string value) => Entries.Add(new KeyValuePair<string, string>(key, value));

        public bool TryGetValue(string key, out string value)
        {
            value = null;
            foreach (var e in Entries)
                if (string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase)) { value = e.Value; return true; }
            return false;
        }
    }

    public static class Application
    {
        public static Version Version => (Assembly.GetEntryAssembly() ?? typeof(Application).Assembly).GetName().Version;

        public static Icon BitmapToIcon(Bitmap image) => Icon.FromHandle(new Bitmap(image, 32, 32).GetHicon());

        public static void ReportDebug(string text) => Console.WriteLine("debug: " + text);
        public static void ReportError(string text) => Console.WriteLine("error: " + text);

        public static class Progress
        {
            public static bool IsRunning { get; private set; }
            public static string TaskName { get; private set; }
            public static int Total { get; private set; }
            public static int CurrentPosition { get; private set; }
            public static string Info { get; set; }

            public static void Start(string taskName, int total)
            {
                IsRunning = true; TaskName = taskName; Total = total; CurrentPosition = 0; Info = null;
            }

            public static void Forward(int steps) => CurrentPosition += steps;
            public static void Done() => IsRunning = false;
        }

        public static class UnitUtility
        {
            public static double GetRoundedValue(double value, LengthUnit unit) => Math.Round(value, unit.Decimals);

            public static double ConvertMeasureValue(double value, UnitBase fromUnit, UnitBase toUnit) =>
                value * fromUnit.Factor / toUnit.Factor;

            public static string MeasureValueString(double value, UnitBase unit) =>
                Math.Round(value, unit.Decimals).ToString() + " " + unit.UnitSymbol;
        }
    }
}

namespace Datacubist.simplebim.Developer.Core.Units
{
    public enum DimensionalUnitName { milimeter, meter, squareMilimeter, squareMeter, cubicMilimeter, cubicMeter }
    public enum UnitType { Length, Area, Volume }

    /// <summary>A unit of one dimension; its size comes from the length named (squareMeter and meter both mean metres).</summary>
    public abstract class UnitBase
    {
        protected UnitBase(DimensionalUnitName name, int power)
        {
            Name = name;
            bool mm = name.ToString().EndsWith("ilimeter");
            Factor = Math.Pow(mm ? 0.001 : 1, power);
            UnitSymbol = (mm ? "mm" : "m") + (power == 2 ? "²" : power == 3 ? "³" : "");
            Decimals = mm ? 0 : 3;
        }

        public DimensionalUnitName Name { get; }
        public double Factor { get; }
        public string UnitSymbol { get; }
        public int Decimals { get; }
    }

    public class LengthUnit : UnitBase { public LengthUnit(DimensionalUnitName name) : base(name, 1) { } }
    public class AreaUnit : UnitBase { public AreaUnit(DimensionalUnitName name) : base(name, 2) { } }
    public class VolumeUnit : UnitBase { public VolumeUnit(DimensionalUnitName name) : base(name, 3) { } }
}

namespace Datacubist.simplebim.Developer.Core.Settings
{
    public enum EncryptionType { None, RijndaelManaged }

    public class SettingValue
    {
        public SettingValue(string value, EncryptionType encryption) { Value = value; Encryption = encryption; }
        public string Value { get; }
        public EncryptionType Encryption { get; }
    }

    public class SettingsNode
    {
        public SettingsNode(string name) { Name = name; }
        public string Name { get; }
        public Dictionary<string, SettingValue> Values { get; } = new Dictionary<string, SettingValue>();
        public Dictionary<string, SettingsNode> Nodes { get; } = new Dictionary<string, SettingsNode>();

        public void SetOrAddValue(string key, string value) => SetOrAddValue(key, value, EncryptionType.None);
        public void SetOrAddValue(string key, bool value) => SetOrAddValue(key, value.ToString());
        public void SetOrAddValue(string key, string value, EncryptionType encryption) => Values[key] = new SettingValue(value, encryption);

        public SettingValue GetStringValue(string key, string defaultValue) =>
            Values.TryGetValue(key, out var v) ? v : new SettingValue(defaultValue, EncryptionType.None);

        public SettingsNode GetOrAddNode(string name)
        {
            if (!Nodes.TryGetValue(name, out var node)) Nodes[name] = node = new SettingsNode(name);
            return node;
        }
    }

    public class StandaloneSettings : SettingsNode { public StandaloneSettings(string name) : base(name) { } }
}

namespace Datacubist.simplebim.Developer.Core.Resources
{
    public static class Common { public static string Welcome_Url => "http://127.0.0.1/welcome"; }
}

namespace Datacubist.simplebim.Editor.Core.Common
{
    using Datacubist.simplebim.Developer.Core;
    using Datacubist.simplebim.Developer.Core.Settings;

    /// <summary>Add-on settings nodes, kept in memory for the life of the process.</summary>
    public static class Settings
    {
        static readonly Dictionary<Guid, SettingsNode> nodes = new Dictionary<Guid, SettingsNode>();

        public static SettingsNode GetOrAddAddonSettingsNode(string name, Guid id)
        {
            if (!nodes.TryGetValue(id, out var node)) nodes[id] = node = new SettingsNode(name);
            return node;
        }

        public static bool TryGetAddonSettingsNode(Guid id, out SettingsNode node) => nodes.TryGetValue(id, out node);
    }

    public static class Tools
    {
        /// <summary>Adds the key=value lines of one [section] of an INI file; False when the file or section is missing.</summary>
        public static bool TryReadConfigurationFromIniFile(string path, string section, ModuleConfiguration configuration)
        {
            if (!File.Exists(path)) return false;
            bool inSection = false, found = false;
            foreach (var raw in File.ReadAllLines(path))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";") || line.StartsWith("#")) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    inSection = string.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
                    found |= inSection;
                    continue;
                }
                int eq = line.IndexOf('=');
                if (inSection && eq > 0) configuration.Add(line.Substring(0, eq).Trim(), line.Substring(eq + 1).Trim());
            }
            return found;
        }
    }
}

namespace Datacubist.simplebim.Editor.Core.Template
{
    public class TemplateInfo
    {
        public TemplateInfo(string identifier, string version) { Identifier = identifier; Version = version; }
        public string Identifier { get; }
        public string Version { get; }
    }

    public static class TemplateEngine
    {
        public static bool ImportTemplateSilent { get; set; }
        public static string ImportTemplateKey { get; set; }
        public static Dictionary<string, TemplateInfo> Templates { get; } = new Dictionary<string, TemplateInfo>();

        /// <summary>What ApplyTemplateFromFile was asked, in order.</summary>
        public static List<KeyValuePair<ModelView, string>> AppliedTemplates { get; } = new List<KeyValuePair<ModelView, string>>();

        public static void ApplyTemplateFromFile(ModelView view, string path) =>
            AppliedTemplates.Add(new KeyValuePair<ModelView, string>(view, path));
    }
}

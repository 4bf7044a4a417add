// Stand-in for the host program's model loading: reads a small JSON model file (tables with
// columns and rows, reference geometry, groups) into a Model. The format is this stand-in's own:
// { "name", "lengthUnit", "tables": [ { "key", "name", "identities", "classifications", "source",
//   "appearance", "columns": [ { "key", "name", "type", "unitType", "unit", "identities",
//   "classifications", "aggregation", "excluded" } ], "rows": [ { "ref", "name", "cells": { key: value },
//   "actors": [ { "key", "surfaces": [ [ [x,y,z], [x,y,z], [x,y,z] ], ... ] } ], "appearance", "excluded" } ] } ],
//   "groups": [ { "name", "classification", "rows": [ ref ], "properties": { identity: value } } ] }
// An appearance is { "color": "#RRGGBB", "transparency": "Half" }. Reference cells hold a row's
// "ref", or a list of them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Web.Script.Serialization;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns;
using Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry;
using Datacubist.simplebim.Developer.Core.Units;

namespace Datacubist.simplebim.Developer.Core.DataCube.DataModel
{
    public static class ModelFile
    {
        public static Model Load(string path)
        {
            var json = (Dictionary<string, object>)new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(File.ReadAllText(path));
            var model = new Model(Str(json, "name") ?? Path.GetFileName(path),
                new LengthUnit(Enum<DimensionalUnitName>(json, "lengthUnit", DimensionalUnitName.milimeter)));
            var cube = model.Cube;

            foreach (var t in List(json, "tables"))
            {
                var table = model.Tables.Add(Str(t, "key"), Str(t, "name") ?? Str(t, "key"));
                table.Identities.AddRange(Strs(t, "identities").Select(k => cube.Identities[k]));
                table.Classifications.AddRange(Strs(t, "classifications").Select(k => cube.Classifications.Add(k, k, null, false)));
                table.SourceIdentity = new SourceIdentity(Str(t, "source"));
                table.Appearance3DOverride = Appearance(t);

                foreach (var c in List(t, "columns"))
                {
                    var identity = cube.Identities.Add(Str(c, "key"), Str(c, "name") ?? Str(c, "key"));
                    var type = Enum(c, "type", ColumnType.Text);
                    ColumnBase column;
                    if (type == ColumnType.Measure)
                    {
                        var unitType = Enum(c, "unitType", UnitType.Length);
                        var name = Enum(c, "unit", DimensionalUnitName.meter);
                        column = new MeasureValueColumn(table, identity, unitType,
                            unitType == UnitType.Area ? new AreaUnit(name) : unitType == UnitType.Volume ? (UnitBase)new VolumeUnit(name) : new LengthUnit(name));
                    }
                    else column = new ColumnBase(table, identity, type);
                    column.Identities.AddRange(Strs(c, "identities").Select(k => cube.Identities[k]));
                    column.Classifications.AddRange(Strs(c, "classifications").Select(k => cube.Classifications.Add(k, k, null, false)));
                    column.AggregationType = Enum(c, "aggregation", AggregationType.None);
                    column.IsExcluded = c.ContainsKey("excluded") && (bool)c["excluded"];
                    table.Columns.Add(column);
                }

                foreach (var r in List(t, "rows"))
                {
                    var reference = Str(r, "ref");
                    var actors = List(r, "actors").Select(a => new Actor3D(new ActorKey(Str(a, "key")),
                        ((IEnumerable)a["surfaces"]).Cast<object>().Select((s, i) => new Surface("surface" + i,
                            ((IEnumerable)s).Cast<object[]>().Select(v => new Triangle(Vertex(v[0]), Vertex(v[1]), Vertex(v[2]))))))).ToList();
                    var row = table.Rows.Add(actors.Count > 0 ? new RowReferenceGeometry(table, reference, actors.Select(a => a.Key)) : new Row(table, reference));
                    foreach (var actor in actors) model.ReferenceGeometry.Actors[actor.Key] = actor;
                    row.Name = Str(r, "name") ?? reference;
                    row.IsExcluded = r.ContainsKey("excluded") && (bool)r["excluded"];
                    row.Appearance3DOverride = Appearance(r);
                    if (r.TryGetValue("cells", out var cells))
                        foreach (var cell in (Dictionary<string, object>)cells) row.Cells.Add(cell.Key, cell.Value);
                }
            }

            foreach (var g in List(json, "groups"))
            {
                var group = (ManualRowGroup)model.Groups.Add(Str(g, "name"), RowGroupType.Manual, cube.Classifications.Add(Str(g, "classification"), Str(g, "classification"), null, false));
                var rows = new Query.RowCollection();
                foreach (var reference in Strs(g, "rows")) rows.Add(model.FindRow(reference));
                group.SetRows(rows);
                if (g.TryGetValue("properties", out var properties))
                    foreach (var p in (Dictionary<string, object>)properties)
                        group.GroupProperties.TrySetValue(cube.Identities[p.Key], p.Value is string s ? new StringValue(s) : p.Value == null ? null : (CellValueBase)new DoubleValue(Convert.ToDouble(p.Value)));
            }
            return model;
        }

        static string Str(Dictionary<string, object> d, string key) => d.TryGetValue(key, out var v) ? Convert.ToString(v) : null;
        static IEnumerable<string> Strs(Dictionary<string, object> d, string key) => d.TryGetValue(key, out var v) ? ((IEnumerable)v).Cast<object>().Select(Convert.ToString) : new string[0];
        static IEnumerable<Dictionary<string, object>> List(Dictionary<string, object> d, string key) =>
            d.TryGetValue(key, out var v) ? ((IEnumerable)v).Cast<Dictionary<string, object>>() : new Dictionary<string, object>[0];
        static T Enum<T>(Dictionary<string, object> d, string key, T otherwise) where T : struct => d.TryGetValue(key, out var v) ? (T)System.Enum.Parse(typeof(T), (string)v, true) : otherwise;
        static Vertex3DWithNormal Vertex(object v) { var p = ((object[])v).Select(Convert.ToDouble).ToArray(); return new Vertex3DWithNormal(p[0], p[1], p[2]); }

        static Appearance3D Appearance(Dictionary<string, object> d)
        {
            if (!d.TryGetValue("appearance", out var v)) return null;
            var a = (Dictionary<string, object>)v;
            return new Appearance3D(ColorTranslator.FromHtml(Str(a, "color")),
                a.ContainsKey("transparency") ? new Transparency(Enum(a, "transparency", TransparencyType.None)) : null);
        }
    }
}

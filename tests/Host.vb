Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Windows.Forms
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Infragistics.Documents.Excel
Imports Seltator.simplebim6.Addon.SeltaDex

''' <summary>
''' The sample model opened as the example host opens it, with the add-on's module as its view.
''' </summary>
Friend Class Opened
    Friend ReadOnly Model As Model = ModelFile.Load("sample.json")
    Friend ReadOnly View As New ModelViewSeltaDex
    Friend ReadOnly Player As SingleModelPlayer

    Friend Sub New(Optional populate As Boolean = False)
        View.Open(Model)
        Player = New SingleModelPlayer(Model, View)
        View.SetPlayer(Player)
        If populate Then
            Call New ToolAddMaterialTable().Apply(View)
            Call New ToolPopulateMaterialTable().Apply(View)
        End If
    End Sub

    ''' <summary>
    ''' Calls a private member of the module, chosen by name and argument count.
    ''' </summary>
    Friend Function [Call](name As String, ParamArray args() As Object) As Object
        Dim m = GetType(ModelViewSeltaDex).GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).
            First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(View, args)
    End Function

    ''' <summary>
    ''' A private field of the module (a WithEvents field is a property).
    ''' </summary>
    Friend Property Field(name As String) As Object
        Get
            Dim m = Member(name)
            Return If(TypeOf m Is FieldInfo, DirectCast(m, FieldInfo).GetValue(View), DirectCast(m, PropertyInfo).GetValue(View))
        End Get
        Set(value As Object)
            Dim m = Member(name)
            If TypeOf m Is FieldInfo Then DirectCast(m, FieldInfo).SetValue(View, value) Else DirectCast(m, PropertyInfo).SetValue(View, value)
        End Set
    End Property

    Private Shared Function Member(name As String) As MemberInfo
        Return GetType(ModelViewSeltaDex).GetMember(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)(0)
    End Function

    Friend Function Row(reference As String) As RowView
        Dim r = Model.FindRow(reference)
        Return View.InScopeTables(r.Table).InScopeRows.First(Function(v) v.ModelRow Is r)
    End Function

    Friend Function Rows(ParamArray references() As String) As RowViewCollection
        Return New RowViewCollection(references.Select(Function(r) Row(r)))
    End Function

    Friend ReadOnly Property Palette As palette3DBase
        Get
            Return DirectCast(Player.GetPaletteInstances(palette3DBase.PaletteTypeId)(0), palette3DBase)
        End Get
    End Property

    ''' <summary>
    ''' The result groups, in the results classification.
    ''' </summary>
    Friend Function Groups() As ReadOnlyCollection(Of RowViewGroup)
        Return View.FilteredInGroups.GetGroupsByClassification(View.Cube.Classifications("UNREADABLE_7632"), False)
    End Function

    Friend Function Group(name As String) As RowViewGroup
        Return Groups().Single(Function(g) g.Name = name)
    End Function

    ''' <summary>
    ''' A group property's value (Nothing when unset), by the hidden index of its identity.
    ''' </summary>
    Friend Shared Function Prop(group As RowViewGroup, index As Integer) As Object
        Dim key = "UNREADABLE_" & index
        If Not group.ModelGroup.GroupProperties.Contains(key) Then Return Nothing
        Dim v = group.ModelGroup.GroupProperties.First(Function(p) p.Identity.Key = key).ResolvedValue
        Return If(v Is Nothing, Nothing, CallByName(v, "Value", CallType.Get))
    End Function

    ''' <summary>
    ''' Imports a results sheet made from the rows given: class, material, thickness, status,
    ''' absolute, by volume, details, full name (Nothing leaves a cell empty).
    ''' </summary>
    Friend Sub Import(ParamArray rows()() As Object)
        [Call]("ImportResultsFromExcel", ResultsSheet(rows))
    End Sub

    Friend Shared Function ResultsSheet(ParamArray rows()() As Object) As String
        Dim path = IO.Path.GetTempFileName() & ".xls"
        Dim wb As New Workbook(WorkbookFormat.Excel97To2003)
        Dim s = wb.Worksheets.Add("Results")
        Dim headers = {8324, 8346, 8532, 10728, 10758, 10792, 10860, 8602}
        For c = 0 To headers.Length - 1
            s.Rows(0).Cells(c).Value = "UNREADABLE_" & headers(c)
        Next
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                s.Rows(r + 1).Cells(c).Value = rows(r)(c)
            Next
        Next
        wb.Save(path)
        Return path
    End Function
End Class

Friend Module Dialogs
    ''' <summary>
    ''' Closes Mono's file dialog as a user would who typed the path and pressed Save or Open.
    ''' </summary>
    Friend Function ChoosingFile(path As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of ComboBox)().First(Function(c) Not c.Text.StartsWith("Excel files")).Text = path
                   f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Runs the action; the first form of type T that opens meanwhile is closed, as a user would
    ''' close a modal dialog, and returned to be inspected.
    ''' </summary>
    Friend Function WhileClosing(Of T As Form)(action As Action, close As Action(Of T)) As T
        Dim seen As T = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If f IsNot Nothing AndAlso seen Is Nothing Then
                                       seen = f
                                       close(f)
                                   End If
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return seen
    End Function
End Module

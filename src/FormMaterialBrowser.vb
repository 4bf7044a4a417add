' Shows a web page for an IFC material in an embedded browser, driven by row selection in a model
' player. Selection events, or SetRowSelection, pass rows to ProcessSelection. ProcessSelection
' reads each selected material row through GetMaterial and checks each one against the first with
' IsTheSameMaterial. When they all agree, the first selected row of any table that has a
' dictionary entry supplies the id for a materials URL built from the base URL and token.
' Otherwise the page is blanked. Setting Url navigates the WbMaterial browser control.
Imports System.Windows.Forms
Imports Datacubist.Simplebim.Developer.Desktop.Players
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports System.Collections.Generic
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.Datacube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Helpers

Public Class FormMaterialBrowser
    Inherits Form

    Private WithEvents _modelPlayer As SingleModelPlayer
    ''' <summary>
    ''' Maps model rows to the object ids placed in the materials URL.
    ''' </summary>
    Private _idDic As Dictionary(Of Row, String)
    Private _baseUrl As String
    Private _token As String
    Public Sub New(ByVal player As SingleModelPlayer, baseUrl As String, token As String, idDic As Dictionary(Of Row, String))
        InitializeComponent()
        _modelPlayer = player
        _idDic = idDic
        _baseUrl = baseUrl
        _token = token
        Me.Icon = Datacubist.Simplebim.Developer.Core.Application.BitmapToIcon(My.Resources.Small64)
    End Sub

    ''' <summary>
    ''' Ignores selection changes until the player, dictionary and base URL are all set. An empty
    ''' selection resets the page to blank and restores the default title.
    ''' </summary>
    Private Sub _modelPlayer_RowViewSelectionChanged(ByVal source As SingleModelPlayer, ByVal e As RowViewSelectionChangedEventArgs) Handles _modelPlayer.RowViewSelectionChanged
        If _modelPlayer Is Nothing Then
            Return
        End If
        If _idDic Is Nothing Then
            Return
        End If
        If String.IsNullOrWhiteSpace(_baseUrl) Then
            Return
        End If
        If e.HasSelection Then
            Me.ProcessSelection(New Datacubist.Simplebim.Developer.Core.DataCube.DataModelView.RowViewCollection(e.Selection))
        Else
            Url = "about:blank"
            Me.Text = "IFC Material Browser"
        End If
    End Sub

    Private Sub ProcessSelection(rows As Datacubist.Simplebim.Developer.Core.DataCube.DataModelView.RowViewCollection)
        ' Only selected rows from this table take part in the material comparison. Rows of other
        ' tables are skipped here.
        Dim table = Me._modelPlayer.ActiveModel.Tables("IFC_MATERIAL")
        If table Is Nothing Then
            Exit Sub
        End If

        Dim first As Boolean = True
        Dim firstMaterial As MaterialResult = Nothing
        Dim sameMaterial As Boolean = True
        Dim secondMaterial As MaterialResult
        Dim objectId As String
        For Each rv In rows
            If rv.Table.ModelTable Is table Then
                If first Then
                    firstMaterial = GetMaterial(rv.ModelRow)
                    first = False
                Else
                    ' Each later material row is compared with the first one, not with its
                    ' predecessor. The first mismatch ends the scan.
                    secondMaterial = GetMaterial(rv.ModelRow)
                    If Not IsTheSameMaterial(firstMaterial, secondMaterial) Then
                        sameMaterial = False
                        Exit For
                    End If
                End If
            End If
        Next
        If sameMaterial Then
            objectId = String.Empty
            ' sameMaterial is reused here to record whether any selected row has an id. For
            ' example, if rows A and B match but only B is in the dictionary, B's id builds the
            ' URL.
            sameMaterial = False
            For Each rv In rows
                If _idDic.TryGetValue(rv.ModelRow, objectId) Then
                    sameMaterial = True
                    Me.Url = String.Format("{0}/materials/{1}?token={2}&embed=true", _baseUrl, objectId, _token)
                    Me.Text = firstMaterial.IfcMaterial
                    Exit For
                End If
            Next
            If sameMaterial Then
                Return
            End If
        End If
        ' Reached when the materials differ or when no selected row has an id.
        Me.Url = "about:blank"
        Me.Text = "IFC Material Browser"
    End Sub

    Private Function IsTheSameMaterial(firstMat As MaterialResult, secondMat As MaterialResult) As Boolean
        Dim model = _modelPlayer.ActiveModel
        If firstMat.Class = secondMat.Class Then
            If firstMat.IfcMaterial = secondMat.IfcMaterial Then
                If firstMat.FullName = secondMat.FullName Then
                    ' Class, IfcMaterial and FullName must already match. Thicknesses then match
                    ' if both are present and equal after rounding to the model's length unit, or
                    ' if both are absent. One present and one absent is a mismatch.
                    If firstMat.HasThickness AndAlso secondMat.HasThickness Then
                        Dim val1 = Datacubist.Simplebim.Developer.Core.Application.UnitUtility.GetRoundedValue(firstMat.Thickness, model.LengthUnit)
                        Dim val2 = Datacubist.Simplebim.Developer.Core.Application.UnitUtility.GetRoundedValue(secondMat.Thickness, model.LengthUnit)
                        If val1 = val2 Then
                            Return True
                        Else
                            Return False
                        End If
                    ElseIf Not firstMat.HasThickness AndAlso Not secondMat.HasThickness Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Private Function GetMaterial(matRow As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Row) As MaterialResult
        Dim materialName As String = Nothing
        Dim materialClass As String = Nothing
        Dim mv As MeasureValue = Nothing
        Dim color As String = String.Empty
        Dim hasValueSet As Boolean = False
        ' Returns Nothing unless both the NAME and CLASS strings can be read. A missing THICKNESS
        ' passes Nothing as the thickness. The COLOR read's result is not checked.
        If matRow.Helper.TryGetString("NAME", materialName) AndAlso matRow.Helper.TryGetString("CLASS", materialClass) Then
            hasValueSet = False
            If matRow.Helper.TryGetMeasureValue("THICKNESS", mv) Then
                hasValueSet = True
            ElseIf (matRow.Helper.TryGetMeasureValue("THICKNESS", mv)) Then
                hasValueSet = True
            End If
            matRow.Helper.TryGetString("COLOR", color)
            If hasValueSet Then
                Return New MaterialResult(materialName, materialClass, mv.Value, String.Empty, Nothing, Nothing, String.Empty, color)
            Else
                Return New MaterialResult(materialName, materialClass, Nothing, String.Empty, Nothing, Nothing, String.Empty, color)
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Setting the WithEvents field to Nothing also detaches the selection handler, so no events
    ''' reach a disposed form.
    ''' </summary>
    Private Sub FormMaterialBrowser_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        _modelPlayer = Nothing
        _idDic = Nothing
    End Sub

    ''' <summary>
    ''' The setter navigates WbMaterial immediately, so the value must parse as an absolute URI for
    ''' New Uri to accept it.
    ''' </summary>
    Public Property Url As String
        Get
            Return _url
        End Get
        Set(value As String)
            _url = value
            Me.WbMaterial.Url = New Uri(value)
        End Set
    End Property
    Private _url As String

    ''' <summary>
    ''' Lets callers push a selection directly, without the player, dictionary and base URL checks
    ''' the event handler applies first.
    ''' </summary>
    Public Sub SetRowSelection(rows As Datacubist.Simplebim.Developer.Core.DataCube.DataModelView.RowViewCollection)
        ProcessSelection(rows)
    End Sub
End Class

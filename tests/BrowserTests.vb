Imports Seltator.simplebim6.Addon.SeltaDex

''' <summary>
''' The material details browser, following the player's selection.
''' </summary>
Public Class BrowserTests

    ''' <summary>
    ''' One scenario runs end to end: import, token, selection tracking, then closing and reopening
    ''' without a login.
    ''' </summary>
    <Fact>
    Public Sub BrowserShowsTheSelectedMaterialsDetails()
        Started()
        Dim o As New Opened
        ' Each array is one imported row; its seventh value is the details id that ends up in the
        ' browser address, and its second value becomes the window title.
        o.Import({"Wall", "Concrete", 200.0, "SUCCESS", 2700.0, 300.0, "FACTOR-CONCRETE", "Concrete C30/37"},
                 {"Wall", "Mineral wool", 50.0, "SUCCESS", 90.0, 45.0, "FACTOR-MINERAL-WOOL", "Mineral wool 50"})
        ' The access token is set straight on the field and appears as the token query value
        ' below.
        o.Field("_loginResults") = New OptimiWebServiceAPI.LoginResult With {.access_token = "abc"}
        o.Player.SetRowViewSelection(o.Rows("ifcmat-1", "dim-1"))
        o.View.RibbonToolClick("Settings", "UNREADABLE_14830")
        Dim browser = DirectCast(o.Field("_materialBrowser"), FormMaterialBrowser)
        Assert.Equal(Url("/materials/FACTOR-CONCRETE?token=abc&embed=true"), browser.Url)
        Assert.Equal("Concrete", browser.Text)
        Assert.NotNull(browser.Icon)

        ' One browser at a time; it follows the selection.
        o.View.RibbonToolClick("Settings", "UNREADABLE_14830")
        ' A second click reuses the open form instead of creating another.
        Assert.Same(browser, o.Field("_materialBrowser"))
        ' Thicknesses equal once rounded in the model's unit count as one material.
        o.Player.SetRowViewSelection(o.Rows("ifcmat-1", "ifcmat-2", "dim-2"))
        Assert.Equal(Url("/materials/FACTOR-MINERAL-WOOL?token=abc&embed=true"), browser.Url)
        o.Player.SetRowViewSelection(o.Rows("ifcmat-1", "ifcmat-3", "dim-1"))
        ' The selection mixes ifcmat-3 with dim-1, so the page goes blank and the title falls back
        ' to the generic one.
        Assert.Equal({"about:blank", "IFC Material Browser"}, {browser.Url, browser.Text})
        ' Rows without a details id leave the page blank too.
        o.Player.SetRowViewSelection(o.Rows("ifcmat-1", "dim-4"))
        Assert.Equal("about:blank", browser.Url)

        browser.Close()
        ' Closing clears the field, so the next click builds a new form.
        Assert.Null(o.Field("_materialBrowser"))
        o.Field("_loginResults") = Nothing
        o.View.RibbonToolClick("Settings", "UNREADABLE_14830")
        Dim second = DirectCast(o.Field("_materialBrowser"), FormMaterialBrowser)
        Assert.NotSame(browser, second)
        ' A new form starts blank until a selection arrives.
        Assert.Equal("about:blank", second.Url)
        o.Player.SetRowViewSelection(o.Rows("ifcmat-1", "dim-1"))
        ' Without a login result the token parameter stays in the address, only empty.
        Assert.Equal(Url("/materials/FACTOR-CONCRETE?token=&embed=true"), second.Url)
        second.Close()
    End Sub
End Class

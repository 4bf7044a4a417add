Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic


Partial Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase
    Implements IModelViewModule
    Implements IWithModuleConfiguration
    Implements IWithRibbonTabs

End Class

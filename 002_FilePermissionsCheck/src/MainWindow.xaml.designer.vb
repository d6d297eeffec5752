Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow
    
    '''<summary>
    '''MainRibbonMenu control.
    '''</summary>
    Friend WithEvents MainRibbonMenu As Global.Infragistics.Windows.Ribbon.XamRibbon
    
    '''<summary>
    '''ExitBtn control.
    '''</summary>
    Friend WithEvents ExitBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''HomeRibbonTab control.
    '''</summary>
    Friend WithEvents HomeRibbonTab As Global.Infragistics.Windows.Ribbon.RibbonTabItem
    
    '''<summary>
    '''RunReportRibbonGroup control.
    '''</summary>
    Friend WithEvents RunReportRibbonGroup As Global.Infragistics.Windows.Ribbon.RibbonGroup
    
    '''<summary>
    '''StartReportRibbonBtn control.
    '''</summary>
    Friend WithEvents StartReportRibbonBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''CancelReportButton control.
    '''</summary>
    Friend WithEvents CancelReportButton As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''ManageDirectoriesBtn control.
    '''</summary>
    Friend WithEvents ManageDirectoriesBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''SelectDirectoryBtn control.
    '''</summary>
    Friend WithEvents SelectDirectoryBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''SelectedDirectoryCountLbl control.
    '''</summary>
    Friend WithEvents SelectedDirectoryCountLbl As Global.Infragistics.Windows.Ribbon.LabelTool
    
    '''<summary>
    '''ExcludeSystemChk control.
    '''</summary>
    Friend WithEvents ExcludeSystemChk As Global.Infragistics.Windows.Ribbon.CheckBoxTool
    
    '''<summary>
    '''AllFilesRadio control.
    '''</summary>
    Friend WithEvents AllFilesRadio As Global.Infragistics.Windows.Ribbon.RadioButtonTool
    
    '''<summary>
    '''OnlyNotInheritingRadio control.
    '''</summary>
    Friend WithEvents OnlyNotInheritingRadio As Global.Infragistics.Windows.Ribbon.RadioButtonTool
    
    '''<summary>
    '''OnlyDifferentPermissionsRadio control.
    '''</summary>
    Friend WithEvents OnlyDifferentPermissionsRadio As Global.Infragistics.Windows.Ribbon.RadioButtonTool
    
    '''<summary>
    '''GetOwnersChk control.
    '''</summary>
    Friend WithEvents GetOwnersChk As Global.Infragistics.Windows.Ribbon.CheckBoxTool
    
    '''<summary>
    '''ThrottleCpuChk control.
    '''</summary>
    Friend WithEvents ThrottleCpuChk As Global.Infragistics.Windows.Ribbon.CheckBoxTool
    
    '''<summary>
    '''LogInformationalChk control.
    '''</summary>
    Friend WithEvents LogInformationalChk As Global.Infragistics.Windows.Ribbon.CheckBoxTool
    
    '''<summary>
    '''ActionsRibbonTab control.
    '''</summary>
    Friend WithEvents ActionsRibbonTab As Global.Infragistics.Windows.Ribbon.RibbonTabItem
    
    '''<summary>
    '''FixPermissionsBtn control.
    '''</summary>
    Friend WithEvents FixPermissionsBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''ExportCsvBtn control.
    '''</summary>
    Friend WithEvents ExportCsvBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''ExportHtmlBtn control.
    '''</summary>
    Friend WithEvents ExportHtmlBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''CmdLineTab control.
    '''</summary>
    Friend WithEvents CmdLineTab As Global.Infragistics.Windows.Ribbon.RibbonTabItem
    
    '''<summary>
    '''CheckForUpdatesBtn control.
    '''</summary>
    Friend WithEvents CheckForUpdatesBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''ConfigProxyBtn control.
    '''</summary>
    Friend WithEvents ConfigProxyBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''FeedbackBtn control.
    '''</summary>
    Friend WithEvents FeedbackBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''WebsiteBtn control.
    '''</summary>
    Friend WithEvents WebsiteBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''AboutBtn control.
    '''</summary>
    Friend WithEvents AboutBtn As Global.Infragistics.Windows.Ribbon.ButtonTool
    
    '''<summary>
    '''WebsiteLnk control.
    '''</summary>
    Friend WithEvents WebsiteLnk As Global.System.Windows.Documents.Hyperlink
    
    '''<summary>
    '''SelectionLabelItem control.
    '''</summary>
    Friend WithEvents SelectionLabelItem As Global.System.Windows.Controls.Primitives.StatusBarItem
    
    '''<summary>
    '''SelectedCountLbl control.
    '''</summary>
    Friend WithEvents SelectedCountLbl As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''ProgressAnimationItem control.
    '''</summary>
    Friend WithEvents ProgressAnimationItem As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''image2 control.
    '''</summary>
    Friend WithEvents image2 As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''image1 control.
    '''</summary>
    Friend WithEvents image1 As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''image control.
    '''</summary>
    Friend WithEvents image As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''StatusLbl control.
    '''</summary>
    Friend WithEvents StatusLbl As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''MainTabControl control.
    '''</summary>
    Friend WithEvents MainTabControl As Global.System.Windows.Controls.TabControl
    
    '''<summary>
    '''ResultsGrid control.
    '''</summary>
    Friend WithEvents ResultsGrid As Global.Infragistics.Controls.Grids.XamGrid
    
    '''<summary>
    '''CopyCellRightClickItem control.
    '''</summary>
    Friend WithEvents CopyCellRightClickItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''ShowInExplorer control.
    '''</summary>
    Friend WithEvents ShowInExplorer As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''OpenExplorerProperties control.
    '''</summary>
    Friend WithEvents OpenExplorerProperties As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''SelectHighlightedRightClickItem control.
    '''</summary>
    Friend WithEvents SelectHighlightedRightClickItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''SelectAllRightClickItem control.
    '''</summary>
    Friend WithEvents SelectAllRightClickItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''DeselectAllRightClickItem control.
    '''</summary>
    Friend WithEvents DeselectAllRightClickItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''ExportRightClickItem control.
    '''</summary>
    Friend WithEvents ExportRightClickItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''FixPermissionsRightClickItem control.
    '''</summary>
    Friend WithEvents FixPermissionsRightClickItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''ErrorCountLbl control.
    '''</summary>
    Friend WithEvents ErrorCountLbl As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''ExportLogBtn control.
    '''</summary>
    Friend WithEvents ExportLogBtn As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''LogGrid control.
    '''</summary>
    Friend WithEvents LogGrid As Global.Infragistics.Controls.Grids.XamGrid
    
    '''<summary>
    '''CopyLogRowMenuItem control.
    '''</summary>
    Friend WithEvents CopyLogRowMenuItem As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''ExportLogMenuItem control.
    '''</summary>
    Friend WithEvents ExportLogMenuItem As Global.System.Windows.Controls.MenuItem
End Class
